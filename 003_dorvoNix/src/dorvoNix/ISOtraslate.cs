namespace dorvoNix
{
    using System.Media;
    using System.Text;

        public partial class ISOtraslate
        {
            private static bool fG01 = false;
            private static bool fAddPoint = false;
            public static float Xini = 0f;
            public static float Yini = 0f;
            public static float Zini = 0f;
            public static float Zfine = 0f;
            public static float Xfine = 0f;
            public static float Yfine = 0f;
            public static float feed = 500f;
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
            /// left in num by the failing step. Risposta ends as "$" when the line is accepted.
            /// </summary>
            public static uint inTxCnc(string Comando, ref StringBuilder Risposta, string nCmd)
            {
                bool flag = false;
                uint num = 0;
                uint num2 = 0;
                uint num3 = 0;
                Risposta.Clear();
                bool flag2 = false;
                // An empty Comando throws here. Lines starting with '*' are only logged and
                // acknowledged, and are never sent.
                if (Comando[0] == '*')
                {
                    beldenoISOClass.ReportCmd("### " + Comando + " ###", true);
                    flag2 = false;
                    Risposta.Append("$");
                    Comando = "";
                }
                else
                {
                    beldenoISOClass.ReportCmd("### " + Comando + " ###", true);
                    Comando = beldenoISOClass.sb_Trim(Comando);
                    flag2 = true;
                    // Only a false result from ListRemove aborts the line. An exception from it is
                    // swallowed and parsing goes on.
                    try
                    {
                        beldenoISOClass.ReportCmd("ListRemove 1", true);
                        if (!ListRemove())
                        {
                            num = 0x80000000;
                            // Each failure point sets a distinct fError value (1 to 9) so the
                            // failing step can be told apart.
                            beldenoISOClass.fError = 1;
                            return num;
                        }
                    }
                    catch
                    {
                    }
                    if (flag2)
                    {
                        string str;
                        // ParseCmd may rewrite Comando. Its reply text stays in Risposta if
                        // parsing fails.
                        flag2 = ParseCmd(ref Comando, out str);
                        Risposta.Clear();
                        Risposta.Append(str);
                    }
                    if (flag2)
                    {
                        // Linear moves are buffered only when speed mode is unavailable or a biarc
                        // label is set. Otherwise the buffer is flushed and the command goes out
                        // directly.
                        if (fG01 && (!beldenoISOClass.canSpeedMode() || beldenoISOClass.fLabelBiarc))
                        {
                            fG01 = false;
                            bool flag3 = false;
                            bool flag4 = false;
                            // The XY distance from the last buffered point decides whether this
                            // move is a long jump.
                            double num4 = Distanza((float)posX, (float)posY, (float)beldenoISOClass.last_g0_posX, (float)beldenoISOClass.last_g0_posY);
                            flag3 = num4 > beldenoISOClass.m_dSogliaG1;
                            dista_old = num4;
                            // An m_MaxPoint of zero or less disables the point limit. The flush
                            // happens once the count goes past the limit.
                            if ((beldenoISOClass.m_MaxPoint > 0) && (beldenoISOClass.fCountPoint > beldenoISOClass.m_MaxPoint))
                            {
                                flag4 = true;
                                beldenoISOClass.ReportCmd("Break MaxPoint", true);
                            }
                            // The buffer is flushed before the new point is added, so the point
                            // starts a fresh buffer.
                            if ((flag3 || flag4) && beldenoISOClass.GetWork(beldenoISOClass.h1))
                            {
                                if (!InterIso_gestioneSvuotamentoBuffer(ref num))
                                {
                                    beldenoISOClass.fError = 2;
                                    return num;
                                }
                                fAddPoint = true;
                                beldenoISOClass.fCountPoint = 0;
                                flag4 = false;
                            }
                            if (!InterIso_gestioneAggiuntaPunto(ref num))
                            {
                                beldenoISOClass.fError = 3;
                                return num;
                            }
                            // Later distances are measured from this point.
                            beldenoISOClass.last_g0_posX = posX;
                            beldenoISOClass.last_g0_posY = posY;
                            // For a long jump, the far point is flushed on its own and then added
                            // again, so it also starts the next buffer.
                            if (flag3 && beldenoISOClass.GetWork(beldenoISOClass.h1))
                            {
                                if (!InterIso_gestioneSvuotamentoBuffer(ref num))
                                {
                                    beldenoISOClass.fError = 4;
                                    return num;
                                }
                                fAddPoint = true;
                                beldenoISOClass.fCountPoint = 0;
                                if (!InterIso_gestioneAggiuntaPunto(ref num))
                                {
                                    beldenoISOClass.fError = 5;
                                    return num;
                                }
                            }
                        }
                        else
                        {
                            if (beldenoISOClass.GetWork(beldenoISOClass.h1))
                            {
                                if (!InterIso_gestioneSvuotamentoBuffer(ref num))
                                {
                                    beldenoISOClass.fError = 6;
                                    return num;
                                }
                                fAddPoint = true;
                                beldenoISOClass.fCountPoint = 0;
                            }
                            // A command emptied by the parser sends nothing but is still
                            // acknowledged.
                            if (Comando != "")
                            {
                                bool flag6;
                                // The main command goes first, then the follow-ups in order. The
                                // count is cleared only after all of them are sent, so on failure
                                // it stays set.
                                if (multicommand > 0)
                                {
                                    beldenoISOClass.ReportCmd("spedisci 1", true);
                                    flag6 = InterIso_spedisciComando(Comando, ref num);
                                    if (!flag6)
                                    {
                                        beldenoISOClass.fError = 7;
                                        return num;
                                    }
                                    for (int i = 0; i < multicommand; i++)
                                    {
                                        beldenoISOClass.ReportCmd("spedisci 1+" + i.ToString(), true);
                                        flag6 = InterIso_spedisciComando(mCommand[i], ref num);
                                        if (!flag6)
                                        {
                                            beldenoISOClass.fError = 8;
                                            return num;
                                        }
                                    }
                                    multicommand = 0;
                                }
                                else
                                {
                                    flag6 = true;
                                    beldenoISOClass.ReportCmd("spedisci 2", true);
                                    flag6 = InterIso_spedisciComando(Comando, ref num);
                                }
                                if (!flag6)
                                {
                                    beldenoISOClass.fError = 9;
                                    return num;
                                }
                            }
                        }
                        // The acknowledgement "$" replaces the parser's reply.
                        Risposta.Clear();
                        Risposta.Append("$");
                    }
                }
                return num;
            }
        }
}
