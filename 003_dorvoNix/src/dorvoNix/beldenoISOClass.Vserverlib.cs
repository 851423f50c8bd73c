using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;

namespace dorvoNix
{
    /// <summary>
    /// What 019_Vserverlib's older copy of beldenoISOClass adds to this one: the firmware level
    /// table LivelliFW and ListRemove (sending the queued commands to the board), ported here.
    /// </summary>
    public partial class beldenoISOClass
    {
        /// <summary>The biarc plug-in as the class names it (same members as dorvoNix.InterIso).</summary>
        public class InterIso : dorvoNix.InterIso { }

        // Start and end point of the last command (uncorrected and corrected by the blade offset),
        // kept between ListRemove calls.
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
        public static float fAccXY = 0;
        /// <summary>In ISO-file mode the lines go to ISOtraslate's list instead of the board.</summary>
        public static List<string> fileisodst = ISOtraslate.fileisodst;

        class LivelliFW
        {
            struct INDICI
            {
                public string Max;
                public string Med;
                public string Min;
            }
            List<INDICI> lv = new List<INDICI>();

            public LivelliFW() { }

            public void Clear()
            {
                lv.Clear();
            }


            public void Add(string vMax, string vMed, string vMin)
            {
                INDICI tmp;
                tmp.Max = vMax;
                tmp.Med = vMed;
                tmp.Min = vMin;
                lv.Add(tmp);
            }

            /// <summary>
            /// Returns the index of the last entry whose major, middle and minor parts are all
            /// numerically less than or equal to the given ones, or -1 if none matches. With
            /// entries 04.03.001 and 04.03.004, firmware 04.03.002 gives 0, 04.03.005 gives 1 and
            /// 04.02.009 gives -1.
            /// </summary>
            public int GetLivello(string vMax, string vMed, string vMin)
            {
                int last = -1;
                int found = 0;
                for (int i = 0; i < lv.Count; i++)
                {
                    // Each search starts after the last match, so the loop ends on the highest
                    // matching index. A non-numeric part throws, and the caller turns that into
                    // level 0.
                    found = lv.FindIndex(last + 1, ii => int.Parse(ii.Max) <= int.Parse(vMax) && int.Parse(ii.Med) <= int.Parse(vMed) && int.Parse(ii.Min) <= int.Parse(vMin));
                    if (found > -1) last = found;
                }
                return last;
            }
        }

