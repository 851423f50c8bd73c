/*
 * Turns one G0/G1 ISO line into axis moves and rewritten ISO text, and writes the timestamped
 * report files that go with it. G0G1 reads each axis word from the command, stores it in the
 * shared position fields and then does one of two things, chosen by GetWork(h1). It either adds a
 * reformatted word to a rebuilt command string, or starts that axis directly through StartA. The
 * Report* helpers open, write and close the log writers; the Cmd, Inp, Out and Dbg streams each
 * have their own mutex. The remaining methods parse numeric fields from ISO text and pass commands
 * to the interpreter's list or queue file, resuming a suspended interpreter after a set number of
 * sends.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

using System.Threading;
using System.IO;
using System.Security.Cryptography;

namespace dorvoNix
{
    public partial class beldenoISOClass
    {
        /*
         * G0G1
         * 
         * Method that saves in global variables x,y,z,w,c and alters the ISO code.
         * [in]g: 0=G0, 1=G1
         * [in,out]Comando: ISO cmd
         */
        static public bool G0G1(ref string Comando, long g)
        {
            // findchar becomes true once any word has been added to the rebuilt command; it is the
            // return value and decides whether Comando is replaced.
            bool findchar = false;
            bool fStampaG0 = false;
            // temp2 is the rebuilt command: with the "00" format g=1 gives "G01", and each
            // accepted word, then F and A, is appended to it.
            string temp2 = "G" + g.ToString("00");
            string temp3;
            float temp;
            // Collects "x;" and "y" plus a newline for ReportPoint; a line with X but no Y leaves
            // "x;" with no newline.
            string stringForPoint = "";
            double ilimit;
            uint Result;

            //store feedrate into 'lastVel' if present in the ISO string
            if (ip_ConvRigaASCII_NUM(out temp, Comando, "F") == 1)
            {
                // The parsed F value is divided by 1000 before use, so F3000 gives 3.0.
                lastVel = temp / 1000f;           //velocita' mm/s
                // The value is doubled and then capped by the smaller of Vmax[0] and Vmax[1]. For
                // example F3000 gives 3.0, doubled to 6.0; with Vmax of 5 and 8 the result is 5.0,
                // and with both at least 6 it stays 6.0.
                ilimit = lastVel * 2.0;             //bounding with i-limit
                for (short i = 0; i < 2; i++)
                {
                    double iVmax = Vmax[i];
                    if (ilimit > iVmax) ilimit = iVmax;
                }
                lastVel = ilimit;
                // Floor applied after the cap, so a very small or zero F still gives a speed of
                // 0.1.
                if (lastVel < 0.1)                  //bounding with min vel
                    lastVel = 0.1;
                Result = 0;
                fAddPoint = true;
                // The interpreter speed is updated as soon as an F word is seen, before any
                // coordinate on the same line is handled.
                InterIso.BIARC_SetVeloc(lastVel);
                // On a G0 line, an explicit F forces the F word into the rebuilt command even when
                // the move is 10 or more long, and lets an F-only G0 line be sent as a bare F
                // command.
                if (g == 0)
                    fStampaG0 = true;
            }

            //stores X into 'posX' and replaces the X field of the ISO string
            if (ip_ConvRigaASCII_NUM(out temp, Comando, "X") == 1)
            {
                // ip_ConvRigaASCII_NUM matches the first "X" anywhere in the line, so the letter
                // must not appear earlier in the command for some other reason.
                posX = TOPRECISION((double)temp);
                // When GetWork(h1) returns true, the coordinate is added to the rebuilt line.
                // Otherwise the X axis is started at once with StartA at lastVel, and nothing is
                // added to the command.
                fG01 = GetWork(h1);

                if (fG01)
                {
                    temp3 = " X" + posX.ToString(fDEC).Replace(nDecOut, nDecIn);
                    temp2 = temp2 + temp3;
                    // The point record uses fDEC formatting without the decimal-separator swap
                    // that the ISO text gets.
                    stringForPoint = stringForPoint + posX.ToString(fDEC) + ";";
                    findchar = true;
                }
                else StartA(h1, ASSEX, (float)posX, (float)lastVel, 0, 0, 0);
            }

            //stores Y into 'posY' and replaces the Y field of the ISO string
            if (ip_ConvRigaASCII_NUM(out temp, Comando, "Y") == 1)
            {
                posY = TOPRECISION((double)temp);
                fG01 = GetWork(h1);

                if (fG01)
                {
                    temp3 = " Y" + posY.ToString(fDEC).Replace(nDecOut, nDecIn);
                    temp2 = temp2 + temp3;
                    // Y closes the point record with a newline, so an X and Y pair in one line
                    // gives one "x;y" row.
                    stringForPoint = stringForPoint + posY.ToString(fDEC);
                    stringForPoint = stringForPoint + Environment.NewLine;
                    findchar = true;
                }
                else StartA(h1, ASSEY, (float)posY, (float)lastVel, 0, 0, 0);

            }

            //stores Z into 'posZ' and replaces the Z field of the ISO string
            if (ip_ConvRigaASCII_NUM(out temp, Comando, "Z") == 1)
            {
                posZ = TOPRECISION((double)temp);
                fG01 = GetWork(h1);
                if (fG01)
                {
                    temp3 = "";
                    // fTesta chooses which letter carries the Z value: Z for 0, or W for 1. With
                    // 1, W is written only when checkFresaPark() is true. Otherwise temp3 stays
                    // empty, yet findchar is still set, so the rebuilt line can carry only G and
                    // F.
                    if (fTesta == 0)
                        temp3 = " Z" + posZ.ToString(fDEC).Replace(nDecOut, nDecIn);
                    else if (fTesta == 1)
                        if (checkFresaPark())
                            temp3 = " W" + posZ.ToString(fDEC).Replace(nDecOut, nDecIn);
                    temp2 = temp2 + temp3;
                    findchar = true;
                }
                else
                {
                    // Direct Z and W moves pass lastVel multiplied by 1000, while X, Y, B and C
                    // moves pass lastVel unscaled.
                    if (fTesta == 0)
                        StartA(h1, ASSEZ, (float)posZ, (float)(lastVel * 1000), 0, 0, 0);
                    else if (fTesta == 1)
                        StartA(h1, ASSEW, (float)posZ, (float)(lastVel * 1000), 0, 0, 0);
                }
                // fG01 is cleared after Z and after W, so its value after this method does not
                // depend on the last GetWork result for these axes.
                fG01 = false;
            }

            // lettura coordinata W per Testa Fresa
            if (ip_ConvRigaASCII_NUM(out temp, Comando, "W") == 1)
            {
                posW = TOPRECISION((double)temp);
                fG01 = GetWork(h1);
                if (fG01)
                {
                    temp3 = " W" + posW.ToString(fDEC).Replace(nDecOut, nDecIn);
                    temp2 = temp2 + temp3;
                    findchar = true;
                }
                else
                {
                    // SelectZW is called on the W axis before its direct move, which the Z path
                    // does not do.
                    SelectZW(h1, ASSEW);
                    StartA(h1, ASSEW, (float)posW, (float)(lastVel * 1000), 0, 0, 0);
                }
                fG01 = false;
            }

            //Sistema!
            if (fSistema)
            {
                // lettura coordinata C
                if (ip_ConvRigaASCII_NUM(out temp, Comando, "C") == 1)
                {
                    posC = TOPRECISION((double)temp);
                    fG01 = GetWork(h1);
                    // C is never added to the rebuilt command; it always moves directly. A G0
                    // without F uses the axis maximum Vmax[ASSEC], and any other case uses
                    // lastVel.
                    if (g == 0 && ip_ConvRigaASCII_NUM(out temp, Comando, "F") != 1)
                    {
                        // The board type picks the device handle: h_exp for T1110 and h1 for
                        // T1100_6_EXT_IP. Any other board gets no C move at all.
                        if (board == TBoardType.BOARDTYPE_T1110)
                            StartA(h_exp, ASSEC, (float)posC, (float)Vmax[ASSEC], 0, 0, 0);
                        else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            StartA(h1, ASSEC, (float)posC, (float)Vmax[ASSEC], 0, 0, 0);
                    }
                    else
                    {
                        if (board == TBoardType.BOARDTYPE_T1110)
                            StartA(h_exp, ASSEC, (float)posC, (float)lastVel, 0, 0, 0);
                        else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            StartA(h1, ASSEC, (float)posC, (float)lastVel, 0, 0, 0);
                    }
                }
            }

            // U and V are handled only when fFresa is set, and their direct moves pass a speed of
            // 0.
            if (fFresa)
            {
                // lettura coordinata U
                if (ip_ConvRigaASCII_NUM(out temp, Comando, "U") == 1)
                {
                    posU = TOPRECISION((double)temp);
                    fG01 = GetWork(h1);
                    if (fG01)
                    {
                        temp3 = " U" + posU.ToString(fDEC).Replace(nDecOut, nDecIn);
                        temp2 = temp2 + temp3;
                        findchar = true;
                    }
                    else StartA(h1, ASSEU, (float)posU, 0, 0, 0, 0);
                }

                // lettura coordinata V
                if (ip_ConvRigaASCII_NUM(out temp, Comando, "V") == 1)
                {
                    posV = TOPRECISION((double)temp);
                    fG01 = GetWork(h1);
                    if (fG01)
                    {
                        temp3 = "";
                        // With fTesta equal to 1, the V value is written under the letter U, the
                        // same mapping the direct move below uses.
                        if (fTesta == 0)
                            temp3 = " V" + posV.ToString(fDEC).Replace(nDecOut, nDecIn);
                        else if (fTesta == 1)
                            temp3 = " U" + posV.ToString(fDEC).Replace(nDecOut, nDecIn);

                        temp2 = temp2 + temp3;
                        findchar = true;
                    }
                    else
                    {
                        if (fTesta == 0)
                            StartA(h1, ASSEV, (float)posV, 0, 0, 0, 0);
                        else if (fTesta == 1)
                            StartA(h1, ASSEU, (float)posV, 0, 0, 0, 0);
                    }
                }
            }


            //Coil!
            if (fCoil)
            {
                // lettura coordinata B
                if (ip_ConvRigaASCII_NUM(out temp, Comando, "B") == 1)
                {
                    posB = TOPRECISION((double)temp);
                    fG01 = GetWork(h1);
                    // B follows the same speed choice as C, but always on h1 and only when fCoil
                    // is set. It is never added to the rebuilt command either.
                    if (g == 0 && ip_ConvRigaASCII_NUM(out temp, Comando, "F") != 1)
                    {
                        StartA(h1, ASSEB, (float)posB, (float)Vmax[ASSEB], 0, 0, 0);
                    }
                    else
                    {
                        StartA(h1, ASSEB, (float)posB, (float)lastVel, 0, 0, 0);
                    }
                }
            }

            // Reached only if at least one of X, Y, Z, W, U or V was added to the rebuilt command.
            if (findchar)
            {
                // The line is parsed again to see whether X or Y is present at all, since posX and
                // posY keep their earlier values when a letter is missing.
                if ((lastVel > 0) && (ip_ConvRigaASCII_NUM(out temp, Comando, "X") == 1 || ip_ConvRigaASCII_NUM(out temp, Comando, "Y") == 1))
                {
                    // XY distance from the last G0 target. For example, from (0,0) to X6 Y8 it is
                    // sqrt(36+64) = 10.
                    double tratto = System.Math.Sqrt((Double)((posX - last_g0_posX) * (posX - last_g0_posX) + (posY - last_g0_posY) * (posY - last_g0_posY)));
                    // G1 lines always carry F. G0 lines carry it only for moves shorter than 10,
                    // or when this line had its own F, so the 10-long example above gets no F
                    // unless one was written.
                    if ((g != 0 || tratto < 10.0) || fStampaG0)
                    {
                        fStampaG0 = false;
                        temp3 = " F" + lastVel.ToString(fDEC).Replace(nDecOut, nDecIn);
                        temp2 = temp2 + temp3;
                    }
                    // G0 lines also get an A word with the computed distance.
                    if (g == 0)
                    {
                        fStampaG0 = false;
                        temp3 = " A" + tratto.ToString(fDEC).Replace(nDecOut, nDecIn);
                        temp2 = temp2 + temp3;
                    }
                }
                else if (lastVel > 0 && (ip_ConvRigaASCII_NUM(out temp, Comando, "Z") == 1 || ip_ConvRigaASCII_NUM(out temp, Comando, "W") == 1))
                {
                    // With only Z or W present, the distance rule does not apply: F is added on
                    // G1, or on G0 when the line had its own F.
                    if (g != 0 || fStampaG0)
                    {
                        fStampaG0 = false;
                        temp3 = " F" + lastVel.ToString(fDEC).Replace(nDecOut, nDecIn);
                        temp2 = temp2 + temp3;
                    }
                }

                // Comando is overwritten only here, or below in the F-only case; otherwise the
                // caller's string is left as it came in.
                Comando = temp2;

                // Only G0 updates the reference point for the next distance, so consecutive G1
                // moves are all measured from the last G0 target.
                if (g == 0)
                {
                    fAddPoint = true;

                    last_g0_posX = posX;
                    last_g0_posY = posY;
                    fG01 = false;
                    if (fTrajRun)
                    {
                        // The rebuilt G0 line goes to the Inp report only while a trajectory is
                        // running and the DEF_REPORT_INP bit is set in fReportMask.
                        if ((fReportMask & DEF_REPORT_INP) != 0) ReportInp(Comando, true);
                    }
                }

                // The compare wait is reset whenever a command was rebuilt.
                tWaitCompare = tWaitCompareDato;
            }
            else if (fStampaG0)
            {
                findchar = true;
                // A G0 line with an F but no written coordinate becomes just the F word, and the
                // method returns true so the caller still sends the new speed.
                Comando = "F" + lastVel.ToString(fDEC).Replace(nDecOut, nDecIn);
            }
            // Called on every pass, even with an empty string; ReportPoint writes nothing when
            // fpPoint is null.
            ReportPoint(stringForPoint);
            return findchar;
        }

        // funzioni di report
        static bool ReportOpenCmd(bool append)
        {
            try
            {
                // Each open creates a StreamWriter on the fixed path; append=false truncates the
                // existing file. On any exception a line goes to ErrorLogFile.txt in REPORTDIR and
                // the method returns false.
                fpCmd = new StreamWriter(CMDFILE, append);
            }
            catch
            {
                File.AppendAllText(REPORTDIR + "\\ErrorLogFile.txt", "Errore durante l'apertura del file InReport.txt");
                return false;
            }
            return true;
        }
        static bool ReportOpenInp(bool append)
        {
            try
            {
                // Same pattern as the command report, for the Inp writer.
                fpInp = new StreamWriter(INPFILE, append);
            }
            catch
            {
                File.AppendAllText(REPORTDIR + "\\ErrorLogFile.txt", "Errore durante l'apertura del file inPrfInp.txt");
                return false;
            }
            return true;
        }
        static bool ReportOpenOut(bool append)
        {
            try
            {
                // Same pattern, for the Out writer, whose lines get the buffer counters when
                // written.
                fpOut = new StreamWriter(OUTFILE, append);
            }
            catch
            {
                File.AppendAllText(REPORTDIR + "\\ErrorLogFile.txt", "Errore durante l'apertura del file inPrfOut.txt");
                return false;
            }
            return true;
        }
        static bool ReportOpenDbg(bool append)
        {
            try
            {
                // Same pattern, for the debug writer used by ReportDbg.
                fpDbg = new StreamWriter(DBGFILE, append);
            }
            catch
            {
                File.AppendAllText(REPORTDIR + "\\ErrorLogFile.txt", "Errore durante l'apertura del file inDebug.txt");
                return false;
            }
            return true;
        }
        static bool ReportOpenPoint(bool append)
        {
            try
            {

                // The point writer receives the "x;y" rows built by G0G1.
                fpPoint = new StreamWriter(POINTFILE, append);
            }
            catch
            {
                File.AppendAllText(REPORTDIR + "\\ErrorLogFile.txt", "Errore durante l'apertura del file inPrfPoint.csv");
                return false;
            }
            return true;
        }
        static bool ReportOpenTrace(bool append)
        {
            try
            {

                // The trace writer is written by ReportTrace without a timestamp.
                fTrace = new StreamWriter(TRACEFILE, append);
            }
            catch
            {
                File.AppendAllText(REPORTDIR + "\\ErrorLogFile.txt", "Errore durante l'apertura del file trace.csv");
                return false;
            }
            return true;
        }
        static bool ReportCloseCmd()
        {
            // Returns false only when the writer was never opened; otherwise it flushes and closes
            // while holding the Cmd mutex, so no ReportCmd write can be in progress.
            bool fRetval = true;

            if (fpCmd == null) fRetval = false;
            else
            {
                mutReportCmd.WaitOne();
                try
                {
                    // Flush errors are ignored so that Close still runs and the mutex is still
                    // released.
                    fpCmd.Flush();
                }
                catch { }
                fpCmd.Close();
                mutReportCmd.ReleaseMutex();
            }
            return fRetval;
        }
        static bool ReportCloseInp()
        {
            // Same close sequence under the Inp mutex.
            bool fRetval = true;

            if (fpInp == null) fRetval = false;
            else
            {
                mutReportInp.WaitOne();
                try
                {
                    fpInp.Flush();
                }
                catch { }

                fpInp.Close();
                mutReportInp.ReleaseMutex();
            }
            return fRetval;
        }
        static bool ReportCloseOut()
        {
            // Same close sequence under the Out mutex.
            bool fRetval = true;

            if (fpOut == null) fRetval = false;
            else
            {
                mutReportOut.WaitOne();
                try
                {
                    fpOut.Flush();
                }
                catch { }

                fpOut.Close();
                mutReportOut.ReleaseMutex();
            }
            return fRetval;
        }
        static bool ReportCloseDbg()
        {
            // Same close sequence under the Dbg mutex.
            bool fRetval = true;

            if (fpDbg == null) fRetval = false;
            else
            {
                mutReportDbg.WaitOne();
                try
                {
                    fpDbg.Flush();
                }
                catch { }

                fpDbg.Close();
                mutReportDbg.ReleaseMutex();
            }
            return fRetval;
        }
        static bool ReportClosePoint()
        {
            // The point writer is flushed and closed without a mutex.
            bool fRetval = true;

            if (fpPoint == null) fRetval = false;
            else
            {
                try
                {
                    fpPoint.Flush();
                }
                catch { }
                fpPoint.Close();
            }
            return fRetval;
        }
        static bool ReportCloseTrace()
        {
            // The trace writer is also closed without a mutex.
            bool fRetval = true;

            if (fTrace == null) fRetval = false;
            else
            {
                try
                {
                    fTrace.Flush();
                }
                catch { }
                fTrace.Close();
            }
            return fRetval;
        }

        /// <summary>
        /// ReportAddCmd, ReportAddInp, ReportAddOut and ReportAddDbg have identical bodies. Which
        /// prefix is used depends on the writer passed in, not on the method name.
        /// </summary>
        static bool ReportAddCmd(StreamWriter f, string str, bool newline)
        {
            bool fRetval = true;
            char[] ch = new char[2] { '\r', '\n' };


            if (f == null) fRetval = false;
            else
            {
                // StrOldDeb is shared by all four ReportAdd* methods and ReportAdd. A string equal
                // to the last one logged to any of these reports is dropped and returns false.
                if (str == StrOldDeb) return false;
                StrOldDeb = str;
                DateTime now = DateTime.Now;
                // Lines going to fpOut also get the trajectory and ISO buffer count and free
                // values read from h1, giving "hh:mm:ss.fff: tc: tf: ic: if: text".
                if (f == fpOut)
                {
                    str = now.Hour.ToString("00") + ":" +
                      now.Minute.ToString("00") + ":" +
                      now.Second.ToString("00") + "." +
                      now.Millisecond.ToString("000") + ": " + TrajBufferCount(h1).ToString() + ": " + TrajBufferFree(h1).ToString() + ": " + IsoBufferCount(h1).ToString() + ": " + IsoBufferFree(h1).ToString() + ": " + str;
                }
                else
                {
                    str = now.Hour.ToString("00") + ":" +
                      now.Minute.ToString("00") + ":" +
                      now.Second.ToString("00") + "." +
                      now.Millisecond.ToString("000") + ": " + str;
                }

                // The cut is made after the timestamp is added, so only the first line of a
                // multi-line string is kept. For example, "G01 X1\r\nG01 X2" is logged as
                // "hh:mm:ss.fff: G01 X1" plus a newline.
                if (newline)
                {
                    int pos = str.IndexOfAny(ch);
                    if (pos >= 0) str = str.Substring(0, pos);
                    str = str + Environment.NewLine;
                }



                try
                {
                    // A write failure is reported only through the false return.
                    f.Write(str);
                }
                catch
                {
                    fRetval = false;
                };
            }
            return fRetval;
        }


        static bool ReportAddInp(StreamWriter f, string str, bool newline)
        {
            // Same steps as ReportAddCmd: skip a repeat, add the timestamp, cut at the first line
            // break, then write.
            bool fRetval = true;
            char[] ch = new char[2] { '\r', '\n' };


            if (f == null) fRetval = false;
            else
            {
                if (str == StrOldDeb) return false;
                StrOldDeb = str;
                DateTime now = DateTime.Now;
                if (f == fpOut)
                {
                    str = now.Hour.ToString("00") + ":" +
                      now.Minute.ToString("00") + ":" +
                      now.Second.ToString("00") + "." +
                      now.Millisecond.ToString("000") + ": " + TrajBufferCount(h1).ToString() + ": " + TrajBufferFree(h1).ToString() + ": " + IsoBufferCount(h1).ToString() + ": " + IsoBufferFree(h1).ToString() + ": " + str;
                }
                else
                {
                    str = now.Hour.ToString("00") + ":" +
                      now.Minute.ToString("00") + ":" +
                      now.Second.ToString("00") + "." +
                      now.Millisecond.ToString("000") + ": " + str;
                }

                if (newline)
                {
                    int pos = str.IndexOfAny(ch);
                    if (pos >= 0) str = str.Substring(0, pos);
                    str = str + Environment.NewLine;
                }



                try
                {
                    f.Write(str);
                }
                catch
                {
                    fRetval = false;
                };
            }
            return fRetval;
        }

        static bool ReportAddOut(StreamWriter f, string str, bool newline)
        {
            // Same steps; called by ReportOut with fpOut, so the buffer-counter prefix applies.
            bool fRetval = true;
            char[] ch = new char[2] { '\r', '\n' };


            if (f == null) fRetval = false;
            else
            {
                if (str == StrOldDeb) return false;
                StrOldDeb = str;
                DateTime now = DateTime.Now;
                if (f == fpOut)
                {
                    str = now.Hour.ToString("00") + ":" +
                      now.Minute.ToString("00") + ":" +
                      now.Second.ToString("00") + "." +
                      now.Millisecond.ToString("000") + ": " + TrajBufferCount(h1).ToString() + ": " + TrajBufferFree(h1).ToString() + ": " + IsoBufferCount(h1).ToString() + ": " + IsoBufferFree(h1).ToString() + ": " + str;
                }
                else
                {
                    str = now.Hour.ToString("00") + ":" +
                      now.Minute.ToString("00") + ":" +
                      now.Second.ToString("00") + "." +
                      now.Millisecond.ToString("000") + ": " + str;
                }

                if (newline)
                {
                    int pos = str.IndexOfAny(ch);
                    if (pos >= 0) str = str.Substring(0, pos);
                    str = str + Environment.NewLine;
                }



                try
                {
                    f.Write(str);
                }
                catch
                {
                    fRetval = false;
                };
            }
            return fRetval;
        }

        static bool ReportAddDbg(StreamWriter f, string str, bool newline)
        {
            // Same steps; called by ReportDbg with the debug writer.
            bool fRetval = true;
            char[] ch = new char[2] { '\r', '\n' };


            if (f == null) fRetval = false;
            else
            {
                if (str == StrOldDeb) return false;
                StrOldDeb = str;
                DateTime now = DateTime.Now;
                if (f == fpOut)
                {
                    str = now.Hour.ToString("00") + ":" +
                      now.Minute.ToString("00") + ":" +
                      now.Second.ToString("00") + "." +
                      now.Millisecond.ToString("000") + ": " + TrajBufferCount(h1).ToString() + ": " + TrajBufferFree(h1).ToString() + ": " + IsoBufferCount(h1).ToString() + ": " + IsoBufferFree(h1).ToString() + ": " + str;
                }
                else
                {
                    str = now.Hour.ToString("00") + ":" +
                      now.Minute.ToString("00") + ":" +
                      now.Second.ToString("00") + "." +
                      now.Millisecond.ToString("000") + ": " + str;
                }

                if (newline)
                {
                    int pos = str.IndexOfAny(ch);
                    if (pos >= 0) str = str.Substring(0, pos);
                    str = str + Environment.NewLine;
                }

                try
                {
                    f.Write(str);
                }
                catch
                {
                    fRetval = false;
                };
            }
            return fRetval;
        }

        /// <summary>
        /// Path-based form that opens and closes the file on each call through File.AppendAllText.
        /// An empty path returns false, and any path containing "Out" gets the buffer-counter
        /// prefix.
        /// </summary>
        static bool ReportAdd(string path, string str, bool newline)
        {
            bool fRetval = true;
            char[] ch = new char[2] { '\r', '\n' };


            if (path == "") fRetval = false;
            else
            {
                if (str == StrOldDeb) return false;
                StrOldDeb = str;
                DateTime now = DateTime.Now;
                if (path.Contains("Out"))     
                {
                    str = now.Hour.ToString("00") + ":" +
                      now.Minute.ToString("00") + ":" +
                      now.Second.ToString("00") + "." +
                      now.Millisecond.ToString("000") + ": " + TrajBufferCount(h1).ToString() + ": " + TrajBufferFree(h1).ToString() + ": " + IsoBufferCount(h1).ToString() + ": " + IsoBufferFree(h1).ToString() + ": " + str;
                }
                else
                {
                    str = now.Hour.ToString("00") + ":" +
                      now.Minute.ToString("00") + ":" +
                      now.Second.ToString("00") + "." +
                      now.Millisecond.ToString("000") + ": " + str;
                }

                if (newline)
                {
                    int pos = str.IndexOfAny(ch);
                    if (pos >= 0) str = str.Substring(0, pos);
                    str = str + Environment.NewLine;
                }

                try
                {
                    File.AppendAllText(path, str);
                }
                catch
                {
                    fRetval = false;
                }
            }
            return fRetval;
        }
        static void ReportAddISO(string str)
        {
            // Appends the raw text to inPrfOut.iso with no timestamp and no newline handling;
            // exceptions from AppendAllText reach the caller.
            File.AppendAllText(REPORTDIR + "\\inPrfOut.iso", str);
        }
        static public void ReportAddISO_Post(string str)
        {
            // Same raw append, to inPrfOutPost.iso.
            File.AppendAllText(REPORTDIR + "\\inPrfOutPost.iso", str);
        }
        static void DebugConnectLog(string str)
        {
            // Does nothing unless fDebugConnect is set. Each entry gets a timestamp and a trailing
            // newline, and it writes under APPLICATIONDIR, not REPORTDIR.
            if (!fDebugConnect) return;
            DateTime now = DateTime.Now;
            str = now.Hour.ToString("00") + ":" +
                now.Minute.ToString("00") + ":" +
                now.Second.ToString("00") + "." +
                now.Millisecond.ToString("000") + ": " + str + Environment.NewLine;
            File.AppendAllText(APPLICATIONDIR + "\\DebugConnectLog.txt", str);
        }
        static public bool ReportCmd(string str, bool newline)
        {
            //Thread-safe function
            mutReportCmd.WaitOne();
            // Holding mutReportCmd covers both the StrOldDeb check and the write for this stream.
            bool retval = ReportAddCmd(fpCmd, str, newline);
            mutReportCmd.ReleaseMutex();
            return retval;
        }
        static bool ReportInp(string str, bool newline)
        {
            // Same locking as ReportCmd, on the Inp mutex.
            mutReportInp.WaitOne();
            bool retval = ReportAddInp(fpInp, str, newline);
            mutReportInp.ReleaseMutex();
            return retval;
        }
        static public bool ReportOut(string str, bool newline)
        {
            // The raw text goes to the .iso copy first, outside the mutex and even when it is a
            // repeat that the timestamped Out log then drops.
            ReportAddISO(str);
            mutReportOut.WaitOne();
            bool retval = ReportAddOut(fpOut, str, newline);
            mutReportOut.ReleaseMutex();
            return retval;
        }
        static bool ReportDbg(string str, bool newline)
        {
            //Thread-safe function
            mutReportDbg.WaitOne();
            // Same locking as ReportCmd, on the debug mutex.
            bool retval = ReportAddDbg(fpDbg, str, newline);
            mutReportDbg.ReleaseMutex();
            return retval;
        }
        static public bool ReportPoint(string str)
        {
            // Writes the text as given, with no timestamp, no repeat check and no mutex.
            bool fRetval = false;
            if (fpPoint == null) fRetval = false;
            else
            {
                try
                {
                    fpPoint.Write(str);
                }
                catch
                {
                    fRetval = false;
                };
            }
            return fRetval;
        }
        static public bool ReportTrace(string str)
        {
            // Same unlocked raw write as ReportPoint, for the trace writer.
            bool fRetval = false;
            if (fTrace == null) fRetval = false;
            else
            {
                try
                {
                    fTrace.Write(str);
                }
                catch
                {
                    fRetval = false;
                };
            }
            return fRetval;
        }

        static public string sb_Trim(string str)
        {
            // Removes only spaces and tabs from both ends. An empty or all-blank string gives
            // length 0 and an empty result. For example, "\t G01 " gives "G01".
            int start = 0, end;
            string temp1 = str;
            while (temp1.Length > start && (temp1[start] == ' ' || temp1[start] == '\t'))
                start++;
            end = temp1.Length - 1;
            while (end > start && (temp1[end] == ' ' || temp1[end] == '\t'))
                end--;
            // The length is narrowed to short before Substring, so it relies on lines shorter than
            // 32768 characters.
            short length = (short)(end - start + 1);
            return temp1.Substring(start, length);
        }

        static public float OvrConvertion(float x, bool op)
        {
            // Linear mapping between the -100..100 range and the ADC range
            // OvrAdcMin[0]..OvrAdcMax[0], in the direction given by op.
            float InMin = 0, InMax = 0, OutMin = 0, OutMax = 0, val = 0;
            // The two op values are compared in order; if SELNOVEL2IN and IN2SELNOVEL are equal,
            // only the first branch can run.
            if (op == SELNOVEL2IN)
            {
                InMin = -100;
                InMax = 100;
                OutMin = OvrAdcMin[0];
                OutMax = OvrAdcMax[0];
            }
            else if (op == IN2SELNOVEL)
            {
                InMin = OvrAdcMin[0];
                InMax = OvrAdcMax[0];
                OutMin = -100;
                OutMax = 100;
            }

            // An empty input range gives 0 instead of dividing by zero. For example, with ADC
            // limits 0 and 1000, SELNOVEL2IN maps x=0 to 1000*(0+100)/200 + 0 = 500.
            if (InMax != InMin)
                val = (OutMax - OutMin) * (x - InMin) / (InMax - InMin) + OutMin;
            else
                val = 0;

            return val;
        }

        static public short ip_ConvRigaASCII_NUM2(out float var1, out float var2, string str, string key)
        {
            int j;
            // Returns -1 when the key is absent and 0 when no numeric characters follow it or when
            // there are more than IP_MAX_STR_ISO of them. It returns 1 otherwise, even if parsing
            // fails and the values stay 0.
            short retval = -1;
            var1 = var2 = 0;

            j = str.IndexOf(key);
            if (j >= 0)
            {
                StringBuilder digits = new StringBuilder();
                short cnt_d = 0;

                j = j + key.Length;
                // Spaces after the key are skipped, but the scan stops at the last character, so a
                // trailing space alone gives no digits.
                while (j < str.Length - 1 && str[j] == ' ')
                    j++;
                // Commas are accepted here as well, so "P 1.5,2" collects "1.5,2" and then splits
                // it into var1 = 1.5 and var2 = 2.
                while (str.Length > j && str.Substring(j, 1).IndexOfAny(",.+-1234567890".ToCharArray()) >= 0)
                {
                    digits.Append(str[j++]);
                    if ((cnt_d = (short)(cnt_d + 1)) > IP_MAX_STR_ISO)
                    {
                        return 0;
                    }
                }
                if (cnt_d > 0)
                {
                    // Without a comma, Split gives a single element and only var1 is read; var2
                    // stays 0.
                    string[] parts = digits.ToString().Split(',');
                    // Each part has nDecIn replaced by nDecOut before parsing, which is the
                    // reverse of the swap applied when numbers are written into ISO text.
                    float.TryParse(parts[0].Replace(nDecIn, nDecOut), out var1);
                    if (parts.Length > 1) float.TryParse(parts[1].Replace(nDecIn, nDecOut), out var2);
                    retval = 1;
                }
                else
                    retval = 0;
            }
            return retval;
        }

        static public short ip_ConvRigaASCII_NUM(out float var, string str, string key)
        {
            int j;
            // Single-value form: -1 when the key is absent, 0 when no number follows or it is
            // longer than IP_MAX_STR_ISO, otherwise 1. For example, "G01 X12.5 Y3" with key "X"
            // gives var = 12.5 and returns 1.
            short retval = -1;
            var = 0;

            j = str.IndexOf(key);
            if (j >= 0)
            {
                StringBuilder digits = new StringBuilder();
                short cnt_d = 0;

                j = j + key.Length;
                while (j < str.Length - 1 && str[j] == ' ')
                    j++;
                // Only digits, '.', '+' and '-' are collected, so the number ends at the next
                // space or letter.
                while (str.Length > j && str.Substring(j, 1).IndexOfAny(".+-1234567890".ToCharArray()) >= 0)
                {
                    digits.Append(str[j++]);
                    if ((cnt_d = (short)(cnt_d + 1)) > IP_MAX_STR_ISO)
                    {
                        return 0;
                    }
                }
                if (cnt_d > 0)
                {
                    // A malformed run such as "1-2" still returns 1, with var left at 0 by
                    // TryParse.
                    float.TryParse(digits.ToString().Replace(nDecIn, nDecOut), out var);
                    retval = 1;
                }
                else
                    retval = 0;
            }
            return retval;
        }

        static public short ip_ConvRigaASCII_MAT(out float var, string str, string key)
        {
            int i, j;
            // Reads two bracketed numbers after the key, as in key[a][b]. It returns 1 only when b
            // equals 2 and a falls in an accepted range; otherwise it returns -1, with var holding
            // the parsed a.
            short retval = -1;
            var = 0;
            string temp = str;

            i = temp.IndexOf(key);
            if (i >= 0)
            {
                i += key.Length;
                if ((i = temp.IndexOf("[", i)) >= 0)
                {
                    i++;
                    if ((j = temp.IndexOf("]", i)) >= 0)
                    {
                        float.TryParse(temp.Substring(i, j - i), out var);
                        i = j + 1;
                        if ((i = temp.IndexOf("[", i)) >= 0)
                        {
                            i++;
                            if ((j = temp.IndexOf("]", i)) >= 0)
                            {
                                float r;
                                float.TryParse(temp.Substring(i, j - i), out r);
                                if (r == 2)
                                {
                                    // Values 0 to 590 pass unchanged, and 991 to 999 are lowered
                                    // by 390, so 991 becomes 601. Values 600 to 990 are raised by
                                    // 100, so 600 becomes 700. Anything in between, such as 595,
                                    // returns -1.
                                    if ((var >= 0 && var <= 590) || (var >= 991.0 && var <= 999.0))
                                    {
                                        if (var > 989.0)
                                            var = var - 390f;
                                        retval = 1;
                                    }
                                    else if (var >= 600 && var <= 990)
                                    {
                                        var = var + 100;
                                        retval = 1;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return retval;
        }

        static public bool InterIso_spedisciComando(string cmd, ref uint Result)
        {
            if ((fReportMask & DEF_REPORT_DBG) != 0)
            {
                // With DEF_REPORT_DBG set, each command is logged with an increasing N number
                // before it is queued.
                dbgStr = String.Format("N{0} {1}", (isoLineCnt = isoLineCnt + 1).ToString(), cmd);
                ReportDbg(dbgStr, true);
            }

            // The command is first added to ListCmd, then ListRemove runs. Failures return false
            // with Result set to 0x40000000 or 0x80000000 and fErrorVal2 set to 1 or 2.
            if (!ListInsert(ref cmd))
            {
                Result = 0x40000000;
                fErrorVal2 = 1;
                return false;
            }

            // An exception from ListRemove is caught, and the send still counts as successful.
            try
            {
                if (!ListRemove())
                {
                    Result = 0x80000000;
                    fErrorVal2 = 2;
                    return false;
                }
            }
            catch
            {
            }


            // The counter advances only while the interpreter is suspended, thanks to the
            // short-circuit &&. With MAX_BUF_START equal to 3, the third send after a suspension
            // resumes it and clears both flag and counter.
            if (MAX_BUF_START > 1)
            {
                if (fInterpSuspended &&
                   (++countInterpSuspended >= MAX_BUF_START))
                {
                    ReportCmd("resume", true);
                    ResumeInterp(h1);
                    fInterpSuspended = false;
                    countInterpSuspended = 0;
                }
            }
            return true;
        }

        static public bool InterIso_inserisciComando(string cmd, ref uint Result)
        {
            short cmdLen;
            if ((fReportMask & DEF_REPORT_DBG) != 0)
            {
                dbgStr = String.Format("N{0} {1}", (isoLineCnt = isoLineCnt + 1).ToString(), cmd);
                ReportDbg(dbgStr, true);
            }

            cmdLen = (short)cmd.Length;
            // The command goes into the interpreter's ISO list on h1. If that fails and
            // GetLastErrorCode reports an error, the call fails with 0x10000000.
            if (!beldenoISOClass.AddItemIsoList(h1, cmd, cmdLen))
            {
                if (beldenoISOClass.GetLastErrorCode(h1) != 0)
                {
                    Result = 0x10000000;
                    ReportCmd("***** ERROR ACCESSING COMMAND FILE *****", true);
                    return false;
                }
                else
                {
                    // A failure with no error code falls back to the ISO queue file. It is opened
                    // once, with append=false, so the first fallback in a run truncates any
                    // earlier content.
                    if (fpQueue == null) fpQueue = new System.IO.StreamWriter(beldenoISOClass.ISOFILE, false);
                    int i = 0;
                    while (fpQueue == null && (++i) < 5)
                    {
                    }
                    if (fpQueue == null)
                    {
                        Result = 0x20000000;
                        ReportCmd("***** ERROR OPENING COMMAND FILE *****", true);
                        return false;
                    }
                    try
                    {
                        // The command gets a line terminator in the queue file. A write exception
                        // returns 0x40000000, while success returns true and leaves Result
                        // unchanged.
                        fpQueue.Write(cmd + Environment.NewLine);
                    }

                    catch
                    {
                        Result = 0x40000000;
                        ReportCmd("***** ERROR WRITING COMMAND FILE *****", true);
                        return false;
                    }
                }

            }
            return true;
        }

        static public bool InterIso_spedisciLista(ref uint Result)
        {
            // Hands the queue file ISOFILE to the interpreter on h1 and fails with 0x80000000 if
            // SetIsoList refuses it.
            if (!beldenoISOClass.SetIsoList(h1, beldenoISOClass.ISOFILE))
            {
                Result = 0x80000000;
                ReportCmd("***** ERROR SENDING COMMAND FILE *****", true);
                return false;
            }
            // Same resume counting as InterIso_spedisciComando, so sends and list handoffs both
            // advance countInterpSuspended.
            if (MAX_BUF_START > 1)
            {
                if (fInterpSuspended &&
                   (++countInterpSuspended >= MAX_BUF_START))
                {
                    ReportCmd("resume", true);
                    ResumeInterp(h1);
                    fInterpSuspended = false;
                    countInterpSuspended = 0;
                }
            }
            return true;
        }

        static public bool ListInsert(ref string cmd)
        {
            try
            {
                // Only the text before the first CR or LF is kept, and exactly one NewLine is
                // added, so each ListCmd entry is a single line.
                char[] ch = new char[2] { '\r', '\n' };
                int pos = cmd.IndexOfAny(ch);
                if (pos >= 0) cmd = cmd.Substring(0, pos);
                ListCmd.Add(cmd + Environment.NewLine);
                return true;
            }
            catch (Exception ex)
            {
                // On failure the command, in parentheses, and the exception message are kept in
                // fErrorStr for the caller.
                fErrorStr = "(" + cmd + ")" + ex.Message;
                return false;
            }
        }

    }
}
