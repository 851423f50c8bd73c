/*
 * Opens and configures a connection to a motion-control board, then starts the threads and
 * services that drive it. A local TCP path is tried first when special is set or DebugMode is 1:
 * it asks a listener on loopback port 6000 whether it is busy and returns without touching
 * hardware. Otherwise the board path runs in a fixed order: native exports are bound, reports are
 * rotated, a communication handler is added and its packet counters are checked, firmware level is
 * verified, and the machine variant is configured from PLC bits and INI values. All results go
 * into the class's static state (h1, chiudi, esci, axis arrays, flags), which the PLC thread
 * started near the end depends on.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Text;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Threading;
using System.Net;
using System.Net.Sockets;
using System.Linq;
using Microsoft.VisualBasic;


namespace dorvoNix
{
    public partial class beldenoISOClass
    {

        /// <summary>
        /// Each failing step returns its own code: -5 when the local listener reports busy, -7 when
        /// DebugMode is 1 and no local listener answered, -1 for a board type other than 102, -20
        /// when the library does not load, -210 to -2114 for a missing export, -3 for a COM failure
        /// or a firmware level below 2, -4 when the handler cannot be added, and -2 when no traffic
        /// is seen. Success returns 0.
        /// </summary>
        private static unsafe int inOpenCncEI400Originale(int Com, int CncType, int mode, int Debug1, bool special)
        {
            // cntTX and cntRX are only meaningful after GetStats fills them as out parameters.
            uint cntTX, cntRX, card_status0 = 0, card_status1 = 0;
            uint cntTO = 0, cntCRC = 0;

            // Only the first character of the current culture's decimal separator is kept in
            // nDecOut. Every INI number below has nDecIn replaced by nDecOut before parsing. For
            // example, if nDecIn is '.', "1.5" becomes "1,5" on a comma culture and still parses
            // as 1.5.
            System.Globalization.CultureInfo myCI = new System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name);
            System.Globalization.NumberFormatInfo myNum = new System.Globalization.NumberFormatInfo();
            myNum = myCI.NumberFormat;
            nDecOut = myNum.NumberDecimalSeparator[0];

            // The handle starts as zero here and receives a real value only when AddComHandler
            // succeeds.
            chiudi = false;
            h1 = new IntPtr();

            LoadDataGen();

            DebugConnectLog("**** NEW CONNECTION EI400 ****");
            DebugConnectLog("in Open CNC 1 (post LoadData) / Special:" + special.ToString());


            // A caller passing false still takes the local TCP path when DebugMode is 1. A caller
            // passing true keeps it regardless of DebugMode.
            if (special == false) special = (DebugMode == 1);

            //******************************************************************************
            //          CONNESSIONE FITTIZZIA
            //******************************************************************************
            if (special)
            {
                // The local path sends "TXCNC;ISWORK;", makes a single Read into bufferrx and
                // splits the reply on ';'. If the reply is "ISWORK;x;3", whyBusy is 3, the call is
                // refused and -5 is returned. If it is "ISWORK;x;0" or any other first field, the
                // connection counts as made and 0 is returned. A reply with fewer than three
                // fields throws inside the try, so it behaves like a missing listener.
                try
                {
                    client = new TcpClient();
                    client.Connect(IPAddress.Parse("127.0.0.1"), 6000);
                    Thread.Sleep(100);
                    DebugConnectLog("in Open CNC 2 (Client TCP Presente)");
                    _fpreset();
                    ASCIIEncoding encoder = new ASCIIEncoding();
                    byte[] buffer = encoder.GetBytes("TXCNC;ISWORK;");
                    clientStream = client.GetStream();
                    clientStream.Write(buffer, 0, buffer.Length);
                    clientStream.Flush();
                    // Only the bytes returned by this one Read are decoded, so the split sees only
                    // that first chunk of the reply.
                    int readCount = clientStream.Read(bufferrx, 0, bufferrx.Length);
                    string str = encoder.GetString(bufferrx, 0, readCount);
                    string[] strspl = str.Split(';');
                    // A third field that does not parse gives whyBusy 0, which is treated as not
                    // busy.
                    if (strspl[0] == "ISWORK")
                    {
                        int.TryParse(strspl[2], out int whyBusy);
                        if (whyBusy != 0)
                        {
                            client.Close();
                            ConnessioneRifiutata = true;
                            MessageBox.Show("Smarcat Is busy! (" + whyBusy.ToString() + ")");
                            return -5;
                        }
                    }
                    // GiaConnesso is set only on this local path; the board path below does not
                    // touch it.
                    GiaConnesso = true;
                    ConnessioneRifiutata = false;
                    return 0;
                }
                catch
                {
                    // When the local connection fails, execution falls through to the board path.
                    // With DebugMode 1 that path stops at once with -7.
                    DebugConnectLog("in Open CNC 3 (No Client TCP) ");
                    client.Close();
                }
            }

            //******************************************************************************
            //        CONNESSIONE CON LA SCHEDA FISICA
            //******************************************************************************
            ConnessioneRifiutata = false;

            // DebugMode 1 never reaches the hardware: only the local listener could have satisfied
            // it.
            if (DebugMode == 1)
            {
                MessageBox.Show("Debug Mode = 1!");
                return -7;
            }

            DebugConnectLog("in Open CNC 4 Scheda: " + CncType.ToString());

            // contatt is incremented before the type check, so rejected board types are counted
            // too.
            contatt += 1;

            // Only board type 102 is accepted. chiudi and esci are both raised before leaving with
            // -1.
            if (CncType != 102)
            {
                chiudi = true;
                esci = true;
                DebugConnectLog("in Open CNC 5 (Scheda non corretta connessione rifiutata) ");
                return (-1);
            }

            // Load dynamically
            module = LoadLibrary("PlugIn_IP.dll");
            // A zero module handle means the library could not be loaded, so no export can be
            // resolved.
            if (module == IntPtr.Zero) return (-20);

            // Get address of the dynamic function
            IntPtr SetOverrideScalePtr = GetProcAddress(module, "SetOverrideScale");
            // Each export is looked up by name and wrapped in a typed delegate; the first missing
            // name returns its own code. Delegates bound before that failure stay assigned, and
            // the module stays loaded.
            if (SetOverrideScalePtr == IntPtr.Zero) return (-210);
            SetOverrideScale = (SetOverrideScaleDelegate)Marshal.GetDelegateForFunctionPointer(SetOverrideScalePtr, typeof(SetOverrideScaleDelegate));
            IntPtr GetOverrideScalePtr = GetProcAddress(module, "GetOverrideScale");
            if (GetOverrideScalePtr == IntPtr.Zero) return (-211);
            GetOverrideScale = (GetOverrideScaleDelegate)Marshal.GetDelegateForFunctionPointer(GetOverrideScalePtr, typeof(GetOverrideScaleDelegate));
            IntPtr SetAxisPhyPtr = GetProcAddress(module, "SetAxisPhy");
            if (SetAxisPhyPtr == IntPtr.Zero) return (-212);
            SetAxisPhy = (SetAxisPhyDelegate)Marshal.GetDelegateForFunctionPointer(SetAxisPhyPtr, typeof(SetAxisPhyDelegate));
            IntPtr SetAxisIntPtr = GetProcAddress(module, "SetAxisInt");
            if (SetAxisIntPtr == IntPtr.Zero) return (-213);
            SetAxisInt = (SetAxisIntDelegate)Marshal.GetDelegateForFunctionPointer(SetAxisIntPtr, typeof(SetAxisIntDelegate));

            IntPtr SetAxisOffsetPtr = GetProcAddress(module, "SetAxisOffset");
            if (SetAxisOffsetPtr == IntPtr.Zero) return (-214);
            SetAxisOffset = (SetAxisOffsetDelegate)Marshal.GetDelegateForFunctionPointer(SetAxisOffsetPtr, typeof(SetAxisOffsetDelegate));
            IntPtr GetAxisOffsetPtr = GetProcAddress(module, "GetAxisOffset");
            if (GetAxisOffsetPtr == IntPtr.Zero) return (-215);
            GetAxisOffset = (GetAxisOffsetDelegate)Marshal.GetDelegateForFunctionPointer(GetAxisOffsetPtr, typeof(GetAxisOffsetDelegate));

            IntPtr ResetUserMemoryPtr = GetProcAddress(module, "ResetUserMemory");
            if (ResetUserMemoryPtr == IntPtr.Zero) return (-216);
            ResetUserMemory = (ResetUserMemoryDelegate)Marshal.GetDelegateForFunctionPointer(ResetUserMemoryPtr, typeof(ResetUserMemoryDelegate));
            IntPtr PLCSetMemPtr = GetProcAddress(module, "SetPLCMem");
            if (PLCSetMemPtr == IntPtr.Zero) return (-218);
            PLCSetMem = (PLCSetMemDelegate)Marshal.GetDelegateForFunctionPointer(PLCSetMemPtr, typeof(PLCSetMemDelegate));
            IntPtr PLCGetMemPtr = GetProcAddress(module, "GetPLCMem");
            if (PLCGetMemPtr == IntPtr.Zero) return (-219);
            PLCGetMem = (PLCGetMemDelegate)Marshal.GetDelegateForFunctionPointer(PLCGetMemPtr, typeof(PLCGetMemDelegate));
            IntPtr PLCGetBitPtr = GetProcAddress(module, "GetPLCBit");
            if (PLCGetBitPtr == IntPtr.Zero) return (-2110);
            PLCGetBit = (PLCGetBitDelegate)Marshal.GetDelegateForFunctionPointer(PLCGetBitPtr, typeof(PLCGetBitDelegate));
            IntPtr PLCSetBitPtr = GetProcAddress(module, "SetPLCBit");
            if (PLCSetBitPtr == IntPtr.Zero) return (-2111);
            PLCSetBit = (PLCSetBitDelegate)Marshal.GetDelegateForFunctionPointer(PLCSetBitPtr, typeof(PLCSetBitDelegate));
            IntPtr PLCResetBitPtr = GetProcAddress(module, "ResetPLCBit");
            if (PLCResetBitPtr == IntPtr.Zero) return (-2112);
            PLCResetBit = (PLCResetBitDelegate)Marshal.GetDelegateForFunctionPointer(PLCResetBitPtr, typeof(PLCResetBitDelegate));
            IntPtr PLCNotBitPtr = GetProcAddress(module, "NotPLCBit");
            if (PLCNotBitPtr == IntPtr.Zero) return (-2113);
            PLCNotBit = (PLCNotBitDelegate)Marshal.GetDelegateForFunctionPointer(PLCNotBitPtr, typeof(PLCNotBitDelegate));

            IntPtr GetFeedPtr = GetProcAddress(module, "GetFeed");
            if (GetFeedPtr == IntPtr.Zero) return (-2114);
            GetFeed = (GetFeedDelegate)Marshal.GetDelegateForFunctionPointer(GetFeedPtr, typeof(GetFeedDelegate));

            DebugConnectLog("in Open CNC 6 (Caricamento DLL dinamico OK) ");

            // Configuration is loaded a second time, and inCloseCnc runs before a new handler is
            // added. esci and chiudi are cleared after that call, so the session starts with both
            // false.
            LoadDataGen();
            inCloseCnc();

            esci = false;
            chiudi = false;

            DebugConnectLog("in Open CNC 7 (Reset Report DIR) ");
            // Report folder rotation: an old "_bak" folder is deleted recursively and the code
            // pauses 500 ms, then the current folder is copied to "_bak" and created if it is
            // absent. Any exception is only shown in a message box; the connection attempt
            // continues.
            try
            {
                if (Directory.Exists(REPORTDIR + "_bak"))
                {
                    Directory.Delete(REPORTDIR + "_bak", true);
                    Thread.Sleep(500);
                }

                if (Directory.Exists(REPORTDIR)) { copyFile(REPORTDIR, REPORTDIR + "_bak"); }
                if (!Directory.Exists(REPORTDIR)) Directory.CreateDirectory(REPORTDIR);
            }
            catch (Exception exrpt)
            {
                MessageBox.Show(exrpt.ToString());
            }

            // All six report streams are opened here, and every failure exit below closes the same
            // six.
            ReportOpenCmd(false);
            ReportOpenInp(false);
            ReportOpenOut(false);
            ReportOpenDbg(false);
            ReportOpenPoint(false);
            ReportOpenTrace(false);

            if (!Directory.Exists(BASETEMPFILE)) Directory.CreateDirectory(BASETEMPFILE);

            // A negative Com skips port forcing. Otherwise the value is increased by one before
            // ForceCom, so Com 0 is passed as 1.
            if (Com > -1)
            {
                Com = Com + 1;

                ListCmd.Clear();

                ReportCmd("OpenCNC...Inizio", true);

                // If ForceCom throws, the session is marked for closing, all reports are closed
                // and -3 is returned.
                try
                {
                    ForceCom((short)Com);
                }
                catch (Exception ex)
                {
                    string problem = ex.ToString();
                    chiudi = true;
                    esci = true;

                    ReportCloseCmd();
                    ReportCloseInp();
                    ReportCloseOut();
                    ReportCloseDbg();
                    ReportClosePoint();
                    ReportCloseTrace();

                    return (-3);
                }
            }

            // board is set to the six-axis value on every board path. That makes the extra-axis
            // VMax reads further down always run.
            board = TBoardType.BOARDTYPE_T1100_6_EXT_IP;
            _subBoard = TBoardType.BOARDTYPE_EI0400_EXT_IP;
            DebugConnectLog("in Open CNC 8 (Tentativo connessione: EI400) ");

            // AddComHandler supplies h1. If it fails, reports are closed and -4 is returned before
            // any board call uses the handle.
            if (!AddComHandler(TBoardType.BOARDTYPE_EI0400_EXT_IP, "T1006", out h1))
            {
                ReportCmd("OpenCNC...Add handler ERROR", true);

                chiudi = true;
                esci = true;
                ReportCloseCmd();
                ReportCloseInp();
                ReportCloseOut();
                ReportCloseDbg();
                ReportClosePoint();
                ReportCloseTrace();

                DebugConnectLog("in Open CNC 9 (Errore Handler connessione rifiutata) ");

                return (-4);
            }

            // SetStats is called on the new handle before the counters are first read, and that
            // first reading is logged as a CONNECT line.
            SetStats(h1);

            GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();
            ReportCmd(dbgStr, true);

            // This loop busy-polls for up to 3000 ms, measured as a TickCount difference, until
            // both counters reach 2. For example, counters of 2 and 2 at 1200 ms end the loop
            // early. If cntRX stays at 1, the loop exits at 3000 ms and the check below fails with
            // -2.
            tWaitEnd = Environment.TickCount;
            do
            {
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            } while ((Environment.TickCount - tWaitEnd) < 3000 && (cntTX < 2 || cntRX < 2));

            // Success needs a valid handler and at least two packets sent and two received.
            if (CheckComHandler(h1) && cntTX >= 2 && cntRX >= 2)
            {
                DebugConnectLog("in Open CNC 10 (Connessione stabilita) ");

                dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();

                // MAX_BUF_START is copied from m_attesaISO before any trajectory setting is sent.
                MAX_BUF_START = m_attesaISO;
                SetPVT(h1, false);
                TrajStartDelay(h1, true);

                GetBoardVersion(h1);
                GetBoardSerial(h1);

                // Work is switched off while the board is configured and switched back on near the
                // end, after the error resets.
                SetWork(h1, false);

                // 40 bytes at address 4400 fill the 20-char buffer exactly, because each char is
                // two bytes. The array is pinned while the native call writes into it. The text
                // stops at the first zero char and stays empty if the read fails.
                char[] ch = new char[20];
                int add1 = 4400;
                String s = "";
                int naddr;
                fixed (char* pCh = ch)
                {
                    if (GetDataMem(h1, pCh, add1, 40))
                    {
                        StringBuilder sb = new StringBuilder();

                        for (int i = 0; i < 20; ++i)
                            if (ch[i] != 0)
                                sb.Append(ch[i]);
                            else
                                break;
                        s = sb.ToString();
                    }
                }

                // The version summary combines the assembly version, the native version strings
                // and the text just read. It is written to the command report only.
                Versioni = "\ndorvoNix\t: " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() +
                           "\ninDLL\t: " + Marshal.PtrToStringAnsi(GetVerDLL()) +
                           "\nPlugIn_BIARC\t: " + Marshal.PtrToStringAnsi(InterIso.BIARC_GetVer()) +
                           "\nFirmware\t: " + Marshal.PtrToStringAnsi(GetVerSoft(h1)) +
                           "\nKernel\t: " + Marshal.PtrToStringAnsi(GetVerKernel(h1)) +
                           "\nSystem\t: " + Marshal.PtrToStringAnsi(GetVerSysLib(h1)) +
                           "\nMotion\t: " + Marshal.PtrToStringAnsi(GetVerMotLib(h1)) +
                           "\nSerial\t: " + Marshal.PtrToStringAnsi(GetSerialNumber(h1)) +
                           "\nDati\t: " + s;
                ReportCmd("Versione:" + Versioni + "\n", false);

                // The firmware string is split on '.' and matched against the twelve triples
                // registered below. GetLivello decides how a version maps to a level.
                FirmWareVer = Marshal.PtrToStringAnsi(GetVerSoft(h1));
                FirmWareLevel.Clear();
                FirmWareLevel.Add("01", "00", "001");
                FirmWareLevel.Add("01", "01", "004");
                FirmWareLevel.Add("02", "06", "001");
                FirmWareLevel.Add("02", "06", "004");
                FirmWareLevel.Add("02", "06", "005");
                FirmWareLevel.Add("02", "06", "006");
                FirmWareLevel.Add("02", "06", "007");
                FirmWareLevel.Add("02", "07", "000");
                FirmWareLevel.Add("02", "07", "008");
                FirmWareLevel.Add("02", "07", "010");
                FirmWareLevel.Add("02", "07", "011");
                FirmWareLevel.Add("02", "07", "015");
                // cntsplt counts the dot-separated parts. One part gives level 0. Two parts make
                // index [2] throw, and the catch also gives 0. "02.07.010" is passed on as "02",
                // "07" and "010".
                var irmwsplt = FirmWareVer.Split('.');
                var cntsplt = (from q in irmwsplt select q).Count();

                int card0, card1;
                card0 = (int)card_status0;
                card1 = (int)card_status1;

                if (cntsplt > 1)
                {
                    try
                    {
                        Livello = FirmWareLevel.GetLivello(FirmWareVer.Split('.')[0], FirmWareVer.Split('.')[1], FirmWareVer.Split('.')[2]);
                    }
                    catch
                    {
                        Livello = 0;
                    }
                }
                else
                {
                    Livello = 0;
                }

                // The native library's level comes from two registered triples. A version string
                // that cannot be split into three parts gives LivelloDll 0.
                InDLL_Level.Clear();
                InDLL_Level.Add("01", "00", "001");                                     // Versione 1.00.001  e successive
                InDLL_Level.Add("09", "10", "000");                                     // Versione 9.10.000  e successive

                InDllVer = Marshal.PtrToStringAnsi(GetVerDLL());
                try
                {
                    LivelloDll = InDLL_Level.GetLivello(InDllVer.Split('.')[0], InDllVer.Split('.')[1], InDllVer.Split('.')[2]);
                }
                catch
                {
                    LivelloDll = 0;
                }

                ReportCmd("OpenCNC...Livello:" + Livello.ToString() + "/" + card0.ToString() + "-" + FirmWareVer, true);
                // il firmware deve essere maggiore della versione 04.04.001 o successive
                if (Livello < 2)
                {
                    inCloseCnc();
                    chiudi = true;
                    esci = true;
                    MessageBox.Show("Error: Upgrade Firmware (Ver 04.04.001 or more)");
                    ReportCmd("OpenCNC...Firmware Old", true);
                    ReportCloseCmd();
                    ReportCloseInp();
                    ReportCloseOut();
                    ReportCloseDbg();
                    ReportClosePoint();
                    ReportCloseTrace();
                    return (-3);
                }
                DebugConnectLog("in Open CNC 11 (Lettura dati: EI400) ");

                // Board data is read from the application folder before the interpolator is
                // initialised from the m_ parameters.
                DataReceve(APPLICATIONDIR);

                DebugConnectLog("in Open CNC 12 (Fine Lettura dati: EI400) ");

                if (ushort.TryParse(pINI_CONFIG.ReadKey("GENERALI", "Decimals"), out PRECISION) == false) PRECISION = 3;
                PRECISION = 3;
                // PRECISION is passed to the interpolator, becomes the format string fDEC ("F3"
                // for 3), and is sent to the board through SetDecimals.
                InterIso.BIARC_Init(m_dErroreDistanza,
                                    m_dSogliaLungMin,
                                    m_dSogliaG1Norm,
                                    m_nDimVision,
                                    m_nDimBuffer,
                                    PRECISION);
                InterIso.BIARC_SetAngle(m_AngoloMin);
                // The interpolator receives lastVel as it stands here; lastVel is zeroed only
                // further down.
                InterIso.BIARC_SetVeloc(lastVel);
                // The acceleration for interpolator axis index 0, 1 or 2 is read from sections
                // "PARAM A1" to "PARAM A3". A missing key or an unparsable value throws out of
                // this method.
                InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc").Replace(nDecIn, nDecOut)), 0);
                InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A2", "Acc").Replace(nDecIn, nDecOut)), 1);
                InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A3", "Acc").Replace(nDecIn, nDecOut)), 2);
                fDEC = "F" + PRECISION.ToString("0");
                SetDecimals(h1, PRECISION);
                #region mask i/o



                // The three variant bits are read through the bound PLCGetBit delegate, with each
                // bool starting false. They are tested in priority order: SISTEMA, then FRESA,
                // then GEMINUS, then the default set-up.
                bool bSistema = false;
                PLCGetBit(h1, (int)Bit2Bit(plcBit.B_SISTEMA), &bSistema);
                bool bFresa = false;
                PLCGetBit(h1, (int)Bit2Bit(plcBit.B_FRESA), &bFresa);
                bool bGeminus = false;
                PLCGetBit(h1, (int)Bit2Bit(plcBit.B_GEMINUS), &bGeminus);

                #region Sistema

                // SISTEMA masks off inputs 1 to 15, keeping 0, plus input 19, and all outputs 0 to
                // 15. It loads two probe tables and resets one mapped output. The "- 1" turns each
                // mapped number into the index the mask calls take.
                if (bSistema)
                {
                    ReportCmd("OpenCNC...SISTEMA Add ", true);

                    // ASSEC here still holds the value it had before the axis indices are
                    // reassigned below.
                    if (TipoTappeto == 0)
                        PresetA(h1, (ushort)ASSEC, 0);

                    bool ok;
                    for (ushort n = 0; n < 16; n++)
                    {
                        if (n != 0)
                            ok = SetInputMask(h1, n, false);
                    }
                    ok = SetInputMask(h1, 19, false);

                    for (ushort n = 0; n < 16; n++)
                    {
                        ok = SetOutputMask(h1, n, false);
                    }

                    ok = SetTastTab(h1, 0, ProbeDat.senso_on, (float)ProbeDat.vel_on, ProbeDat.senso_off, (float)ProbeDat.vel_off, (int)ProbeDat.inp, (int)ProbeDat.mask);
                    ok = SetTastTab(h1, 1, 0, 2, 0, 1, 1009, 0);

                    fSistema = true;
                    fFresa = false;
                    fGeminus = false;

                    ResetOut((byte)(Output2Output(41) - 1));
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    SetOscFilter(0.001f, ASSEX);
                    SetOscFilter(0.001f, ASSEY);

                    ReportCmd("OpenCNC...SISTEMA  OK", true);
                }
                else if (bFresa)
                {
                    ReportCmd("OpenCNC...FRESA Add ", true);

                    bool ok;
                    for (ushort n = 0; n < 16; n++)
                    {
                        if (n != 0)
                            ok = SetInputMask(h1, n, false);
                    }
                    for (ushort n = 0; n < 16; n++)
                    {
                        if (n != 12)
                            ok = SetOutputMask(h1, n, false);
                    }

                    ok = SetTastTab(h1, 0, ProbeDat.senso_on, (float)ProbeDat.vel_on, ProbeDat.senso_off, (float)ProbeDat.vel_off, (int)ProbeDat.inp, (int)ProbeDat.mask);
                    ok = SetTastTab(h1, 1, 0, (float)ProbeDat.vel_on, 0, (float)ProbeDat.vel_off, 1009, 0);

                    fFresa = true;
                    fSistema = false;
                    fGeminus = false;
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(13) - 1), true);
                    SetInputMask(h1, (ushort)(Input2Input(33) - 1), true);
                    SetOscFilter(0.020f, ASSEX);
                    SetOscFilter(0.020f, ASSEY);

                    ReportCmd("OpenCNC...FRESA  OK", true);
                }
                else if (bGeminus)
                {
                    ReportCmd("OpenCNC...GEMINUS Add ", true);

                    bool ok;
                    for (ushort n = 0; n < 16; n++)
                    {
                        if (n != 7)
                            ok = SetInputMask(h1, n, false);
                    }
                    ok = SetInputMask(h1, 13, true);

                    for (ushort n = 0; n < 16; n++)
                    {
                        if (n != 2 && n != 8)
                            ok = SetOutputMask(h1, n, false);
                    }

                    fFresa = false;
                    fSistema = false;
                    fGeminus = true;
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(13) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(40) - 1), true);
                    SetOscFilter(0.020f, ASSEX);
                    SetOscFilter(0.020f, ASSEY);

                    ReportCmd("OpenCNC...GEMINUS  OK", true);
                }
                else
                {
                    bool ok;
                    for (ushort n = 0; n < 16; n++)
                    {
                        if (n != 7)
                            ok = SetInputMask(h1, n, false);
                    }

                    for (ushort n = 0; n < 16; n++)
                    {
                        if (n != 2)
                            ok = SetOutputMask(h1, n, false);
                    }

                    fSistema = false;
                    fFresa = false;
                    fGeminus = false;
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(13) - 1), true);
                    SetOscFilter(0.001f, ASSEX);
                    SetOscFilter(0.001f, ASSEY);
                }
                #endregion
                #endregion

                // The axis layout depends on the variant: with FRESA, C is 6, V is 4 and U is 5;
                // otherwise C is 4, V is 5 and U is 6. This assignment must come before the loops
                // and lookups that use these indices.
                if (fFresa)
                {
                    ASSEC = 6;
                    ASSEV = 4;
                    ASSEU = 5;
                }
                else
                {
                    ASSEC = 4;
                    ASSEV = 5;
                    ASSEU = 6;
                }

                // The INI section is the axis index plus one. Index 0 reads "PARAM A1", and the
                // loop runs up to ASSEC, which is 6 with FRESA and 4 otherwise.
                for (int i = (int)ASSEX; i <= ASSEC; i++)
                {
                    Enc_imp[i] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A" + (i + 1).ToString(), "Encoder"));
                    Enc_mm[i] = double.Parse(pINI_PARAM.ReadKey("PARAM A" + (i + 1).ToString(), "Sviluppo").Replace(nDecIn, nDecOut));
                }

                Vmax[(int)ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "VMax").Replace(nDecIn, nDecOut));
                Vmax[(int)ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "VMax").Replace(nDecIn, nDecOut));
                Vmax[(int)ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "VMax").Replace(nDecIn, nDecOut));
                Vmax[(int)ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "VMax").Replace(nDecIn, nDecOut));

                if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                {
                    // The extra axes use the same index-plus-one rule. Without FRESA, ASSEV 5
                    // reads "PARAM A6".
                    Vmax[(int)ASSEV] = double.Parse(pINI_PARAM.ReadKey("PARAM A" + (ASSEV + 1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                    Vmax[(int)ASSEU] = double.Parse(pINI_PARAM.ReadKey("PARAM A" + (ASSEU + 1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                    Vmax[(int)ASSEC] = double.Parse(pINI_PARAM.ReadKey("PARAM A" + (ASSEC + 1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                }

                // Zero, minimum and maximum positions are read only for the four main axes, from
                // sections A1 to A4.
                Qzero[(int)ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "QZero").Replace(nDecIn, nDecOut));
                Qzero[(int)ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "QZero").Replace(nDecIn, nDecOut));
                Qzero[(int)ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "QZero").Replace(nDecIn, nDecOut));
                Qzero[(int)ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "QZero").Replace(nDecIn, nDecOut));

                Qmin[(int)ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "QMin").Replace(nDecIn, nDecOut));
                Qmin[(int)ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "QMin").Replace(nDecIn, nDecOut));
                Qmin[(int)ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "QMin").Replace(nDecIn, nDecOut));
                Qmin[(int)ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "QMin").Replace(nDecIn, nDecOut));

                Qmax[(int)ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "Qmax").Replace(nDecIn, nDecOut));
                Qmax[(int)ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "Qmax").Replace(nDecIn, nDecOut));
                Qmax[(int)ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "Qmax").Replace(nDecIn, nDecOut));
                Qmax[(int)ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "Qmax").Replace(nDecIn, nDecOut));

                Kpx = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "KP").Replace(nDecIn, nDecOut));
                Kpy = float.Parse(pINI_PARAM.ReadKey("PARAM A2", "KP").Replace(nDecIn, nDecOut));

                // Only slot 0 of the override ADC range is loaded.
                OvrAdcMin[0] = UInt16.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMin0"));
                OvrAdcMax[0] = UInt16.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMax0"));

                lastVel = 0;

                XYacc = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc").Replace(nDecIn, nDecOut));
                XYdec = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Dec").Replace(nDecIn, nDecOut));

                // The override scale is set to 0 through the delegate bound from the plug-in
                // library.
                SetOverrideScale(h1, 0.0f);

                // The four main axes get calibration stop 0, with engage and release times of 5.
                // Extra axes are handled only in the later variant-specific calls.
                SetACalibrationStop(h1, (int)ASSEX, 0);
                SetACalibrationStop(h1, (int)ASSEY, 0);
                SetACalibrationStop(h1, (int)ASSEZ, 0);
                SetACalibrationStop(h1, (int)ASSEW, 0);

                SetACalibrationTimeImpegno(h1, (int)ASSEX, 5);
                SetACalibrationTimeRilascio(h1, (int)ASSEX, 5);
                SetACalibrationTimeImpegno(h1, (int)ASSEY, 5);
                SetACalibrationTimeRilascio(h1, (int)ASSEY, 5);
                SetACalibrationTimeImpegno(h1, (int)ASSEZ, 5);
                SetACalibrationTimeRilascio(h1, (int)ASSEZ, 5);
                SetACalibrationTimeImpegno(h1, (int)ASSEW, 5);
                SetACalibrationTimeRilascio(h1, (int)ASSEW, 5);


                fTesta = 0;
                SetWork(h1, false);

                // The same six-letter axis order is declared for the physical and the interpolated
                // axes.
                SetAxisPhy(h1, "XYZWVU");
                SetAxisInt(h1, "XYZWVU");

                fStartUp = true;
                SetGioco(OffsetX, OffsetY);

                SetTimeTastatura(configurazioneBeldeno.Tastatore.TempoImpegnoMicro);

                // Option 2 is chosen when an OVRHW.TXT file exists in the application folder;
                // otherwise option 1.
                if (System.IO.File.Exists(APPLICATIONDIR + "\\OVRHW.TXT"))
                    SetOptions(2);
                else
                    SetOptions(1);




                // X and Y get 1 as their third calibration argument, Z and W get 0. Extra axes are
                // set only after the ISO list reset below.
                SetACalibrationParam(h1, ASSEX, 0, 1, -1, 0);
                SetACalibrationParam(h1, ASSEY, 0, 1, -1, 0);
                SetACalibrationParam(h1, ASSEZ, 0, 0, -1, 0);
                SetACalibrationParam(h1, ASSEW, 0, 0, -1, 0);

                InitEra();
                SetDebug(104);


                // Leftover profile output and run files from a previous session are deleted from
                // the report folder.
                if (System.IO.File.Exists(REPORTDIR + "\\inPrfOut.iso")) System.IO.File.Delete(REPORTDIR + "\\inPrfOut.iso");
                if (System.IO.File.Exists(REPORTDIR + "\\inPrfRun.csv")) System.IO.File.Delete(REPORTDIR + "\\inPrfRun.csv");
                if (System.IO.File.Exists(REPORTDIR + "\\inPrfOutPost.iso")) System.IO.File.Delete(REPORTDIR + "\\inPrfOutPost.iso");

                ReportCmd("OpenCNC...Fine", true);

                logTime.Start();

                fForceWrite = true;

                // Command list, ISO list and interpolator are cleared, all motion is stopped and
                // the motion flags are reset, so no queued work carries over.
                ListCmd.Clear();

                ResetIsoList(h1);
                InterIso.BIARC_Reset();
                StopAll(h1);

                SetWork(h1, false);
                fFigura = false;
                fTrajRun = false;
                fWaitEnd = false;

                _fpreset();
                esci = false;
                chiudi = false;

                // The ISO list is reset again after the floating-point reset and the flag
                // clearing, and only then is the override resumed.
                ResetIsoList(h1);
                ResumeOverride(h1);
                if (fSistema)
                {
                    SetACalibrationParam(h1, ASSEC, 0, 0, -1, 0);
                }
                if (fFresa)
                {
                    SetACalibrationParam(h1, ASSEU, 0, 0, -1, 0);
                    SetACalibrationParam(h1, ASSEV, 0, 0, -1, 0);
                }

                // The serial number is read as 4 bytes from address 2400 into an int and names
                // both statistics files. A serial of 12345 gives BASESTATISTICFILECSV +
                // "12345.csv"; a failed read uses "xxxxxxxx".
                naddr = 2400;
                int nSerial = 0;
                if (GetDataMem(h1, &nSerial, naddr, 4))
                {
                    STATISTICFILECSV = BASESTATISTICFILECSV + nSerial.ToString() + ".csv";
                    STATISTICFILECSVSINGLE = BASESTATISTICFILECSVSINGLE + nSerial.ToString() + ".csv";
                }
                else
                {
                    STATISTICFILECSV = BASESTATISTICFILECSV + "xxxxxxxx.csv";
                    STATISTICFILECSVSINGLE = BASESTATISTICFILECSVSINGLE + "xxxxxxxx.csv";
                }

                // The file names must be set before the statistics lists are loaded, because the
                // list loaders receive them as arguments.
                LoadStat();
                LoadListStat(STATISTICFILECSV);
                LoadListStatSingle(STATISTICFILECSVSINGLE);

                WindowsProcess.SetHightSpeed();
                if (IsWindows11()) WindowsProcess.SetHightSpeedBackGround();

                // The PLC thread starts only after every variant flag and axis index is final. It
                // runs at Highest priority for any special variant and at BelowNormal otherwise.
                PLC_Thread = new Thread(ISOtraslate.PLC);
                if (fSistema || fFresa || fGeminus) PLC_Thread.Priority = ThreadPriority.Highest;
                else PLC_Thread.Priority = ThreadPriority.BelowNormal;
                PLC_Thread.Start();

                SetEmergencyLatch(h1, -1);

                // && stops at the first failing main axis, so later main axes are not reset
                // either. Extra-axis errors are cleared only when all four main resets succeed.
                if (ResetAError(h1, (int)ASSEX) && ResetAError(h1, (int)ASSEY) && ResetAError(h1, (int)ASSEZ) && ResetAError(h1, (int)ASSEW))
                {
                    if (fSistema)
                    {
                        ResetAError(h1, (int)ASSEC);
                    }
                    else if (fFresa)
                    {
                        ResetAError(h1, (int)ASSEU);
                        ResetAError(h1, (int)ASSEV);
                    }
                }

                // The board's general error is cleared before work is switched back on.
                ResetError(h1);
                SetWork(h1, true);

                // Axes are enabled only when no emergency is active, and each one only if it is
                // not already enabled. SISTEMA adds C; FRESA adds U and V.
                if (!GetEmergency(h1))
                {
                    if (!GetAEnable(h1, (int)ASSEX))
                        SetAEnable(h1, (int)ASSEX, true);

                    if (!GetAEnable(h1, (int)ASSEY))
                        SetAEnable(h1, (int)ASSEY, true);

                    if (!GetAEnable(h1, (int)ASSEZ))
                        SetAEnable(h1, (int)ASSEZ, true);

                    if (!GetAEnable(h1, (int)ASSEW))
                        SetAEnable(h1, (int)ASSEW, true);

                    if (fSistema)
                        if (!GetAEnable(h1, (int)ASSEC))
                            SetAEnable(h1, (int)ASSEC, true);

                    if (fFresa)
                    {
                        if (!GetAEnable(h1, (int)ASSEU))
                            SetAEnable(h1, (int)ASSEU, true);

                        if (!GetAEnable(h1, (int)ASSEV))
                            SetAEnable(h1, (int)ASSEV, true);
                    }
                }

                // The server listens on port 6000, the same port the local path at the top of this
                // method connects to.
                ServerTCP = new Remoto.TCP();
                ServerTCP.ConnectTCP(6000);

                DebugConnectLog("**** END CONNECTION ****");
                return (0);
            }
            else
            {
                // When no traffic was seen the connection is closed, chiudi is raised, the reports
                // are closed and -2 is returned.
                DebugConnectLog("in Open CNC 11 (Connessione non stabilita) ");
                inCloseCnc();
                chiudi = true;
                ReportCmd("OpenCNC...Errore", true);

                ReportCloseCmd();
                ReportCloseInp();
                ReportCloseOut();
                ReportCloseDbg();
                ReportClosePoint();
                ReportCloseTrace();

                return (-2);
            }
        }
    }
}
