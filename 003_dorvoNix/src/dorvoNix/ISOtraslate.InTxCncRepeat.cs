/*
 * Translates one CNC command and forwards it to the machine, either by sending it directly or by
 * adding it as a point to an accumulated motion buffer. inTxCnc first runs ListRemove, then
 * ParseCmd, which fills the static position fields and flags that the rest of the call reads. When
 * fG01 is set and the point path applies, the point is added to the buffer, and the buffer is
 * emptied first and/or afterwards under the distance and point-count rules. Otherwise any pending
 * buffer is emptied and the command text, plus any extra commands in mCommand, is sent. Each
 * failure site records its own fError code from 1 to 9 before returning.
 */
using System.Linq;
using System.Text;

namespace dorvoNix
{
    public partial class ISOtraslate
    {
        public static float Xini;
        public static float Yini;
        public static float Zini;
        public static float Zfine;
        public static float Xfine;
        public static float Yfine;
        public static float feed;
        public static float XCorreIni;
        public static float XCorreFine;
        public static float YCorreIni;
        public static float YCorreFine;

        /// <summary>
        /// Read and cleared by inTxCnc; when true, the parsed command is handled as a buffered
        /// point instead of being sent as text.
        /// </summary>
        private static bool fG01;
        private static bool fAddPoint;

        /// <summary>
        /// Current axis positions; inTxCnc compares posX and posY with the last buffered point and
        /// then stores them as that point.
        /// </summary>
        private static double posX;
        private static double posY;
        private static double posZ;
        private static double posW;
        private static double posC;
        private static double posU;
        private static double posV;

        private static long lastCmd;
        private static double lastVel;
        private static double lastVelRot;
        private static double actualVelRot;

        private static float lastOvr;
        private static float ovr;

        /// <summary>
        /// Returns the status code written by the helper calls, 0 if they write nothing; on success
        /// Risposta ends as "$", and if parsing fails it holds the parser's text.
        /// </summary>
        public static uint inTxCnc(string Comando, ref StringBuilder Risposta, string nCmd)
        {
            bool boolRet = false;
            uint retVal = 0;
            Risposta.Clear();

            beldenoISOClass.ReportCmd("### " + Comando + " ###", true);
            beldenoISOClass.sb_Trim(Comando);

            bool isNoError = true;
            try
            {
                // Any exception thrown here is swallowed and processing continues; only a false
                // result aborts, returning 0x80000000 with fError 1.
                beldenoISOClass.ReportCmd("ListRemove 1", true);
                if (!ListRemove())
                {
                    retVal = 0x80000000;
                    beldenoISOClass.fError = 1;
                    return retVal;
                }
            }
            catch
            {
            }

            if (isNoError)
            {
                string s2write;
                // ParseCmd may rewrite Comando, and the later send step uses that rewritten text.
                isNoError = ParseCmd(ref Comando, out s2write);
                Risposta.Clear();
                Risposta.Append(s2write);
            }

            if (isNoError)
            {
                
                // The point path is taken only when speed mode is unavailable or fLabelBiarc is
                // set; otherwise the command goes down the send path below.
                if (fG01 && (!beldenoISOClass.canSpeedMode() || beldenoISOClass.fLabelBiarc))
                {
                    fG01 = false;

                    bool boolRetLinee;
                    bool isBreak;

                    double dist = Distanza((float)posX, (float)posY, (float)beldenoISOClass.last_g0_posX, (float)beldenoISOClass.last_g0_posY);
                    // A jump longer than m_dSogliaG1 counts as a long move; for example, if
                    // Distanza returns 7 and the threshold is 5, the buffer is flushed both before
                    // and after this point.
                    boolRetLinee = dist > beldenoISOClass.m_dSogliaG1;
                    dista_old = dist;

                    isBreak = true;
                    // A zero or negative m_MaxPoint disables the limit; for example, with
                    // m_MaxPoint 100 a fCountPoint of 101 forces a flush.
                    if (beldenoISOClass.m_MaxPoint > 0 && beldenoISOClass.fCountPoint > beldenoISOClass.m_MaxPoint)
                    {
                        isBreak = false;
                        beldenoISOClass.ReportCmd("Break MaxPoint", true);
                    }

                    // The flush happens only while GetWork reports h1 busy, and the point counter
                    // restarts from zero.
                    if ((boolRetLinee || !isBreak) && beldenoISOClass.GetWork(beldenoISOClass.h1))
                    {
                        if (!InterIso_gestioneSvuotamentoBuffer(ref retVal))
                        {
                            beldenoISOClass.fError = 2;
                            return retVal;
                        }
                        fAddPoint = true;
                        beldenoISOClass.fCountPoint = 0;
                        isBreak = false;
                    }

                    if (!InterIso_gestioneAggiuntaPunto(ref retVal))
                    {
                        beldenoISOClass.fError = 3;
                        return retVal;
                    }

                    // Stored after the add, so the next call measures its distance from this
                    // point.
                    beldenoISOClass.last_g0_posX = posX;
                    beldenoISOClass.last_g0_posY = posY;

                    // After a long move the point is flushed at once and then added again to seed
                    // the new buffer.
                    if (boolRetLinee && beldenoISOClass.GetWork(beldenoISOClass.h1))
                    {
                        if (!InterIso_gestioneSvuotamentoBuffer(ref retVal))
                        {
                            beldenoISOClass.fError = 4;
                            return retVal;
                        }
                        fAddPoint = true;
                        beldenoISOClass.fCountPoint = 0;
                        if (!InterIso_gestioneAggiuntaPunto(ref retVal))
                        {
                            beldenoISOClass.fError = 5;
                            return retVal;
                        }
                    }

                }
                else
                {
                    // Any pending points are flushed before a plain command, so the machine
                    // receives them in order.
                    if (beldenoISOClass.GetWork(beldenoISOClass.h1))
                    {
                        if (!InterIso_gestioneSvuotamentoBuffer(ref retVal))
                        {
                            beldenoISOClass.fError = 6;
                            return retVal;
                        }
                        fAddPoint = true;
                        beldenoISOClass.fCountPoint = 0;
                    }


                    if (Comando != "")
                    {
                        // The main command goes first, then the mCommand entries in index order;
                        // the counter is reset only if every send succeeds.
                        if (multicommand > 0)
                        {
                            beldenoISOClass.ReportCmd("spedisci 1", true);
                            boolRet = InterIso_spedisciComando(Comando, ref retVal);

                            if (!boolRet)
                            {
                                beldenoISOClass.fError = 7;
                                return retVal;
                            }
                            for (int i = 0; i < multicommand; i++)
                            {
                                beldenoISOClass.ReportCmd("spedisci 1+" + i.ToString(), true);
                                boolRet = InterIso_spedisciComando(mCommand[i], ref retVal);

                                if (!boolRet)
                                {
                                    beldenoISOClass.fError = 8;
                                    return retVal;
                                }
                            }
                            multicommand = 0;
                        }
                        else
                        {
                            boolRet = true;
                            beldenoISOClass.ReportCmd("spedisci 2", true);
                            boolRet = InterIso_spedisciComando(Comando, ref retVal);
                        }

                        if (!boolRet)
                        {
                            beldenoISOClass.fError = 9;
                            return retVal;
                        }

                    }
                }

                Risposta.Clear();
                Risposta.Append("$");
            }

            return retVal;
        }
    }
}