        /// <summary>
        /// Invio comandi in attesa al controllo
        /// </summary>
        /// <returns></returns>
        public static bool ListRemove()
        {
            // Sends at most the first queued command to the board, rewritten for speed,
            // acceleration and blade offset. Returns false only when the board refuses the line.
            bool Esito = true;
            int i = 0;
            string strVar = string.Empty;
            bool fGrande = false;
            double row = m_RaggioMin;

            if (ListCmd.Count == 0)
                return true;

            if (GetIsoLoading(h1))
                return true;
            //lavora gli assi
            if (GetACalibrationRunning(h1, ASSEX))
                return true;
            if (GetACalibrationRunning(h1, ASSEY))
                return true;
            if (GetACalibrationRunning(h1, ASSEZ))
                return true;
            if (GetACalibrationRunning(h1, ASSEW))
                return true;

            // header file ISO
            strVar = "G600 X0.000 Y0.000" + Environment.NewLine;
            strVar += "G04 F0.5" + Environment.NewLine;
            i = strVar.Length; strVar = string.Empty;

            // una sola istruzione
            if ((ListCmd[0].Length + i) > IsoBufferFree(h1))
                return true;

            // esclude la ripetizione dei comandi
            if ((ListCmd[0] != lastISO) || (!ListCmd[0].Contains("G01")))
            {
                lastISO = ListCmd[0];

                // analizzo ISO
                if ((ListCmd[0].Contains("G02")) || (ListCmd[0].Contains("G03")))
                {
                    // aggiusta la velocità
                    if (ListCmd[0].Contains("A"))
                    {
                        i = ListCmd[0].IndexOf("A");
                        double angolo = double.Parse(ListCmd[0].Substring(i + 1));
                        ListCmd[0] = ListCmd[0].Substring(0, i - 1) + Environment.NewLine;
                        if (lastAcc[ASSEX] > 0)
                        {
                            // Acceleration from the requested value: 1000 * m_dRapp / (60 *
                            // lastAcc). With m_dRapp 20 and lastAcc 10 this gives 20000 / 600 =
                            // 33.33, capped at XYacc. A value equal to the last one set becomes 0,
                            // so no G600 is repeated.
                            float fTmp = 1000 * (float)m_dRapp / (60 * lastAcc[ASSEX]);
                            InterIso.BIARC_SetAccel(fTmp, ASSEX);
                            InterIso.BIARC_SetAccel(fTmp, ASSEY);

                            fAccXY = fTmp;
                            if (fAccXY > XYacc)
                                fAccXY = XYacc;
                            if (fAccXY == lastAccSet)
                                fAccXY = 0;
                        }
                    }

                    // analizzo R se presente
                    // cambia la velocità del G2/G3 se il raggio è minore di quello consentito con lo spigolo 45°
                    if (ListCmd[0].Contains("R"))
                    {
                        i = ListCmd[0].IndexOf("R");
                        int ii = ListCmd[0].IndexOf(" ", i);
                        // The radius is read up to the next space. Its sign is dropped here
                        // because only its size decides speed and fallback.
                        row = Math.Abs(double.Parse(ListCmd[0].Substring(i + 1, ii - i)));
                        // A radius below 0.1 skips all rewriting and sending: the line jumps to
                        // FINE and is removed without reaching the board.
                        if (row < 0.1)
                            goto FINE;

                        // Arcs tighter than m_RaggioMaxCorre are marked for feed and acceleration
                        // reduction further down.
                        if (row < m_RaggioMaxCorre)
                        {
                            fGrande = true;
                        }
                        // An arc whose radius is outside [m_RaggioMinLimite, m_RaggioMax] is
                        // replaced by a straight G01 to the same end point. The reduction flag set
                        // just above still applies to it.
                        if ((row > m_RaggioMax) || (row < m_RaggioMinLimite))
                        {
                            i = ListCmd[0].IndexOf("X");
                            ii = ListCmd[0].IndexOf(" ", i);
                            double x = double.Parse(ListCmd[0].Substring(i + 1, ii - i));
                            i = ListCmd[0].IndexOf("Y");
                            ii = ListCmd[0].IndexOf(" ", i);
                            double y = double.Parse(ListCmd[0].Substring(i + 1, ii - i));
                            ListCmd[0] = "G01 X" + x.ToString("0.000") + " Y" + y.ToString("0.000") + Environment.NewLine;
                        }
                    }
                }
                else
                    if (ListCmd[0].Contains("G01"))
                {
                    if (ListCmd[0].Contains("A"))
                    {
                        i = ListCmd[0].IndexOf("A");
                        double angolo = double.Parse(ListCmd[0].Substring(i + 1));
                        ListCmd[0] = ListCmd[0].Substring(0, i - 1) + Environment.NewLine;

                        // Below m_G1Limit the angle counts as a corner, and acceleration follows
                        // the requested value. Otherwise the full XYacc is restored.
                        if (angolo < m_G1Limit)
                        {
                            if (lastAcc[ASSEX] > 0) // cambio lavorazione
                            {
                                float fTmp = 1000 * (float)m_dRapp / (60 * lastAcc[ASSEX]);
                                InterIso.BIARC_SetAccel(fTmp, ASSEX);
                                InterIso.BIARC_SetAccel(fTmp, ASSEY);

                                fAccXY = fTmp;
                                if (fAccXY > XYacc)
                                    fAccXY = XYacc;
                                if (fAccXY == lastAccSet)
                                    fAccXY = 0;
                            }
                        }
                        else
                        {
                            fAccXY = XYacc;
                            if (fAccXY == lastAccSet)
                                fAccXY = 0;
                        }
                    }
                }
                else
                    if (ListCmd[0].Contains("G00"))
                {
                    // A G00 with no feed restores full XY acceleration, unless that is already the
                    // value last set.
                    if (!ListCmd[0].Contains("F"))
                    {
                        fAccXY = XYacc;
                        if (fAccXY == lastAccSet)
                            fAccXY = 0;
                    }
                }
                else
                {
                    i = 0;
                }

                if (ListCmd[0].Contains("F"))
                {
                    if (ListCmd[0].Contains("G01") || ListCmd[0].Contains("G02") || ListCmd[0].Contains("G03"))
                    {
                        // diminuisco velocità in presenza di spigoli
                        if ((fGrande) && (fTangenzialitaOn) && (!fSpeedMode))
                        {
                            fGrande = false;
                            if (m_FeedRed > 1)
                            {
                                i = ListCmd[0].IndexOf("F");
                                // Divisor goes linearly from m_FeedRed at m_RaggioMin to 1 at
                                // m_RaggioMaxCorre. With RaggioMin 3, RaggioMaxCorre 60, FeedRed 2
                                // and R 31.5: 28.5/57 = 0.5, 0.5*(1-2)+2 = 1.5, so F3 becomes F2.
                                // Below RaggioMin the divisor is capped at m_FeedRed.
                                double tmp = ((row - m_RaggioMin) / (m_RaggioMaxCorre - m_RaggioMin) * (1 - m_FeedRed) + m_FeedRed);
                                if (tmp > m_FeedRed) tmp = m_FeedRed;
                                double subStrTmp = double.Parse(ListCmd[0].Substring(i + 1));
                                tmp = subStrTmp / tmp;
                                // The reduced feed never goes below a tenth of m_FeedMin.
                                if (tmp < m_FeedMin / 10) tmp = m_FeedMin / 10;
                                ListCmd[0] = ListCmd[0].Substring(0, i - 1) + " F" + tmp.ToString("0.000") + Environment.NewLine;
                            }
                            if (m_AccRed > 1)
                            {
                                if (lastAcc[ASSEX] > 0)
                                {
                                    float fTmp = 1000 * (float)m_dRapp / (60 * lastAcc[ASSEX]);
                                    // Same linear scale as the feed, applied to acceleration: at R
                                    // equal to m_RaggioMin it is divided by m_AccRed, and at
                                    // m_RaggioMaxCorre it is left as is.
                                    double tmp = ((row - m_RaggioMin) / (m_RaggioMaxCorre - m_RaggioMin) * (1 - m_AccRed) + m_AccRed);
                                    if (tmp > m_AccRed) tmp = m_AccRed;
                                    fAccXY = ((float)(fTmp / (float)tmp));
                                    if (fAccXY > XYacc)
                                        fAccXY = XYacc;
                                    if (fAccXY == lastAccSet)
                                        fAccXY = 0;
                                }
                                if (fAccXY > 0)
                                {
                                    strVar = "G600 X" + fAccXY.ToString("0.000") + " Y" + fAccXY.ToString("0.000") + Environment.NewLine;
                                    lastAccSet = fAccXY;
                                    fAccXY = 0;
                                }
                            }
                            // A radius below m_RaggioMin replaces any G600 prefix with a
                            // half-second dwell before the arc.
                            if (row < m_RaggioMin)
                            {
                                strVar = "G04 F0.5" + Environment.NewLine;
                            }
                        }
                        else
                        {
                            i = ListCmd[0].IndexOf("F");
                            if ((fTangenzialitaOn) && (!fSpeedMode))
                            {
                                // Outside the reduction case the feed is only raised to m_FeedMin
                                // while tangential control is on. Otherwise it is replaced by the
                                // current lastVel.
                                double tmp = double.Parse(ListCmd[0].Substring(i + 1));
                                if (tmp < m_FeedMin)
                                    tmp = m_FeedMin;
                                ListCmd[0] = ListCmd[0].Substring(0, i - 1) + " F" + tmp.ToString("0.000") + Environment.NewLine;
                            }
                            else
                            {
                                ListCmd[0] = ListCmd[0].Substring(0, i - 1) + " F" + lastVel.ToString("0.000") + Environment.NewLine;
                            }
                        }
                    }
                }
                // A pending acceleration change is sent as a G600 line in front of the command, in
                // the same SetIso call.
                if (fAccXY > 0)
                {
                    strVar = "G600 X" + fAccXY.ToString("0.000") + " Y" + fAccXY.ToString("0.000") + Environment.NewLine;
                    lastAccSet = fAccXY;
                    fAccXY = 0;
                }


                // cambio offset in tempo reale
                if ((fUte45 == 1) || (OffsetL != 0) || (OffsetT != 0))
                {
                    // strVar carries the repositioning G00 below; the pending G600 or dwell is
                    // kept aside and goes in front of the command again.
                    string strPre = strVar;
                    if (ListCmd[0].Contains("G00"))
                    {
                        if (1 == ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X"))
                            if (1 == ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y"))
                                if (1 == ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "Z"))
                                {
                                    // For G00 the direction is the Z (or W) value in degrees.
                                    // Example: Z90, OffsetL 1, OffsetT 0 moves the point by X+0,
                                    // Y+1.
                                    XCorreFine = (float)(Xfine + OffsetL * Math.Cos(Zfine * Math.PI / 180) - OffsetT * Math.Sin(Zfine * Math.PI / 180));
                                    YCorreFine = (float)(Yfine + OffsetL * Math.Sin(Zfine * Math.PI / 180) + OffsetT * Math.Cos(Zfine * Math.PI / 180));
                                    ListCmd[0] = "G00X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "Z" + Zfine.ToString("0.000") + Environment.NewLine;
                                    // Stored in radians, because the G01/G02/G03 branches below
                                    // use Zini and Zfine as radians.
                                    Zfine = (float)((double)Zfine * Math.PI / 180);
                                }
                                else
                                    if (1 == ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "W"))
                                {
                                    XCorreFine = (float)(Xfine + OffsetL * Math.Cos(Zfine * Math.PI / 180) - OffsetT * Math.Sin(Zfine * Math.PI / 180));
                                    YCorreFine = (float)(Yfine + OffsetL * Math.Sin(Zfine * Math.PI / 180) + OffsetT * Math.Cos(Zfine * Math.PI / 180));
                                    ListCmd[0] = "G00X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "W" + Zfine.ToString("0.000") + Environment.NewLine;
                                    Zfine = (float)((double)Zfine * Math.PI / 180);
                                }
                    }

                    if (ListCmd[0].Contains("G01"))
                    {
                        ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X");
                        ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y");
                        // For a line the direction is the angle from the previous end point to
                        // this one.
                        Zfine = (float)Math.Atan2(Yfine - Yini, Xfine - Xini);
                        XCorreIni = (float)(Xini + OffsetL * Math.Cos(Zfine) - OffsetT * Math.Sin(Zfine));
                        YCorreIni = (float)(Yini + OffsetL * Math.Sin(Zfine) + OffsetT * Math.Cos(Zfine));
                        strVar = "G00X" + XCorreIni.ToString("0.000") + "Y" + YCorreIni.ToString("0.000") + Environment.NewLine;
                        // If the corrected start does not match where the previous corrected move
                        // ended, a G00 to the corrected start is sent first, so the blade reaches
                        // the new offset path.
                        if ((XCorreIni != XCorreFine) || (YCorreIni != YCorreFine))
                        {
                            if (inISO && isoFile) fileisodst.Add(strVar);
                            else
                            {
                                Esito = Esito && SetIso(h1, strVar, strVar.Length);
                            }
                            if ((fReportMask & DEF_REPORT_OUT) > 0)
                            {
                                ReportOut(strVar, true);
                            }
                        }
                        XCorreFine = (float)(Xfine + OffsetL * Math.Cos(Zfine) - OffsetT * Math.Sin(Zfine));
                        YCorreFine = (float)(Yfine + OffsetL * Math.Sin(Zfine) + OffsetT * Math.Cos(Zfine));
                        if (1 == ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F"))
                        {
                            // The rewritten line always has three decimals and no spaces, whatever
                            // PRECISION is.
                            ListCmd[0] = "G01X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "F" + feed.ToString("0.000") + Environment.NewLine;
                        }
                        else
                        {
                            ListCmd[0] = "G01X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + Environment.NewLine;
                        }
                    }

                    if (ListCmd[0].Contains("G02"))
                    {
                        ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X");
                        ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y");
                        float rag;
                        ip_ConvRigaASCII_NUM(out rag, ListCmd[0], "R");
                        // Arc centre from the radius. Centro_Raggio returns hundredths as
                        // integers, hence the division by 100.
                        Point tmp = Centro_Raggio(rag, Xini, Xfine, Yini, Yfine, 0);
                        Zini = (float)Math.Atan2(Yini - (double)tmp.Y / 100, Xini - (double)tmp.X / 100);
                        Zfine = (float)Math.Atan2(Yfine - (double)tmp.Y / 100, Xfine - (double)tmp.X / 100);
                        // The end direction is the start direction plus twice asin(half chord /
                        // radius), the angle swept by the arc. For G03 it is subtracted.
                        Zfine = (float)(Math.Asin(Math.Sqrt(Math.Pow(Xini - Xfine, 2) + Math.Pow(Yini - Yfine, 2)) / (2 * (Math.Abs(rag)))) * 2 + Zini);
                        XCorreIni = (float)(Xini + OffsetL * Math.Cos(Zini) - OffsetT * Math.Sin(Zini));
                        YCorreIni = (float)(Yini + OffsetL * Math.Sin(Zini) + OffsetT * Math.Cos(Zini));
                        strVar = "G00X" + XCorreIni.ToString("0.000") + "Y" + YCorreIni.ToString("0.000") + Environment.NewLine;
                        if ((XCorreIni != XCorreFine) || (YCorreIni != YCorreFine))
                        {
                            if (inISO && isoFile) fileisodst.Add(strVar);
                            else
                            {
                                Esito = Esito && SetIso(h1, strVar, strVar.Length);
                            }
                            if ((fReportMask & DEF_REPORT_OUT) > 0)
                            {
                                ReportOut(strVar, true);
                            }
                        }
                        XCorreFine = (float)(Xfine + OffsetL * Math.Cos(Zfine) - OffsetT * Math.Sin(Zfine));
                        YCorreFine = (float)(Yfine + OffsetL * Math.Sin(Zfine) + OffsetT * Math.Cos(Zfine));
                        if (1 == ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F"))
                        {
                            // The radius keeps its sign and grows in size by OffsetT. Example: R-5
                            // with OffsetT 1 becomes R-6.
                            ListCmd[0] = "G02X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "R" + ((Math.Abs(rag) / rag) * (Math.Abs(rag) + OffsetT)).ToString("0.000") + "F" + feed.ToString("0.000") + Environment.NewLine;
                        }
                        else
                        {
                            ListCmd[0] = "G02X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "R" + ((Math.Abs(rag) / rag) * (Math.Abs(rag) + OffsetT)).ToString("0.000") + Environment.NewLine;
                        }
                    }

                    if (ListCmd[0].Contains("G03"))
                    {
                        ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X");
                        ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y");
                        float rag;
                        ip_ConvRigaASCII_NUM(out rag, ListCmd[0], "R");
                        Point tmp = Centro_Raggio(rag, Xini, Xfine, Yini, Yfine, 1);
                        Zini = (float)Math.Atan2(Yini - (double)tmp.Y / 100, Xini - (double)tmp.X / 100);
                        Zfine = (float)Math.Atan2(Yfine - (double)tmp.Y / 100, Xfine - (double)tmp.X / 100);
                        Zfine = (float)(Zini - (Math.Asin(Math.Sqrt(Math.Pow(Xini - Xfine, 2) + Math.Pow(Yini - Yfine, 2)) / (2 * (Math.Abs(rag))))) * 2);
                        XCorreIni = (float)(Xini + OffsetL * Math.Cos(Zini) - OffsetT * Math.Sin(Zini));
                        YCorreIni = (float)(Yini + OffsetL * Math.Sin(Zini) + OffsetT * Math.Cos(Zini));
                        strVar = "G00X" + XCorreIni.ToString("0.000") + "Y" + YCorreIni.ToString("0.000") + Environment.NewLine;
                        if ((XCorreIni != XCorreFine) || (YCorreIni != YCorreFine))
                        {
                            if (inISO && isoFile) fileisodst.Add(strVar);
                            else
                            {
                                Esito = Esito && SetIso(h1, strVar, strVar.Length);
                            }
                            if ((fReportMask & DEF_REPORT_OUT) > 0)
                            {
                                ReportOut(strVar, true);
                            }
                        }
                        XCorreFine = (float)(Xfine + OffsetL * Math.Cos(Zfine) - OffsetT * Math.Sin(Zfine));
                        YCorreFine = (float)(Yfine + OffsetL * Math.Sin(Zfine) + OffsetT * Math.Cos(Zfine));
                        if (1 == ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F"))
                        {
                            ListCmd[0] = "G03X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "R" + ((Math.Abs(rag) / rag) * (Math.Abs(rag) + OffsetT)).ToString("0.000") + "F" + feed.ToString("0.000") + Environment.NewLine;
                        }
                        else
                        {
                            ListCmd[0] = "G03X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "R" + ((Math.Abs(rag) / rag) * (Math.Abs(rag) + OffsetT)).ToString("0.000") + Environment.NewLine;
                        }
                    }
                    // The uncorrected end point and direction become the start of the next
                    // command's correction.
                    Xini = Xfine;
                    Yini = Yfine;
                    Zini = Zfine;
                    XCorreIni = XCorreFine;
                    YCorreIni = YCorreFine;
                    strVar = strPre;
                }
                // In ISO-file mode the lines are collected in fileisodst instead of going to the
                // board, and count as sent.
                if (inISO && isoFile) { fileisodst.Add(strVar + ListCmd[0]); Esito = true; }
                else
                {
                    Esito = Esito && SetIso(h1, strVar + ListCmd[0], strVar.Length + ListCmd[0].Length);
                }
                if ((fReportMask & DEF_REPORT_OUT) > 0)
                {
                    ReportOut(strVar + ListCmd[0], true);
                }
                // A failed send drops the whole pending list, not only the head command.
                if (!Esito)
                {
                    ListCmd.Clear();
                    ReportCmd("***** ERROR SENDING COMMAND *****", true);
                    return false;
                }
            }
        
        // Every path that is not waiting ends here and removes the head command.
        FINE:
            ListCmd.RemoveAt(0);
            return true;
        }
    }
}
