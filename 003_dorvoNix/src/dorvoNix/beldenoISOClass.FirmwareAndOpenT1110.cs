/*
 * Drives a T1006 firmware update through its USB drive and opens the connections to the boards and
 * to the local CNC TCP service on port 6000. It also wraps axis calibration for Hiwin and
 * non-Hiwin systems, finds the A1004 and A1001 boards by trying each serial port, and applies and
 * saves the loading/unloading and general configuration values. The code talks to the hardware
 * through the shared static handlers h1, h_exp and h_expIO1, each filled by AddComHandler after
 * ForceCom has chosen a port. The open routines also set the shared flags chiudi, esci,
 * GiaConnesso, ConnessioneRifiutata and the counter contatt, which other parts of the class read.
 * inOpenCncT1110 must run before the PLC thread and the TCP server exist, because it is what
 * starts them once the T1110 board answers and its firmware level is accepted.
 */
using System;
using System.Text;
using System.Diagnostics;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.IO;
using System.Threading;
using Microsoft.VisualBasic.FileIO;
using Microsoft.Win32;
using System.Reflection;
using System.Security.Cryptography;
using System.Globalization;
using TCP = Remoto.TCP;


namespace dorvoNix
{
    public partial class beldenoISOClass
    {

        /// <summary>
        /// Puts the board behind h1 into boot mode and shows a progress form. When update is true
        /// it waits for a drive whose label contains T1006, copies firmware.era from APPLICATIONDIR
        /// onto it, ejects it and then waits for the drive to go away. Each failure shows a message
        /// box and returns early.
        /// </summary>
        public static void UpdateFirmwareT1006(bool update)
        {
            string unita = string.Empty;
            bool fine = false;
            int Cont = 0;

            // Boot mode is requested even when update is false; in that case the method only shows
            // the form and closes it again.
            SetBoardBooting(h1);
            LogMessage.Message frmMessage = new LogMessage.Message();
            frmMessage.Show();
            frmMessage.SetString("BOOT T1006!");

            if (update)
            {
                // Polls every ready drive on each pass; if more than one label contains T1006,
                // unita ends up holding the root of the last one enumerated.
                while (!fine)     // attende t1006 connesso
                {
                    Cont++;
                    DriveInfo[] allDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo d in allDrives)
                    {
                        if (d.IsReady)
                        {
                            // Only drives reporting IsReady are checked, because reading
                            // VolumeLabel on a drive that is not ready throws.
                            if (d.VolumeLabel.Contains("T1006"))
                            {
                                unita = d.RootDirectory.ToString();
                                fine = true;
                            }
                        }
                    }
                    // The limit counts passes, not milliseconds: each pass sleeps at least 1 ms,
                    // so the wait lasts at least 30000 ms and is usually longer.
                    if (Cont > 30000)  // Timeout
                    {
                        System.Windows.Forms.MessageBox.Show("T1006 not found!", "ERROR...1", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    Thread.Sleep(1);
                    // Pumps the UI message queue so the progress form stays responsive while this
                    // loop runs on the UI thread.
                    Application.DoEvents();
                }

                frmMessage.SetString("T1006 Update!");
                Application.DoEvents(); //Per aggiornare la form
                // unita holds a root such as "E:\", so the file names are built by plain
                // concatenation, giving for example "E:\firmware.era".
                if (unita.Length > 0)
                {
                    //Aggiornamento
                    if (System.IO.File.Exists(unita + "firmware.era"))
                        System.IO.File.Delete(unita + "firmware.era");
                    // Short pause of 50 sleep-and-pump passes between deleting the old file and
                    // copying the new one.
                    for (short i = 0; i < 50; i++)
                    {
                        Thread.Sleep(1);
                        Application.DoEvents();
                    }
                    try
                    {
                        // AllDialogs shows the Windows copy progress dialog; ThrowException turns
                        // a user cancel into an exception, which the catch below reports like any
                        // other copy failure.
                        FileSystem.CopyFile(APPLICATIONDIR + "\\firmware.era", unita + "firmware.era", UIOption.AllDialogs, UICancelOption.ThrowException);

                    }
                    catch
                    {
                        System.Windows.Forms.MessageBox.Show("T1006 Copy file", "ERROR...", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("T1006 not found!", "ERROR...2", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                frmMessage.SetString("T1006 Copy OK!");
                Application.DoEvents(); //Per aggiornare la form
                for (short i = 0; i < 50; i++)
                {
                    Thread.Sleep(1);
                    Application.DoEvents();
                }

                // Takes the first character of the root as the drive letter: "E:\" gives 'E',
                // which is what EjectDrive receives.
                char[] punto = new char[1 + 1];
                unita.CopyTo(0, punto, 0, 1);
                char Iden = punto[0];
                EjectUSB.EjectDrive(Iden);

                frmMessage.SetString("T1006 EJECT!");
                for (short i = 0; i < 50; i++)
                {
                    Thread.Sleep(1);
                    Application.DoEvents();
                }

                // Second wait, now for the T1006 drive to disappear after the eject, with the same
                // pass limit as the first wait.
                Cont = 0;
                fine = false;
                while (!fine)     // attende t1006 disconnesso
                {
                    // Assumes the drive is gone at the start of each pass and clears fine again if
                    // any ready drive still has T1006 in its label.
                    fine = true;
                    Cont++;
                    DriveInfo[] allDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo d in allDrives)
                    {
                        if (d.IsReady)
                        {
                            if (d.VolumeLabel.Contains("T1006"))
                            {
                                fine = false;
                            }
                        }
                    }

                    if (Cont > 30000)  // Timeout
                    {
                        System.Windows.Forms.MessageBox.Show("T1006 not found!", "ERROR...3", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    Thread.Sleep(1);
                    Application.DoEvents();
                }
            }
            // The form is closed here, at the end of the method.
            frmMessage.FrmClose();
        }

        /// <summary>
        /// Checks whether a CNC service already listens on local port 6000. On a successful connect
        /// it marks the connection as present and not refused, then calls inCloseCnc.
        /// </summary>
        public static void InitCnc()
        {
            try
            {
                client = new System.Net.Sockets.TcpClient();
                client.Connect("127.0.0.1", 6000);
                Thread.Sleep(100);

                _fpreset();

                GiaConnesso = true;
                ConnessioneRifiutata = false;
                Thread.Sleep(100);
                // Runs only after the connect has succeeded.
                inCloseCnc();
                return; //Va tutto bene
            }
            catch
            {
                // A failed connect counts one more attempt in contatt and sets both chiudi and
                // esci.
                client.Close();
                contatt++;
                chiudi = true;
                esci = true;
            }
        }

        /// <summary>
        /// On non-Hiwin systems, and for any axis other than X and Y, this asks the board on h1. On
        /// Hiwin systems, X and Y report the state of the outputs mapped from outMagMorseX and
        /// outMagMorseY through Output2Output.
        /// </summary>
        public static bool MyGetACalibrationRunning(ushort asse)
        {
            if (!fSistemaHiwin) return GetACalibrationRunning(h1, asse);
            else
            {
                if (asse == ASSEX) return ReadOutput(Output2Output((ushort)intOutput.outMagMorseX));
                else if (asse == ASSEY) return ReadOutput(Output2Output((ushort)intOutput.outMagMorseY));
                else return GetACalibrationRunning(h1, asse);
            }
        }

        /// <summary>
        /// On Hiwin systems, X and Y do not call the board: they set the matching _zeroHiwin
        /// counter and return true whatever en is. Every other case forwards en to SetACalibration
        /// on h1.
        /// </summary>
        public static bool MySetACalibration(ushort asse, bool en)
        {
            if (!fSistemaHiwin) return SetACalibration(h1, asse, en);
            else
            {
                if (asse == ASSEX)
                {
                    // The same value, 5, is used for both axes; en is not read on this path.
                    _zeroHiwinX = 5;
                }
                else if (asse == ASSEY)
                {
                    _zeroHiwinY = 5;
                }
                else return SetACalibration(h1, asse, en);
                return true;
            }
        }

        /// <summary>
        /// Opens the A1004 board on serial port Com and stores its handler in h_exp. Returns 1 if
        /// the handler cannot be added, -2 if the board does not exchange traffic in time (the
        /// handler is then removed), and 0 on success after GetBoardVersion.
        /// </summary>
        public static int inOpenA1004(int Com)
        {
            uint cntTX, cntRX, cntCRC, cntTO;

            try
            {
                // Any exception from ForceCom is swallowed, so a bad port shows up later as a
                // failed handler or as missing traffic.
                ForceCom((short)Com);
            }
            catch (Exception exc) { }

            if (!AddComHandler(beldenoISOClass.TBoardType.BOARDTYPE_NONE, "A1004", out h_exp))
            {
                return 1;
            }

            SetStats(h_exp);
            GetStats(h_exp, out cntTX, out cntRX, out cntTO, out cntCRC);

            // tWaitEnd holds the start tick of the wait, not its end.
            tWaitEnd = Environment.TickCount;
            // Busy-polls the counters without sleeping, for up to 5000 ms, until at least 2 frames
            // have been sent and 2 received.
            do
            {
                GetStats(h_exp, out cntTX, out cntRX, out cntTO, out cntCRC);
            }
            while ((Environment.TickCount - tWaitEnd < 5000) && ((cntTX < 2) || (cntRX < 2)));


            // Success needs a valid handler and both counters at 2 or more; a timeout with fewer
            // frames falls through to the cleanup below.
            if (CheckComHandler(h_exp) && (cntTX >= 2) && (cntRX >= 2))
            {
                GetBoardVersion(h_exp);
                return 0;
            }

            DelComHandler(out h_exp);
            return -2;
        }

        /// <summary>
        /// Same sequence as inOpenA1004, for the A1001 board and the h_expIO1 handler, with the
        /// same return codes: 1, -2 or 0.
        /// </summary>
        public static int inOpenA1001(int Com)
        {
            uint cntTX, cntRX, cntCRC, cntTO;
            try
            {
                ForceCom((short)Com);
            }
            catch (Exception exc) { }

            if (!AddComHandler(beldenoISOClass.TBoardType.BOARDTYPE_NONE, "A1001", out h_expIO1))
            {
                return 1;
            }

            SetStats(h_expIO1);
            GetStats(h_expIO1, out cntTX, out cntRX, out cntTO, out cntCRC);
            tWaitEnd = Environment.TickCount;

            do
            {
                GetStats(h_expIO1, out cntTX, out cntRX, out cntTO, out cntCRC);
            }
            while ((Environment.TickCount - tWaitEnd < 5000) && ((cntTX < 2) || (cntRX < 2)));

            if (CheckComHandler(h_expIO1) && (cntTX >= 2) && (cntRX >= 2))
            {
                GetBoardVersion(h_expIO1);
                return 0;
            }

            DelComHandler(out h_expIO1);
            return -2;
        }

        /// <summary>
        /// Returns the clamping-check input only when fFresa is set; without it the head counts as
        /// parked.
        /// </summary>
        public static bool checkFresaPark()
        { //Lettura fresa e testa su park
            if (fFresa) return ReadInput(Input2Input((ushort)intInput.inToolCarierClampingCheck));
            else return true;
        }

        /// <summary>
        /// Because &amp;&amp; short-circuits, checkFresaPark, and the input read inside it, runs
        /// only when fSpeedModeAP is set.
        /// </summary>
        public static bool canSpeedMode()
        {
            return (fSpeedModeAP && checkFresaPark() && CoeffAccM56 > 0);
        }

        /// <summary>
        /// True if either speed-mode flag is set; unlike canSpeedMode it checks neither the park
        /// input nor CoeffAccM56.
        /// </summary>
        public static bool SpeedMode()
        {
            return (fSpeedMode || fSpeedModeAP);
        }

        /// <summary>
        /// Returns true only when fFresa is set, fTesta is nonzero and the clamping-check input
        /// reads false. This is the opposite sense from checkFresaPark, and the input is read only
        /// when the first two conditions hold.
        /// </summary>
        public static bool CheckIsFresa()
        {
            if (!(fFresa && fTesta != 0) || ReadInput(Input2Input((ushort)intInput.inToolCarierClampingCheck)))
                return false;
            else return true;
        }

        /// <summary>
        /// Tries inOpenA1004 on every serial port the system lists and stops at the first one that
        /// answers, leaving h_exp open on it. Returns false if none answers.
        /// </summary>
        public static bool SearchA1004()
        {
            string[] ports = System.IO.Ports.SerialPort.GetPortNames();
            int n = 0;

            foreach (string port in ports)
            {
                // Expects names of the form COM<n>: the characters after the first three become
                // the port number passed to inOpenA1004, so "COM7" gives 7.
                n = Int32.Parse(port.Substring(3));
                if (inOpenA1004(n) == 0)
                {
                    return true;
                }
                else
                {
                    Thread.Sleep(200); // Facciamo riposare il controllo seriale che sulle versioni Windows10 va in errore se innestato troppo velocemente
                }

            }
            return false;
        }
        /// <summary>
        /// Same search as SearchA1004, using inOpenA1001, so a success leaves h_expIO1 open.
        /// </summary>
        public static bool SearchA1001()
        {
            string[] ports = System.IO.Ports.SerialPort.GetPortNames();
            int n = 0;

            foreach (string port in ports)
            {
                n = Int32.Parse(port.Substring(3));
                if (inOpenA1001(n) == 0)
                {
                    return true;
                }
                else
                {
                    Thread.Sleep(200); // Facciamo riposare il controllo seriale che sulle versioni Windows10 va in errore se innestato troppo velocemente
                }
            }
            return false;
        }

        /// <summary>
        /// Reads the CurrentBuild string under HKLM Windows NT\CurrentVersion and returns true for
        /// build numbers of 22000 and above.
        /// </summary>
        public static bool IsWindows11()
        {
            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion");
            string ProductName = (string)key.GetValue("CurrentBuild");

            int chk = int.Parse(ProductName);
            return (chk >= 22000);
        }

        /// <summary>
        /// Opens the T1110 CNC board and starts the PLC thread and the TCP server. It first tries
        /// the local TCP service on port 6000: if one answers, only the special path can use it,
        /// and the method returns without touching the board. Return codes: 0 success; -1 CncType
        /// not 100; -2 no traffic; -3 port forcing failed or firmware level too low; -4 TCP present
        /// without special, or handler not added; -5 remote busy; -7 debug mode with no TCP
        /// service.
        /// </summary>
        private static int inOpenCncT1110(int Com, int CncType, int mode, int Debug1, bool special)
        {
            uint cntTX, cntRX, cntCRC, cntTO;
            // Keeps the first character of the current culture's decimal separator in nDecOut;
            // SaveDataGen replaces it with nDecIn, so the saved files do not depend on the system
            // locale.
            CultureInfo cltr = new CultureInfo(CultureInfo.CurrentCulture.Name);  //Serve a ricavare il punto decimale di sistema
            NumberFormatInfo nfi = new NumberFormatInfo();
            nfi = cltr.NumberFormat;
            nDecOut = nfi.NumberDecimalSeparator[0];

            chiudi = false;
            LoadDataGen();
            // DebugMode 1 forces the special path even when the caller passed false.
            if (!special) special = (DebugMode == 1);
            try
            {
                // Connect attempt with a timeout of 50 passed to TcpClientWithTimeout; if it
                // fails, execution continues in the catch below and the board is opened locally.
                client = new Remoto.TCP.TcpClientWithTimeout("127.0.0.1", 6000, 50).Connect();

                if (special)
                {
                    Thread.Sleep(100);
                    DebugConnectLog("in Open CNC 2 (Client TCP Presente)");
                    #region Reset(Non necessario)
                    _fpreset();
                    System.Text.ASCIIEncoding asen = new System.Text.ASCIIEncoding();
                    // Asks the running service whether it is working; the reply is read into
                    // bufferrx and split on ';'.
                    byte[] ba = asen.GetBytes("TXCNC;ISWORK;");
                    clientStream = client.GetStream();
                    clientStream.Write(ba, 0, ba.Length);
                    //Controllo se e libero
                    clientStream.Flush(); DebugConnectLog("in Open CNC 2 (ISWORK?)");
                    int k = clientStream.Read(bufferrx, 0, bufferrx.Length);
                    string ricevuto = asen.GetString(bufferrx, 0, k);
                    string[] ritorno = ricevuto.Split(';');
                    // A reply whose first field is ISWORK carries a process id in its third field.
                    // A nonzero id means the service is busy, so the connection is refused with
                    // -5; an id that does not parse counts as 0.
                    if (ritorno[0] == "ISWORK")
                    { int pid; int.TryParse(ritorno[2], out pid); DebugConnectLog("in Open CNC 2 (ISWORK=" + pid.ToString() + ")");
                        if (pid != 0) { client.Close(); ConnessioneRifiutata = true; System.Windows.Forms.MessageBox.Show("Smarcat Is busy! (" + pid.ToString() + ")"); return -5; }
                    }
                    #endregion Reset
                    // A free service is kept as the active connection, and the method returns
                    // without opening the board.
                    GiaConnesso = true; ConnessioneRifiutata = false; DebugConnectLog("in Open CNC 2 (exit 0)"); return 0; //Va tutto bene
                }
                else { DebugConnectLog("in Open CNC 2.1 (Client TCP- No special) "); return -4; }
            }
            catch {
            // No TCP service is listening: the client is closed and the method goes on to open the
            // serial board.
            DebugConnectLog("in Open CNC 3 (No Client TCP) "); client.Close();
            }

            // In debug mode the local board is not opened when no service is running.
            if (DebugMode == 1)
            {
                System.Windows.Forms.MessageBox.Show("Debug Mode = 1!");
                return -7;
            }
            
            // Only CncType 100 is handled. Any other value counts an attempt, sets chiudi and
            // esci, and returns -1.
            if (CncType != 100)
            {
                contatt++;
                chiudi = true;
                esci = true;
                return -1;
            }
            else
            {
                // Sets the C axis to the W axis, loads the two DLLs from the inDLL_12 folder,
                // reloads the general data and calls inCloseCnc before the board is opened.
                contatt++;
                ASSEC = ASSEW;
                pathDll = APPLICATIONDIR + "\\inDLL_12\\";
                module = LoadInDLL(pathDll);
                module1 = LoadPluginISODLL(pathDll);
                LoadDataGen();
                inCloseCnc();
                esci = false;
                chiudi = false;

                //Prepara i file di Report
                try
                {
                    // Keeps one backup of the report folder: the old _bak copy is deleted, the
                    // current folder is copied to _bak, and the folder is created if missing. Any
                    // error here is only shown in a message box.
                    if (Directory.Exists(REPORTDIR + "_bak"))
                    {
                        Directory.Delete(REPORTDIR + "_bak", true);
                        Thread.Sleep(500);
                    }

                    if (Directory.Exists(REPORTDIR))
                    {
                        copyFile(REPORTDIR, REPORTDIR + "_bak");
                    }

                    if (!Directory.Exists(REPORTDIR)) Directory.CreateDirectory(REPORTDIR);
                }
                catch (Exception ex) { System.Windows.Forms.MessageBox.Show(ex.ToString()); }
                // Opens the six report streams; every failing exit below closes all six again
                // before returning.
                ReportOpenCmd(false);
                ReportOpenInp(false);
                ReportOpenOut(false);
                ReportOpenDbg(false);
                ReportOpenPoint(false);
                ReportOpenTrace(false);

                if (!Directory.Exists(BASETEMPFILE)) Directory.CreateDirectory(BASETEMPFILE);
            }

            #region CNC46
            //////////////////////////////// CNC46 ///////////////////////////////////

            if (Com > -1)
            {
                // The value given to ForceCom is one more than the argument, so Com 0 forces port
                // 1. A negative Com skips forcing, and the handler then uses whatever port is
                // already set.
                Com++;
                ListCmd.Clear();

                ReportCmd("OpenCNC...Inizio", true);
                try
                {
                    ForceCom((short)Com);
                }
                #region Catch
                catch (Exception)
                {
                    chiudi = true;
                    esci = true;
                    ReportCloseCmd();
                    ReportCloseInp();
                    ReportCloseOut();
                    ReportCloseDbg();
                    ReportClosePoint(); ReportCloseTrace();
                    return -3;
                }
                #endregion
            }
            board = beldenoISOClass.TBoardType.BOARDTYPE_T1110;
            // Records the board type in board before the handler is created, so it stays set even
            // if AddComHandler fails.
            if (!AddComHandler(beldenoISOClass.TBoardType.BOARDTYPE_T1110, "T1110", out h1))
            {
                ReportCmd("OpenCNC...Add handler ERROR", true);
                chiudi = true;
                esci = true;
                ReportCloseCmd();
                ReportCloseInp();
                ReportCloseOut();
                ReportCloseDbg();
                ReportClosePoint(); ReportCloseTrace();
                return -4;
            }

            SetStats(h1);
            GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();
            ReportCmd(dbgStr, true);

            tWaitEnd = Environment.TickCount;
            // Same traffic wait as for the A1004 board, but limited to 500 ms.
            do
            {
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            }
            while ((Environment.TickCount - tWaitEnd < 500) && ((cntTX < 2) || (cntRX < 2)));

            // On success the start buffer is taken from m_attesaISO, PVT is turned off, the
            // trajectory start delay is turned on, and the version and serial are read before the
            // firmware check.
            if (CheckComHandler(h1) && (cntTX >= 2) && (cntRX >= 2))
            {
                dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();
                MAX_BUF_START = m_attesaISO;
                SetPVT(h1, false);
                TrajStartDelay(h1, true);
                GetBoardVersion(h1);
                GetBoardSerial(h1);
                // FirmWareVer is expected to hold at least three dot-separated fields, the third
                // of them numeric.
                FirmWareVer = Marshal.PtrToStringAnsi(GetVerSoft(h1));
                FirmWareLevel.Clear();
                FirmWareLevel.Add("04", "03", "001");
                FirmWareLevel.Add("04", "03", "004");
                FirmWareLevel.Add("04", "04", "001");
                FirmWareLevel.Add("04", "05", "001");
                FirmWareLevel.Add("04", "05", "002");
                // A third field of 500 or more marks branch 1 and is reduced by 500: "04.04.512"
                // gives branch 1 and revision 12, while "04.04.001" gives branch 0 and revision 1.
                int branch = 0; int rev04 = 0; //versione firmware 04, caso sia allungato per aggiunta AICNET
                if (!int.TryParse(FirmWareVer.Split('.')[2], out rev04)) rev04 = 0;
                if (rev04 > 499) { branch = 1;
                    rev04 = rev04 - 500;
                }
                // Any exception from the level lookup leaves Livello at 0, which the check below
                // rejects.
                try
                {
                    Livello = FirmWareLevel.GetLivello(FirmWareVer.Split('.')[0], FirmWareVer.Split('.')[1], rev04.ToString());
                }
                catch
                {
                    Livello = 0;
                }
                ReportCmd("OpenCNC...Livello:" + Livello.ToString() + "/"+ branch.ToString()+"-" + FirmWareVer, true);
                // Levels below 2 close the board, ask for a firmware upgrade, close the reports
                // and return -3.
                if (Livello < 2)
                {
                    inCloseCnc();
                    chiudi = true;
                    esci = true;
                    System.Windows.Forms.MessageBox.Show("Error: Upgrade Firmware (Ver 04.04.001 or more)");
                    ReportCmd("OpenCNC...Firmware Old", true);
                    ReportCloseCmd();
                    ReportCloseInp();
                    ReportCloseOut();
                    ReportCloseDbg();
                    ReportClosePoint(); ReportCloseTrace();
                    return -3;
                }
                // Process priority is raised first, plus the background setting when IsWindows11
                // reports build 22000 or later.
                WindowsProcess.SetHightSpeed();

                if (IsWindows11())
                    WindowsProcess.SetHightSpeedBackGround();

                // The PLC loop runs on its own thread below normal priority, so the UI and the
                // serial traffic take precedence over it.
                PLC_Thread = new Thread(ISOtraslate.PLC);
                PLC_Thread.Priority = ThreadPriority.BelowNormal;
                PLC_Thread.Start();

                // Opens this process's own TCP server on port 6000, the port the next start-up's
                // connect attempt will find.
                ServerTCP = new TCP();
                ServerTCP.ConnectTCP(6000);
                return 0;
            }
            else
            {
                // No traffic within 500 ms: the not-connected close path runs, chiudi is set (esci
                // is left unchanged), and -2 is returned.
                inCloseCncNotConnected();
                chiudi = true;
                ReportCmd("OpenCNC...Errore", true);
                ReportCloseCmd();
                ReportCloseInp();
                ReportCloseOut();
                ReportCloseDbg();
                ReportClosePoint(); ReportCloseTrace();
                return -2;
            }
            #endregion CNC46
        }

        /// <summary>
        /// Fills the working load/unload values from their XML values. When exist is true, each XML
        /// value gets its _corre correction added, and most timings are then kept at 1 or more.
        /// </summary>
        internal static void CreaDatiM46(bool exist)
        {
            if (exist)
            {
                // Corrections are simply added: an XML value of 100 with a correction of -5 gives
                // 95.
                QtaCarico = QtaCaricoXML + QtaCarico_corre;
                VelCaricoX = VelCaricoXXML + VelCaricoX_corre;
                VelCaricoC = VelCaricoCXML + VelCaricoC_corre;
                QtaScarico = QtaScaricoXML + QtaScarico_corre;
                QtaDeltaC = QtaDeltaCXML + QtaDeltaC_corre;
                VelScaricoC = VelScaricoCXML + VelScaricoC_corre;
                DeltaQtaCarico = DeltaQtaCaricoXML + DeltaQtaCarico_corre;
                timeOutCiclo = timeOutCicloXML + timeOutCiclo_corre;
                InibitTime = InibitTimeXML + InibitTime_corre; if (InibitTime < 1) InibitTime = 1;
                // Kept between 1 and 20000: for example 19000 plus a correction of 2000 gives
                // 21000, which is cut to 20000.
                TempoDiscesa = TempoDiscesaXML + TempoDiscesa_corre; if (TempoDiscesa > 20000) TempoDiscesa = 20000; if (TempoDiscesa < 1) TempoDiscesa = 1;
                TempoVuotoOn = TempoVuotoOnXML + TempoVuotoOn_corre; if (TempoVuotoOn < 1) TempoVuotoOn = 1;
                TempoVuotoOff = TempoVuotoOffXML + TempoVuotoOff_corre; if (TempoVuotoOff < 1) TempoVuotoOff = 1;
                // The sum is cast to short before the lower bound is checked.
                tM100 = (short)(tM100XML + tM100_corre); if (tM100 < 1) tM100 = 1;
                tM101 = (short)(tM101XML + tM101_corre); if (tM101 < 1) tM101 = 1;
                tM102 = (short)(tM102XML + tM102_corre); if (tM102 < 1) tM102 = 1;
                tM103 = (short)(tM103XML + tM103_corre); if (tM103 < 1) tM103 = 1;
                tM104 = (short)(tM104XML + tM104_corre); if (tM104 < 1) tM104 = 1;
                tM105 = (short)(tM105XML + tM105_corre); if (tM105 < 1) tM105 = 1;
                tM105b = (short)(tM105bXML + tM105b_corre); if (tM105b < 1) tM105b = 1;
                tM106 = (short)(tM106XML + tM106_corre); if (tM106 < 1) tM106 = 1;
                tM107 = (short)(tM107XML + tM107_corre); if (tM107 < 1) tM107 = 1;
                tM110 = (short)(tM110XML + tM110_corre); if (tM110 < 1) tM110 = 1;
                tM111 = (short)(tM111XML + tM111_corre); if (tM111 < 1) tM111 = 1;
                tM200Inv = (short)(tM200InvXML + tM200Inv_corre); if (tM200Inv < 1) tM200Inv = 1;

            }
            else
            {
                // Without corrections the XML values are copied as they are; here only
                // TempoDiscesa is bounded.
                QtaCarico = QtaCaricoXML;
                VelCaricoX = VelCaricoXXML;
                VelCaricoC = VelCaricoCXML;
                QtaScarico = QtaScaricoXML;
                QtaDeltaC = QtaDeltaCXML;
                VelScaricoC = VelScaricoCXML;
                DeltaQtaCarico = DeltaQtaCaricoXML;
                timeOutCiclo = timeOutCicloXML;
                InibitTime = InibitTimeXML;
                TempoDiscesa = TempoDiscesaXML; //Non piu di 20 Sec
                if (TempoDiscesa > 20000) TempoDiscesa = 20000;
                TempoVuotoOn = TempoVuotoOnXML;
                TempoVuotoOff = TempoVuotoOffXML;
                tM100 = tM100XML;
                tM101 = tM101XML;
                tM102 = tM102XML;
                tM103 = tM103XML;
                tM104 = tM104XML;
                tM105 = tM105XML;
                tM105b = tM105bXML;
                tM106 = tM106XML;
                tM107 = tM107XML;
                tM110 = tM110XML;
                tM111 = tM111XML;
                tM200Inv = tM200InvXML;

            }
        }

        /// <summary>
        /// Copies every public property of sorgente into the property of the same name on
        /// destinazione, using reflection. Properties that are missing or read-only on the
        /// destination are skipped, and the two objects may be of different types.
        /// </summary>
        public static void TravasaSezione(object sorgente, object destinazione)
        {
            if (sorgente == null || destinazione == null)
                return;

            PropertyInfo[] ProprietaSor = sorgente.GetType().GetProperties();
            foreach (PropertyInfo Prop in ProprietaSor)
            {
                // Properties are matched by name only; if the types do not fit, SetValue throws
                // and the copy stops there.
                PropertyInfo CorDest = destinazione.GetType().GetProperty(Prop.Name);//restituisce l'elemento di destinazione corrispondente 
                if (CorDest != null && CorDest.CanWrite)
                {
                    var valore = Prop.GetValue(sorgente, null); //Legge il valore della dell'oggetto sorgente
                    CorDest.SetValue(destinazione, valore, null); //Lo scrive nell'elemento di destinazione
                }
            }
        }

        /// <summary>
        /// With mode true, configurazioneBeldeno is replaced by a new Configurazione with a fresh
        /// object in each section before writing, so the file gets default values. With mode false,
        /// the object already in memory is written.
        /// </summary>
        public static void SaveDataGenXml(Boolean mode)
        {
            if (mode)
            {
                configurazioneBeldeno = new LansaTra.Configurazione();
                configurazioneBeldeno.Biarco = new LansaTra.SezBiarco();
                configurazioneBeldeno.Iso = new LansaTra.SezIso();
                configurazioneBeldeno.Lama = new LansaTra.SezLama();
                configurazioneBeldeno.Carico = new LansaTra.SezCarico();
                configurazioneBeldeno.Scarico = new LansaTra.SezScarico();
                configurazioneBeldeno.Tappeto = new LansaTra.SezTappeto();
                configurazioneBeldeno.Debug = new LansaTra.SezDebug();
                configurazioneBeldeno.Tastatore = new LansaTra.SezTastatura();
                configurazioneBeldeno.Fresa = new LansaTra.SezFresa();
                configurazioneBeldeno.Flags = new LansaTra.SezFlags();
                configurazioneBeldeno.Coil = new LansaTra.SezCoil();

            }
            // Both modes write to configuraFileXML.
            configurazioneBeldeno.WriteXML(configuraFileXML);
        }

        /// <summary>
        /// Writes the current values into the INI sections BIARCO, ISO, LAMA, CARICO and SCARICO
        /// through pINI_CONFIGURA, one key per value.
        /// </summary>
        private static void SaveDataGen()
        {
            #region BIARCO
            // Every value goes through ToString and then has the system separator nDecOut replaced
            // by nDecIn. Under a culture that prints 0,5 the comma is replaced by nDecIn; nDecOut
            // is set in inOpenCncT1110.
            pINI_CONFIGURA.WriteFile("BIARCO", "ErroreDistanza", m_dErroreDistanza.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("BIARCO", "SogliaLungMin", m_dSogliaLungMin.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("BIARCO", "DimVision", m_nDimVision.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("BIARCO", "DimBuffer", m_nDimBuffer.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("BIARCO", "SogliaG1", m_dSogliaG1Norm.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("BIARCO", "SogliaG1Box", m_dSogliaG1Box.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("BIARCO", "CoefficienteAcc", m_dRapp.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("BIARCO", "AngoloMax", m_Angolo.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("BIARCO", "AngoloMin", m_AngoloMin.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("BIARCO", "FeedRed", m_FeedRed.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("BIARCO", "AccRed", m_AccRed.ToString().Replace(nDecOut, nDecIn));

            #endregion BIARCO

            #region ISO

            pINI_CONFIGURA.WriteFile("ISO", "RaggioMin", m_RaggioMin.ToString().Replace(nDecOut, nDecIn));      //configurazioneBeldeno.Iso
            pINI_CONFIGURA.WriteFile("ISO", "RaggioMaxCorre", m_RaggioMaxCorre.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("ISO", "RaggioMinLimite", m_RaggioMinLimite.ToString().Replace(nDecOut, nDecIn));     //ID=900
            pINI_CONFIGURA.WriteFile("ISO", "RaggioMax", m_RaggioMax.ToString().Replace(nDecOut, nDecIn));          //ID=901
            pINI_CONFIGURA.WriteFile("ISO", "LimiteFeedMin", m_FeedMin.ToString().Replace(nDecOut, nDecIn));             //ID=902
            pINI_CONFIGURA.WriteFile("ISO", "LimiteG1acc", m_G1Limit.ToString().Replace(nDecOut, nDecIn));            //ID=903
            pINI_CONFIGURA.WriteFile("ISO", "LimiteG0acc", m_G0Limit.ToString().Replace(nDecOut, nDecIn));            //ID=904
            pINI_CONFIGURA.WriteFile("ISO", "Attesa Istruzioni", m_attesaISO.ToString().Replace(nDecOut, nDecIn));      //ID=930
            pINI_CONFIGURA.WriteFile("ISO", "KVelG2G3", KVelG2G3.ToString().Replace(nDecOut, nDecIn));         //ID=931
            pINI_CONFIGURA.WriteFile("ISO", "KVelG2G3Norm", KVelG2G3Norm.ToString().Replace(nDecOut, nDecIn));         //ID=931
            #endregion ISO

            #region LAMA

            pINI_CONFIGURA.WriteFile("LAMA", "OffsetL", OffsetL.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("LAMA", "OffsetT", OffsetT.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("LAMA", "Correzione Inversione X", OffsetX.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("LAMA", "Correzione Inversione Y", OffsetY.ToString().Replace(nDecOut, nDecIn));

            #endregion LAMA

            #region CARICO

            // The CARICO keys store the working values, which after CreaDatiM46 may include the
            // _corre corrections, not the raw XML values.
            pINI_CONFIGURA.WriteFile("CARICO", "Quota Carico", QtaCarico.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Quota Rilascio", QtaScarico.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Quota Tappeto", QtaDeltaC.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Inerzia Sensore", InibitTime.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo Discesa", TempoDiscesa.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo Vuoto ON", TempoVuotoOn.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo Vuoto OFF", TempoVuotoOff.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "TimeOut Ciclo", timeOutCiclo.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Avanzamento X", VelCaricoX.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Avanzamento C", VelCaricoC.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo prelievo alto", tM100.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo prelievo basso", tM101.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo basculante riposo", tM102.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo basculante lavoro", tM103.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo off venturi vuoto", tM104.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo on venturi vuoto", tM105.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo off venturi soffio", tM106.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo on venturi soffio", tM107.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo off soffio", tM110.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "Tempo on soffio", tM111.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("CARICO", "ExtraTempo Inversione", tM200Inv.ToString().Replace(nDecOut, nDecIn));

            #endregion CARICO

            #region SCARICO

            // The SCARICO section writes two keys: the belt length and the key "Avanzamento C".
            pINI_CONFIGURA.WriteFile("SCARICO", "Lunghezza Tappeto", LunghTappeto.ToString().Replace(nDecOut, nDecIn));
            pINI_CONFIGURA.WriteFile("SCARICO", "Avanzamento C", VelCaricoC.ToString().Replace(nDecOut, nDecIn));

            #endregion SCARICO
        }


    }
}
