/*
 * Takes one line of an ISO program and acts on it. Lines starting with '*' are only logged. All
 * other lines are trimmed and parsed, then either buffered as points or sent on as commands. The
 * static fields keep state between calls, such as the position in posX/posY and the fG01 flag that
 * the point path reads and clears, so lines must be fed in program order. While work is active on
 * h1, a point batch is flushed when a move is long, when the point count passes a limit, or before
 * a command is sent.
 */
namespace dorvoNix
{
    using System.Media;
    using System.Text;

        public partial class ISOtraslate
        {
            /// <summary>
            /// Selects the point-buffering path in inTxCnc, which clears it as soon as it takes
            /// that path.
            /// </summary>
            private static bool fG01 = false;
            /// <summary>
            /// Set to true after every buffer flush in inTxCnc, just before the next point is
            /// added.
            /// </summary>
            private static bool fAddPoint = false;
            public static float Xini = 0f;
            public static float Yini = 0f;
            public static float Zini = 0f;
            public static float Zfine = 0f;
            public static float Xfine = 0f;
            public static float Yfine = 0f;
            public static float feed = 500f;
            /// <summary>
            /// Position of the incoming point. Only posX and posY enter the distance check in
            /// inTxCnc, where they are cast to float.
            /// </summary>
            private static double posX = 0.0;
            private static double posY = 0.0;
            private static double posZ = 0.0;
            private static double posW = 0.0;
            private static double posC = 0.0;
            private static double posU = 0.0;
            private static double posV = 0.0;
            private static long lastCmd = 0L;
            private static double lastVel = 0.0;
            private static double lastVelRot = 0.0;
            private static double actualVelRot = 0.0;
            private static float lastOvr = -1f;
            private static float ovr = 1f;
            public static float XCorreIni = 0f;
            public static float XCorreFine = 0f;
            public static float YCorreIni = 0f;
            public static float YCorreFine = 0f;

            /// <summary>
            /// Logs, parses and forwards one program line. Returns 0 on success, or the error code
            /// left in retVal by the failing step. Risposta ends as "$" when the line is accepted.
            /// </summary>
            public static uint inTxCnc(string Comando, ref StringBuilder Risposta, string nCmd)
            {
                // Stays 0 unless the ListRemove failure sets 0x80000000 or a step writes its own
                // code through ref. Each failure exit also sets fError to a distinct value from 1
                // to 9, so fError names the failing step.
                uint retVal = 0;
                Risposta.Clear();
                bool proceed = false;
                // Lines starting with '*' are logged and answered with "$" but are never parsed or
                // sent.
                if (Comando[0] == '*')
                {
                    beldenoISOClass.ReportCmd("### " + Comando + " ###", true);
                    proceed = false;
                    Risposta.Append("$");
                    Comando = "";
                }
                else
                {
                    beldenoISOClass.ReportCmd("### " + Comando + " ###", true);
                    Comando = beldenoISOClass.sb_Trim(Comando);
                    proceed = true;
                    // An exception from ListRemove is swallowed and parsing goes on. Only a false
                    // return aborts the line.
                    try
                    {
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
                    if (proceed)
                    {
                        string s2write;
                        // ParseCmd may rewrite Comando. When it returns false, Risposta keeps the
                        // text s2write and the method returns 0 without sending anything.
                        proceed = ParseCmd(ref Comando, out s2write);
                        Risposta.Clear();
                        Risposta.Append(s2write);
                    }
                    if (proceed)
                    {
                        // The point path runs only when fG01 is set and either speed mode is
                        // unavailable or fLabelBiarc is set. Otherwise the line takes the command
                        // path below.
                        if (fG01 && (!beldenoISOClass.canSpeedMode() || beldenoISOClass.fLabelBiarc))
                        {
                            fG01 = false;
                            bool isLongMove = false;
                            bool overMaxPoint = false;
                            double dist = Distanza((float)posX, (float)posY, (float)beldenoISOClass.last_g0_posX, (float)beldenoISOClass.last_g0_posY);
                            // The test is strict: with m_dSogliaG1 = 10, a dist of 15 is a long
                            // move but a dist of exactly 10 is not.
                            isLongMove = dist > beldenoISOClass.m_dSogliaG1;
                            dista_old = dist;
                            // A limit of 0 or less turns the count check off. With m_MaxPoint =
                            // 50, the batch breaks once fCountPoint reaches 51.
                            if ((beldenoISOClass.m_MaxPoint > 0) && (beldenoISOClass.fCountPoint > beldenoISOClass.m_MaxPoint))
                            {
                                overMaxPoint = true;
                                beldenoISOClass.ReportCmd("Break MaxPoint", true);
                            }
                            // The flush happens only while work is active on h1, so the new point
                            // then starts a fresh batch with a zero count.
                            if ((isLongMove || overMaxPoint) && beldenoISOClass.GetWork(beldenoISOClass.h1))
                            {
                                if (!InterIso_gestioneSvuotamentoBuffer(ref retVal))
                                {
                                    beldenoISOClass.fError = 2;
                                    return retVal;
                                }
                                fAddPoint = true;
                                beldenoISOClass.fCountPoint = 0;
                                overMaxPoint = false;
                            }
                            if (!InterIso_gestioneAggiuntaPunto(ref retVal))
                            {
                                beldenoISOClass.fError = 3;
                                return retVal;
                            }
                            // Updated after the add, so the next point measures its distance from
                            // this one.
                            beldenoISOClass.last_g0_posX = posX;
                            beldenoISOClass.last_g0_posY = posY;
                            // A long move gets a second flush after the point is added. The same
                            // point is then added again so that it opens the next batch.
                            if (isLongMove && beldenoISOClass.GetWork(beldenoISOClass.h1))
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
                            // A non-point line first closes any pending batch, so buffered points
                            // go out before the command.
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
                            // An empty Comando after parsing sends nothing but is still answered
                            // with "$".
                            if (Comando != "")
                            {
                                bool boolRet;
                                // When multicommand is positive, the main line goes first, then
                                // mCommand[0] through mCommand[multicommand-1] in order. The
                                // counter is reset so the next line does not resend them.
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
                        // Reached only when every step succeeded, so the parser's text is replaced
                        // with "$".
                        Risposta.Clear();
                        Risposta.Append("$");
                    }
                }
                return retVal;
            }
        }
}
