/*
 * Turns the ISO program in TEMP.ISO into packets for the board behind h1. ISOWorkThreadInit loads
 * the lines into beldenoISOClass.fisosrc and starts ISOWorkThread on its own thread. That thread
 * passes each line through inTxCnc and the Lookahead LK, collects the output in txOut and writes
 * it as numbered files temp$1.iso, temp$2.iso and so on, which SetIsoList hands to the board.
 * While it runs, SearchMinSegTratto measures the linear moves of each run to retune m_dSogliaG1,
 * and the thread watches static flags such as fTrajRun, fWaitEnd, fError and isoSink between
 * lines. The RecoveryIsoFile overloads join the numbered files again, and ISOWorkRecovery rebuilds
 * fisosrc from the count in PLC word M_COUNT_PEZZI before starting the same thread;
 * StopCicloCarico and SinkReset clear flags, axes, outputs and the B_SINK bit.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Diagnostics;
using System.Threading;
using System.IO;

namespace dorvoNix
{
    public partial class ISOtraslate
    {
        /// <summary>
        /// Euclidean distance from (x0,y0) to (x,y); the differences and squares are computed in
        /// float and only the square root in double, e.g. (3,4) from (0,0) gives 5.
        /// </summary>
        static double Distanza(float x, float y, float x0, float y0)
        {
            return Math.Sqrt(((x - x0) * (x - x0)) + ((y - y0) * (y - y0)));
        }

        /// <summary>
        /// Scans all of fisosrc, measures every linear move from the last known position and groups
        /// the lengths into ListDist buckets with a tolerance of 1. It returns twice the dd of the
        /// bucket that sortOnX puts first, or 0 when there are no linear moves. The position starts
        /// at (0,0), so a linear move before any positioning line is measured from the origin.
        /// </summary>
        static double SearchMinSeg()
        {
            double RetVal = 10000;
            double d;
            double Somma = 0;

            float taglioXpos = 0;
            float taglioYpos = 0;

            float xn;
            float yn;
            string[] subArrayLength = new string[10];


            // ListDist is static and shared with SearchMinSegTratto; clearing it first keeps
            // buckets from an earlier scan out of this result.
            ListDist.Clear();

            for (int i = 0; i < beldenoISOClass.fisosrc.Length; i++)
            {
                // Any line containing "G0" but not "G01" (G00, G02 or G04, for example) only sets
                // the current position from its X and Y; no length is recorded for it.
                if (beldenoISOClass.fisosrc[i].Contains("G0") &&
                    !beldenoISOClass.fisosrc[i].Contains("G01"))
                {
                    beldenoISOClass.ip_ConvRigaASCII_NUM(out taglioXpos, beldenoISOClass.fisosrc[i], "X");
                    beldenoISOClass.ip_ConvRigaASCII_NUM(out taglioYpos, beldenoISOClass.fisosrc[i], "Y");
                }
                else if (System.Text.RegularExpressions.Regex.IsMatch(beldenoISOClass.fisosrc[i], "G0?1(?![0-9])"))
                {
                    // Reached for lines the regex matches: G1 or G01 not followed by another
                    // digit, so G10 or G011 are not counted. G01 lines were kept out of the first
                    // branch, so they arrive here.
                    beldenoISOClass.ip_ConvRigaASCII_NUM(out xn, beldenoISOClass.fisosrc[i], "X");
                    beldenoISOClass.ip_ConvRigaASCII_NUM(out yn, beldenoISOClass.fisosrc[i], "Y");

                    // Length of this move from the previous end point; the end point then becomes
                    // the start of the next move.
                    d = Distanza(xn, yn, taglioXpos, taglioYpos);

                    taglioXpos = xn;
                    taglioYpos = yn;

                    // A length within 1 of an existing bucket's dd raises that bucket's count nn
                    // and moves it to the end of the list; dd stays the first length that created
                    // the bucket. For example lengths 5.0, 5.6 and 12 give one bucket with dd 5.0
                    // and nn 2, and one with dd 12 and nn 1.
                    ELEMENTO Elemento = new ELEMENTO();
                    bool troov = false;
                    for (int H = 0; H < ListDist.Count; H++)
                        if (Math.Abs(d - ListDist[H].dd) < 1)
                        {
                            Elemento = ListDist[H];
                            Elemento.nn++;
                            ListDist.RemoveAt(H);
                            ListDist.Add(Elemento);
                            troov = true;
                            break;
                        }
                    if (!troov)
                    {
                        Elemento.dd = d;
                        Elemento.nn = 1;
                        ListDist.Add(Elemento);

                    }
                }
            }

            // Which bucket comes first is decided by sortOnX; with no buckets the result is 0 × 2
            // = 0.
            if (ListDist.Count > 0)
            {
                sortOnX sox = new sortOnX();
                ListDist.Sort(sox);
                RetVal = ListDist[0].dd;
            }
            else RetVal = 0;
            return RetVal * 2.0;
        }

        /// <summary>
        /// Uses the same bucketing as SearchMinSeg, but starts at line r, uses a tolerance of 0.1
        /// and covers only one run of linear moves. Once a move has been recorded, the first line
        /// that is not a linear move ends the scan and its index is written back to r. Non-linear
        /// lines met before the first move do not stop it, and positioning lines among them set the
        /// start point. If the scan reaches the end of fisosrc, r keeps the value it came in with.
        /// </summary>
        static double SearchMinSegTratto(ref int r)
        {
            double RetVal = 10000;
            double d;
            double Somma = 0;

            float taglioXpos = 0;
            float taglioYpos = 0;

            float xn;
            float yn;
            string[] subArrayLength = new string[10];

            ListDist.Clear();

            for (int i = r; i < beldenoISOClass.fisosrc.Length; i++)
            {
                if (beldenoISOClass.fisosrc[i].Contains("G0") &&
                    !beldenoISOClass.fisosrc[i].Contains("G01"))
                {
                    beldenoISOClass.ip_ConvRigaASCII_NUM(out taglioXpos, beldenoISOClass.fisosrc[i], "X");
                    beldenoISOClass.ip_ConvRigaASCII_NUM(out taglioYpos, beldenoISOClass.fisosrc[i], "Y");
                    // The position of this line is read before breaking, but only its index
                    // survives in r. The next call starts at r, so it reads this line again as the
                    // start point of the next run.
                    if (ListDist.Count > 0)
                    {
                        r = i;
                        break;
                    }
                }
                else if (System.Text.RegularExpressions.Regex.IsMatch(beldenoISOClass.fisosrc[i], "G0?1(?![0-9])"))
                {
                    beldenoISOClass.ip_ConvRigaASCII_NUM(out xn, beldenoISOClass.fisosrc[i], "X");
                    beldenoISOClass.ip_ConvRigaASCII_NUM(out yn, beldenoISOClass.fisosrc[i], "Y");

                    d = Distanza(xn, yn, taglioXpos, taglioYpos);

                    taglioXpos = xn;
                    taglioYpos = yn;

                    ELEMENTO Elemento = new ELEMENTO();
                    bool troov = false;
                    for (int H = 0; H < ListDist.Count; H++)
                        if (Math.Abs(d - ListDist[H].dd) < 0.1)
                        {
                            Elemento = ListDist[H];
                            Elemento.nn++;
                            ListDist.RemoveAt(H);
                            ListDist.Add(Elemento);
                            troov = true;
                            break;
                        }
                    if (!troov)
                    {
                        Elemento.dd = d;
                        Elemento.nn = 1;
                        ListDist.Add(Elemento);

                    }
                }
                else
                {
                    // Lines that are neither positioning nor linear moves, such as comments or M
                    // codes, also end a run, but only after it has recorded at least one move.
                    if (ListDist.Count > 0)
                    {
                        r = i;
                        break;
                    }
                }
            }

            // Example: a run whose moves are all about 0.2 long gives one bucket with dd 0.2, so
            // the result is 0.4.
            if (ListDist.Count > 0)
            {
                sortOnX sox = new sortOnX();
                ListDist.Sort(sox);
                RetVal = ListDist[0].dd;
            }
            else RetVal = 0;
            return RetVal * 2.0;
        }

        /// <summary>
        /// Loads TEMP.ISO from pathExe into fisosrc before the worker starts, because ISOWorkThread
        /// reads fisosrc from its first statement on. Application.DoEvents lets pending window
        /// messages on the calling thread run before the line count is reported. If
        /// File.ReadAllLines throws, no thread is started.
        /// </summary>
        public static void ISOWorkThreadInit()
        {
            beldenoISOClass.ReportCmd("***** INIZIO LETTURA FILE " + beldenoISOClass.pathExe + "TEMP.ISO *****", true);

            beldenoISOClass.fisosrc = File.ReadAllLines(beldenoISOClass.pathExe + "TEMP.ISO");
            System.Threading.Thread.Sleep(1);
            Application.DoEvents();
            beldenoISOClass.ReportCmd("***** FINE LETTURA FILE TEMP " + beldenoISOClass.fisosrc.Length + " * ****", true);
            
            beldenoISOClass.ISOThread = new Thread(new ThreadStart(ISOWorkThread));
            beldenoISOClass.ISOThread.Priority = ThreadPriority.Normal;
            beldenoISOClass.ISOThread.Start();
        }

        /// <summary>
        /// Worker body. It retunes m_dSogliaG1 for the first run of moves, deletes old temp files
        /// and zeroes the M_COUNT_PEZZI counter. It then feeds each source line through inTxCnc and
        /// LK and sends txOut to the board as numbered files whenever a packet fills or isoSink
        /// asks for it. After the last line it adds the closing lines, drains LK and sends the
        /// rest; clearing both fTrajRun and fWaitEnd stops it at the next check.
        /// </summary>
        public static void ISOWorkThread()
        {
            // SW times the whole run; its elapsed milliseconds go to ttt in the last lines of the
            // method.
            Stopwatch SW = new Stopwatch();
            float distSeg = 10000;
            float x = 0;
            float y = 0;
            float xt = 0;
            float yt = 0;
            int cnt = 0;
            List<string> txOut = new List<string>();

            // inISO and fFigura are raised here and lowered only at the end of the method, which
            // is reached both after a normal end and after a stop request.
            beldenoISOClass.inISO = true;
            fileisodst.Clear();
            txOut.Clear();
            System.Text.StringBuilder sbDst = new System.Text.StringBuilder();

            beldenoISOClass.fFigura = true;
            beldenoISOClass.fpQueue = null;
            SW.Reset();
            SW.Start();

            // Threshold tuning starts from m_dSogliaG1Norm, takes the first run's result from
            // SearchMinSegTratto scaled by m_Angolo/10, then clamps it: first a cap at ds, then a
            // floor at m_dSogliaG1Box, then a cap at m_dSogliaG1Norm, so Norm wins if Box is
            // larger. Example: Norm 0.5, Box 0.05, a run of 0.2-long moves gives 0.4, m_Angolo 5
            // gives ds 0.2, and the final threshold is 0.2.
            beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Norm;

            // lstart starts at 0 and is moved by SearchMinSegTratto to the line that ended the
            // first run; the main loop compares the source index with it to know when to retune.
            int lstart = 0;
            double ds = (float)SearchMinSegTratto(ref lstart);
            ds = ds * beldenoISOClass.m_Angolo / 10;
            
            if (beldenoISOClass.m_dSogliaG1 > ds) beldenoISOClass.m_dSogliaG1 = ds;
            if (beldenoISOClass.m_dSogliaG1 < beldenoISOClass.m_dSogliaG1Box) beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Box;
            if (beldenoISOClass.m_dSogliaG1 > beldenoISOClass.m_dSogliaG1Norm) beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Norm;
            distSeg = 0;

            // fTrajRun is raised to mark the run active; every loop below ends once it and
            // fWaitEnd are both false.
            beldenoISOClass.fTrajRun = true;
            beldenoISOClass.statistiche.startStop = true;
            beldenoISOClass.tWork.Reset();
            beldenoISOClass.tWork.Start();
            beldenoISOClass.actualFeed = 0;
            cnt = 0;
            // Deletes temp$1.iso, temp$2.iso and so on up to the first missing number, so
            // numbering restarts at 1 for this run. The RecoveryIsoFile readers stop at the same
            // kind of gap, so files from an earlier run are lost once this thread starts and must
            // be read before a restart if they are needed.
            int fnum = 1;
            beldenoISOClass.fCountPoint = 0;
            while (System.IO.File.Exists(beldenoISOClass.BASETEMPFILE + "\\temp$" + fnum + ".iso"))
            {
                System.IO.File.Delete(beldenoISOClass.BASETEMPFILE + "\\temp$" + fnum + ".iso");
                fnum++;
            }
            fnum = 1;
            // The counter is zeroed both in isoCountIP and in PLC word M_COUNT_PEZZI;
            // ISOWorkRecovery reads that same PLC word before starting this thread.
            beldenoISOClass.isoCountIP = 0;
            beldenoISOClass.PLCSetMem(beldenoISOClass.h1, beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_COUNT_PEZZI), beldenoISOClass.isoCountIP);

            // A single Lookahead holds state for the whole run; each line from fileisodst goes
            // through LK.Add, and the result code decides which getter takes the output.
            Lookahead LK = new Lookahead(beldenoISOClass.XYdec, 30.0, beldenoISOClass.m_Angolo);
            LK.SetLookaheadTotalFeed(beldenoISOClass.fTestTotalFeed);

            // Header lines go through inTxCnc before the program; the extra G650 L0 line is sent
            // only when Livello is above 17.
            inTxCnc("(ZEROVELNORM)", ref sbDst, ".");
            if (beldenoISOClass.Livello > 17) inTxCnc("G650 L0", ref sbDst, ".");

            for (int i = 0; i < beldenoISOClass.fisosrc.Length; i++)
            {
                // MaxIsoLenght and ProgressIsoLenght expose progress as the current index out of
                // the line count; they are written on every pass, before the stop check.
                beldenoISOClass.MaxIsoLenght = beldenoISOClass.fisosrc.Length;
                beldenoISOClass.ProgressIsoLenght = i;
                // Stop request: with both fTrajRun and fWaitEnd false, pending output is discarded
                // and the loop ends. The closing block after the loop tests the same flags, so it
                // is skipped too.
                if ((!beldenoISOClass.fTrajRun) &&
                   (!beldenoISOClass.fWaitEnd))
                {
                    fileisodst.Clear();
                    txOut.Clear();
                    break;
                }

                // Empty source lines are not passed to inTxCnc, but the LK step below still runs
                // for whatever fileisodst holds.
                if (beldenoISOClass.fisosrc[i].Length > 0)
                {
                    if (beldenoISOClass.fisosrc[i].Contains("G501"))
                    {
                        if (cnt == 0) cnt = 1;
                        else
                        {
                        }

                    }
                    // After inTxCnc handles the line, everything in fileisodst is fed to LK and
                    // then cleared, so output from one source line never mixes with the next. A
                    // line containing M50 is followed by an extra SINK line through the same path.
                    uint ret = inTxCnc(beldenoISOClass.fisosrc[i], ref sbDst, ".");

                    if (beldenoISOClass.fisosrc[i].Contains("M50"))
                    {                        
                        inTxCnc("SINK", ref sbDst, ".");
                    }
                }
                
                // The two modes call LK differently. Lookahead mode uses LK.Add(f) and takes
                // GETLINE_MOV output with GetLine(false,false); the other mode passes fIsoLinePack
                // to Add and treats GETLINE_MOV like GETLINE.
                if (beldenoISOClass.lookaheadMode)
                {
                    foreach (string f in fileisodst)
                    {
                        // Output from GETLINE and GETLINE_MOV can trigger a send to the board.
                        // GETLINE_NoMov output is only queued in txOut and leaves with the next
                        // send, and any other result adds nothing.
                        switch (LK.Add(f))
                        {
                            case Lookahead.RESULT.GETLINE:
                                string[] line = LK.GetLine();
                                foreach (string f1 in line)
                                {
                                    txOut.Add(f1);
                                    beldenoISOClass.ReportAddISO_Post(f1);

                                    // A flush loop runs after each queued line. It leaves at once
                                    // on an error or a stop request, and it sends txOut when it
                                    // holds more than fIsoLinePack lines or when isoSink is 100.
                                    // It keeps looping while isoSink is 101, so a forced send
                                    // switches isoSink to 101 and then waits here until other code
                                    // changes it.
                                    do
                                    {
                                        if (beldenoISOClass.fError > 0)
                                        {                                            
                                            break;
                                        }
                                        if ((!beldenoISOClass.fTrajRun) &&
                                            (!beldenoISOClass.fWaitEnd))
                                            break;
                                        // With fIsoLinePack 0, only isoSink 100 forces a send.
                                        // Example: with fIsoLinePack 500 the send happens when the
                                        // 501st line is queued. While GetIsoLoading reports the
                                        // board busy, nothing is sent and the check repeats with
                                        // the next queued line, so a packet can grow past
                                        // fIsoLinePack.
                                        if ((beldenoISOClass.fIsoLinePack > 0 && txOut.Count > beldenoISOClass.fIsoLinePack) || beldenoISOClass.isoSink == 100)
                                        {
                                            try
                                            {
                                                if (!beldenoISOClass.GetIsoLoading(beldenoISOClass.h1))
                                                {
                                                    // txOut is written to temp$fnum.iso and that path is
                                                    // handed to SetIsoList. Only on success is txOut
                                                    // cleared and fnum advanced, so each number is used
                                                    // for one accepted packet. On failure the board's
                                                    // last error code goes into fErrorVal1 and fError
                                                    // becomes 20, which ends every later flush loop at
                                                    // its first check.
                                                    string[] lines = new string[txOut.Count];
                                                    txOut.CopyTo(lines);
                                                    File.WriteAllLines(beldenoISOClass.BASETEMPFILE + "\\temp$" + fnum + ".iso", lines);
                                                    beldenoISOClass.ReportCmd("***** INVIO FILE TEMP : temp$" + fnum + ".iso", true);
                                                    System.Threading.Thread.Sleep(1);
                                                    if (beldenoISOClass.SetIsoList(beldenoISOClass.h1, beldenoISOClass.BASETEMPFILE + "\\temp$" + fnum + ".iso"))
                                                    {
                                                        txOut.Clear();
                                                        fnum++;
                                                    }
                                                    else
                                                    {
                                                        int Err = beldenoISOClass.GetLastErrorCode(beldenoISOClass.h1);
                                                        beldenoISOClass.ReportCmd("***** ERROR SENDING ISO ***** " + Err.ToString(), true);
                                                        beldenoISOClass.fErrorVal1 = (short)Err;
                                                        beldenoISOClass.fError = 20;
                                                    }
                                                    // isoSink moves from 100 to 101 only after a send
                                                    // attempt, whatever its result.
                                                    if (beldenoISOClass.isoSink == 100)
                                                        beldenoISOClass.isoSink = 101;
                                                }
                                            }
                                            catch (Exception e)
                                            {
                                                // An exception is shown in a message box from this
                                                // worker thread and processing goes on; txOut is
                                                // still filled for the next attempt.
                                                MessageBox.Show("InDLL1:" + e.Message);
                                            }
                                        }
                                        // The 1 ms sleep on each pass keeps the wait on isoSink
                                        // 101 from looping without pause.
                                        Thread.Sleep(1);
                                    }
                                    while (beldenoISOClass.isoSink == 101);
                                    
                                }
                                break;
                            // In lookahead mode, GETLINE_MOV output is taken with
                            // GetLine(false,false); queuing and flushing then work as for GETLINE.
                            case Lookahead.RESULT.GETLINE_MOV:
                                string[] line1 = LK.GetLine(false,false);
                                foreach (string f1 in line1)
                                {
                                    txOut.Add(f1);
                                    beldenoISOClass.ReportAddISO_Post(f1);

                                    do
                                    {
                                        if (beldenoISOClass.fError > 0)
                                        {                                            
                                            break;
                                        }
                                        if ((!beldenoISOClass.fTrajRun) &&
                                            (!beldenoISOClass.fWaitEnd))
                                            break;
                                        if ((beldenoISOClass.fIsoLinePack > 0 && txOut.Count > beldenoISOClass.fIsoLinePack) || beldenoISOClass.isoSink == 100)
                                        {
                                            try
                                            {
                                                if (!beldenoISOClass.GetIsoLoading(beldenoISOClass.h1))
                                                {
                                                    string[] lines = new string[txOut.Count];
                                                    txOut.CopyTo(lines);
                                                    File.WriteAllLines(beldenoISOClass.BASETEMPFILE + "\\temp$" + fnum + ".iso", lines);
                                                    beldenoISOClass.ReportCmd("***** INVIO FILE TEMP : temp$" + fnum + ".iso", true);
                                                    System.Threading.Thread.Sleep(1);
                                                    if (beldenoISOClass.SetIsoList(beldenoISOClass.h1, beldenoISOClass.BASETEMPFILE + "\\temp$" + fnum + ".iso"))
                                                    {
                                                        txOut.Clear();
                                                        fnum++;
                                                    }
                                                    else
                                                    {
                                                        int Err = beldenoISOClass.GetLastErrorCode(beldenoISOClass.h1);
                                                        beldenoISOClass.ReportCmd("***** ERROR SENDING ISO ***** " + Err.ToString(), true);
                                                        beldenoISOClass.fErrorVal1 = (short)Err;
                                                        beldenoISOClass.fError = 20;
                                                    }
                                                    if (beldenoISOClass.isoSink == 100)
                                                        beldenoISOClass.isoSink = 101;
                                                }
                                            }
                                            catch (Exception e)
                                            {
                                                MessageBox.Show("InDLL1:" + e.Message);
                                            }
                                        }
                                        Thread.Sleep(1);
                                    }
                                    while (beldenoISOClass.isoSink == 101);
                                }
                                break;
                            case Lookahead.RESULT.GETLINE_NoMov:
                                string[] line2 = LK.GetLine_NoMov();
                                foreach (string f1 in line2)
                                {
                                    txOut.Add(f1);
                                    beldenoISOClass.ReportAddISO_Post(f1);
                                }
                                break;
                        }
                        //determina tratto di segmenti minori
                        if (i > lstart)
                        {
                            // Runs once the source index passes lstart, the line that ended the
                            // run last measured. The next run is scanned from that line and
                            // m_dSogliaG1 is retuned with the same clamps as before the loop. If
                            // the last scan reached the end of fisosrc, lstart does not move and
                            // this retune repeats for each later output line.
                            beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Norm;

                            
                            ds = (float)SearchMinSegTratto(ref lstart);
                            ds = ds * beldenoISOClass.m_Angolo / 10;

                            if (beldenoISOClass.m_dSogliaG1 > ds) beldenoISOClass.m_dSogliaG1 = ds;
                            if (beldenoISOClass.m_dSogliaG1 < beldenoISOClass.m_dSogliaG1Box) beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Box;
                            if (beldenoISOClass.m_dSogliaG1 > beldenoISOClass.m_dSogliaG1Norm) beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Norm;
                        }
                    }
                    // Emptied after each source line so that its output reaches LK only once.
                    fileisodst.Clear();
                }
                else
                {
                    // Without lookahead mode, LK.Add also receives fIsoLinePack, and GETLINE_MOV
                    // output is taken with plain GetLine() like GETLINE. The flush and retune
                    // steps are the same as in the branch above.
                    foreach (string f in fileisodst)
                    {
                        switch (LK.Add(f, (int)beldenoISOClass.fIsoLinePack))
                        {
                            case Lookahead.RESULT.GETLINE:
                            case Lookahead.RESULT.GETLINE_MOV:
                                string[] line = LK.GetLine();
                                foreach (string f1 in line)
                                {
                                    txOut.Add(f1);
                                    beldenoISOClass.ReportAddISO_Post(f1);

                                    do
                                    {
                                        if (beldenoISOClass.fError > 0)
                                        {                                            
                                            break;
                                        }
                                        if ((!beldenoISOClass.fTrajRun) &&
                                            (!beldenoISOClass.fWaitEnd))
                                            break;
                                        if((beldenoISOClass.fIsoLinePack>0 && txOut.Count>beldenoISOClass.fIsoLinePack) || beldenoISOClass.isoSink == 100)
                                        {
                                            try
                                            {
                                                if (!beldenoISOClass.GetIsoLoading(beldenoISOClass.h1))
                                                {
                                                    string[] lines = new string[txOut.Count];
                                                    txOut.CopyTo(lines);
                                                    File.WriteAllLines(beldenoISOClass.BASETEMPFILE + "\\temp$" + fnum + ".iso", lines);
                                                    beldenoISOClass.ReportCmd("***** INVIO FILE TEMP : temp$" + fnum + ".iso", true);
                                                    System.Threading.Thread.Sleep(1);
                                                    if (beldenoISOClass.SetIsoList(beldenoISOClass.h1, beldenoISOClass.BASETEMPFILE + "\\temp$" + fnum + ".iso"))
                                                    {
                                                        txOut.Clear();
                                                        fnum++;
                                                    }
                                                    else
                                                    {
                                                        int Err = beldenoISOClass.GetLastErrorCode(beldenoISOClass.h1);
                                                        beldenoISOClass.ReportCmd("***** ERROR SENDING ISO ***** " + Err.ToString(), true);
                                                        beldenoISOClass.fErrorVal1 = (short)Err;
                                                        beldenoISOClass.fError = 20;
                                                    }
                                                    if (beldenoISOClass.isoSink == 100)
                                                        beldenoISOClass.isoSink = 101;
                                                }
                                            }
                                            catch (Exception e)
                                            {
                                                MessageBox.Show("InDLL1:" + e.Message);
                                            }
                                        }
                                        Thread.Sleep(1);
                                    }
                                    while (beldenoISOClass.isoSink == 101);
                                }
                                break;
                            case Lookahead.RESULT.GETLINE_NoMov:
                                string[] line2 = LK.GetLine_NoMov();
                                foreach (string f1 in line2)
                                {
                                    txOut.Add(f1);
                                    beldenoISOClass.ReportAddISO_Post(f1);
                                }
                                break;
                        }
                        // Same retune rule as in the lookahead branch.
                        if (i > lstart)
                        {
                            beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Norm;

                            
                            ds = (float)SearchMinSegTratto(ref lstart);
                            ds = ds * beldenoISOClass.m_Angolo / 10;


                            if (beldenoISOClass.m_dSogliaG1 > ds) beldenoISOClass.m_dSogliaG1 = ds;
                            if (beldenoISOClass.m_dSogliaG1 < beldenoISOClass.m_dSogliaG1Box) beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Box;
                            if (beldenoISOClass.m_dSogliaG1 > beldenoISOClass.m_dSogliaG1Norm) beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Norm;
                        }
                    }
                    fileisodst.Clear();
                }
            }
            // Closing block, run only when the loop ended without a stop request. Two G04 F0.01
            // lines around (IP0) go through inTxCnc, and their output is pushed through LK.
            if ((beldenoISOClass.fTrajRun) ||
                   (beldenoISOClass.fWaitEnd))
            {
                inTxCnc("G04 F0.01", ref sbDst, ".");
                inTxCnc("(IP0)", ref sbDst, ".");
                inTxCnc("G04 F0.01", ref sbDst, ".");

                beldenoISOClass.ReportCmd("***** INVIO FILE TEMP *****", true);
                

                if (beldenoISOClass.lookaheadMode)
                {                
                    // Only GETLINE and GETLINE_NoMov results are taken here, and nothing is sent
                    // until the final loop. The closing output can therefore make the last packet
                    // longer than fIsoLinePack.
                    if (fileisodst.Count > 0)
                    {
                        foreach (string f in fileisodst)
                        {
                            switch (LK.Add(f))
                            {
                                case Lookahead.RESULT.GETLINE:
                                    string[] line = LK.GetLine();
                                    foreach (string f1 in line)
                                    {
                                        txOut.Add(f1);
                                        beldenoISOClass.ReportAddISO_Post(f1);
                                    }
                                    break;
                                case Lookahead.RESULT.GETLINE_NoMov:
                                    string[] line2 = LK.GetLine_NoMov();
                                    foreach (string f1 in line2)
                                    {
                                        txOut.Add(f1);
                                        beldenoISOClass.ReportAddISO_Post(f1);
                                    }
                                    break;
                            }
                        }
                        fileisodst.Clear();
                    }
                }
                else
                {
                    // Same drain, using the form of LK.Add that takes fIsoLinePack.
                    if (fileisodst.Count > 0)
                    {
                        foreach (string f in fileisodst)
                        {
                            switch (LK.Add(f, (int)beldenoISOClass.fIsoLinePack))
                            {
                                case Lookahead.RESULT.GETLINE:
                                    string[] line = LK.GetLine();
                                    foreach (string f1 in line)
                                    {
                                        txOut.Add(f1);
                                        beldenoISOClass.ReportAddISO_Post(f1);
                                    }
                                    break;
                                case Lookahead.RESULT.GETLINE_NoMov:
                                    string[] line2 = LK.GetLine_NoMov();
                                    foreach (string f1 in line2)
                                    {
                                        txOut.Add(f1);
                                        beldenoISOClass.ReportAddISO_Post(f1);
                                    }
                                    break;
                            }
                        }
                        fileisodst.Clear();
                    }
                }

                // Sends the rest as one last file, retrying every 1 ms while the board is loading
                // or SetIsoList fails. A failure sets fError to 21 but, unlike in the flush loops,
                // does not end this loop. It ends on success, which clears txOut, or on a stop
                // request, which also calls ResetIsoList.
                while (txOut.Count > 0)
                {
                    if ((!beldenoISOClass.fTrajRun) &&
                        (!beldenoISOClass.fWaitEnd))
                    {
                        fileisodst.Clear();
                        beldenoISOClass.ResetIsoList(beldenoISOClass.h1);
                        break;
                    }
                    try
                    {
                        if (!beldenoISOClass.GetIsoLoading(beldenoISOClass.h1))
                        {
                            string[] lines = new string[txOut.Count];
                            txOut.CopyTo(lines);
                            File.WriteAllLines(beldenoISOClass.BASETEMPFILE + "\\temp$" + fnum + ".iso", lines);
                            beldenoISOClass.ReportCmd("***** INVIO FILE TEMP : temp$" + fnum + ".iso", true);
                            if (beldenoISOClass.SetIsoList(beldenoISOClass.h1, beldenoISOClass.BASETEMPFILE + "\\temp$" + fnum + ".iso"))
                            {
                                txOut.Clear();
                                fnum++;
                            }
                            else
                            {
                                int Err = beldenoISOClass.GetLastErrorCode(beldenoISOClass.h1);
                                beldenoISOClass.ReportCmd("***** ERROR SENDING ISO ***** " + Err.ToString(), true);
                                beldenoISOClass.fErrorVal1 = (short)Err;
                                beldenoISOClass.fError = 21;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // An exception is shown with the InDLL2 prefix and the retry continues.
                        MessageBox.Show("InDLL2:" + e.Message);
                    }
                    Thread.Sleep(1);
                }
            }
            // Reached both after completion and after a stop: fFigura and inISO drop, and ttt
            // receives the run time in milliseconds.
            beldenoISOClass.ReportCmd("***** FINE ESECUZIONE FILE TEMP *****", true);
            
            
            beldenoISOClass.fFigura = false;
            beldenoISOClass.inISO = false;
            SW.Stop();
            beldenoISOClass.ttt = (int)SW.ElapsedMilliseconds;
        }

        /// <summary>
        /// Collects the numbered temp files in BASETEMPFILE into tempIsoRecovery.iso in the same
        /// folder.
        /// </summary>
        public static void RecoveryIsoFile()
        {
            RecoveryIsoFile(beldenoISOClass.BASETEMPFILE, beldenoISOClass.BASETEMPFILE + "\\tempIsoRecovery.iso");
        }
        /// <summary>
        /// Deletes dest, then appends each line longer than one character from temp$1.iso,
        /// temp$2.iso and so on, in number order, stopping at the first missing number. File.Delete
        /// raises no error when dest is absent, and File.AppendAllText creates dest on the first
        /// line and reopens it for each line after. With no temp$1.iso, dest is only deleted.
        /// </summary>
        public static void RecoveryIsoFile(string path, string dest)
        {
            int fnum = 1;
            File.Delete(dest);

            while (File.Exists(path + "\\temp$" + fnum + ".iso"))
            {
                string[] lines = File.ReadAllLines(path + "\\temp$" + fnum + ".iso");
                foreach (string e in lines)
                {
                    if (e.Length > 1)
                    {
                        File.AppendAllText(dest, e + Environment.NewLine);
                    }
                }
                fnum++;
            }
        }
        /// <summary>
        /// Same collection as the file-writing overload, but returned in memory: all lines longer
        /// than one character from temp$1.iso onward, up to the first missing number. The array is
        /// empty when temp$1.iso does not exist.
        /// </summary>
        public static string[] RecoveryIsoFile(string path)
        {
            int fnum = 1;
            string[] lines;
            List<string> appo = new List<string>();

            while (File.Exists(path + "\\temp$" + fnum + ".iso"))
            {
                lines = File.ReadAllLines(path + "\\temp$" + fnum + ".iso");
                foreach (string e in lines)
                {
                    if (e.Length > 1)
                    {
                        appo.Add(e);
                    }
                }
                fnum++;
            }
            return appo.ToArray();
        }


        /// <summary>
        /// Restarts a stopped run. It reads TEMP.ISO again and takes the count held in PLC word
        /// M_COUNT_PEZZI. It then rebuilds fisosrc so that lines before that many (IP) markers lose
        /// their motion and the listed codes, while the rest is kept. Finally it zeroes the
        /// counter, clears B_MESSAGE and starts ISOWorkThread on the rebuilt program. The unsafe
        /// context is needed for the address of pzOut passed to PLCGetMem.
        /// </summary>
        public static unsafe void ISOWorkRecovery()
        {
            string[] src = new string[1000000];

            beldenoISOClass.ReportCmd("***** INIZIO LETTURA FILE RECOVERY " + beldenoISOClass.pathExe + "TEMP.ISO *****", true);
            // src is filled from the same path ISOWorkThreadInit reads.
            src = File.ReadAllLines(beldenoISOClass.pathExe + "TEMP.ISO");
            System.Threading.Thread.Sleep(1);
            Application.DoEvents();
            beldenoISOClass.ReportCmd("***** FINE LETTURA FILE TEMP " + src.Length + " * ****", true);


            // fTrajRun is raised before the rebuild so that the stop check inside the loop does
            // not end it at once. Clearing both flags during the rebuild returns without starting
            // the thread.
            beldenoISOClass.fTrajRun = true;
            

            int cIS = 0;
            int pzOut;
            int j = 0;
            //estrae pezzi usciti
            beldenoISOClass.PLCGetMem(beldenoISOClass.h1, beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_COUNT_PEZZI), &pzOut);
            // pezziISOStop keeps the PLC count just read; the filter below compares the running
            // (IP) count with it.
            beldenoISOClass.pezziISOStop = pzOut;
            //reset count pezzi
            beldenoISOClass.isoCountIP = 0;
            // The PLC counter is zeroed here, and ISOWorkThread zeroes it again when it starts.
            beldenoISOClass.PLCSetMem(beldenoISOClass.h1, beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_COUNT_PEZZI), beldenoISOClass.isoCountIP);

            // Empty lines are dropped. Each line containing (IP) raises cIS before the test, so
            // with pezziISOStop 2 every line before the second (IP) line is filtered, and that
            // line and all later ones are copied unchanged. With pezziISOStop 0 nothing is
            // filtered.
            for (int c = 0; c < src.Length; c++)
            {
                if (!beldenoISOClass.fTrajRun &&
                  !beldenoISOClass.fWaitEnd)
                    return;
                if (src[c].Length > 0)
                {
                    if (src[c].Contains("(IP)"))
                    {
                        cIS++;

                    }
                    if (cIS < beldenoISOClass.pezziISOStop)
                    {
                        // The tests are substring matches, so "G0" also drops lines such as G04
                        // and "G1" drops lines such as G17. Filtered lines that match none of the
                        // tokens are still copied.
                        if (src[c].Contains("G0")) continue;
                        if (src[c].Contains("G1")) continue;
                        if (src[c].Contains("G68")) continue;
                        if (src[c].Contains("G67")) continue;
                        if (src[c].Contains("G268")) continue;
                        if (src[c].Contains("G267")) continue;
                        if (src[c].Contains("M50")) continue;
                        if (src[c].Contains("MSC")) continue;
                        if (src[c].Contains("MSP")) continue;
                        if (src[c].Contains("FP")) continue;
                        // fisosrc is written in place and not reallocated, so it must already hold
                        // at least as many entries as the kept lines. After ISOWorkThreadInit has
                        // read the same file, it has one entry per source line, which is enough.
                        beldenoISOClass.fisosrc[j++] = src[c];

                    }
                    else
                    {
                        beldenoISOClass.fisosrc[j++] = src[c];
                    }
                }
            }
            // inISO is raised before the thread starts; ISOWorkThread raises it again and lowers
            // it when it ends.
            beldenoISOClass.inISO = true;
            {
                //reset errori
                beldenoISOClass.PLCResetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE));

                // The thread is created here but started only after the entries from j on are
                // blanked, because ISOWorkThread reads fisosrc to its full length. Blank entries
                // do not reach inTxCnc and add no output.
                beldenoISOClass.ISOThread = new Thread(new ThreadStart(ISOWorkThread));
                //svuoto parte non letta
                for (int i = j; i < beldenoISOClass.fisosrc.Length; i++)
                    beldenoISOClass.fisosrc[i] = "";
                beldenoISOClass.ISOThread.Priority = ThreadPriority.Normal;
                beldenoISOClass.ISOThread.Start();
            }
        }

        /// <summary>
        /// Sets the twelve flags fM100 to fM111 to 0. When stopAsse is true it also stops ASSEX on
        /// h1 and ASSEC on h_exp for BOARDTYPE_T1110 or on h1 for BOARDTYPE_T1100_6_EXT_IP; for
        /// other board types ASSEC is not stopped. Finally it resets outputs 18, 17, 10, 8, 7, 11,
        /// 9 and 6 through Output2Output, whatever stopAsse is.
        /// </summary>
        public static void StopCicloCarico(bool stopAsse)
        {
            beldenoISOClass.fM100 = 0;
            beldenoISOClass.fM101 = 0;
            beldenoISOClass.fM102 = 0;
            beldenoISOClass.fM103 = 0;
            beldenoISOClass.fM104 = 0;
            beldenoISOClass.fM105 = 0;
            beldenoISOClass.fM106 = 0;
            beldenoISOClass.fM107 = 0;
            beldenoISOClass.fM108 = 0;
            beldenoISOClass.fM109 = 0;
            beldenoISOClass.fM110 = 0;
            beldenoISOClass.fM111 = 0;
            if (stopAsse)
            {
                beldenoISOClass.StopA(beldenoISOClass.h1, ASSEX);
                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                    beldenoISOClass.StopA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC);
                else
                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                    beldenoISOClass.StopA(beldenoISOClass.h1, beldenoISOClass.ASSEC);
            }
            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(17));
            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(10));
            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(8));
            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(7));
            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(11));
            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(9));
            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(6));
        }

        /// <summary>
        /// Reads the PLC bit B_SINK, resets it when it was set and returns whether it was set. The
        /// unsafe context is needed for the address of bRes passed to PLCGetBit.
        /// </summary>
        public static unsafe bool SinkReset()
        {
            bool bRes = false;
            beldenoISOClass.PLCGetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_SINK), &bRes);
            if (bRes) beldenoISOClass.PLCResetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_SINK));
            return bRes;
        }


    }
}
