/*
 * Opens a session with a motion controller board and leaves it configured and running, returning 0
 * on success and a negative code at the first step that fails. A local TCP probe can report that
 * another instance is busy or satisfy the open on its own. Otherwise the method checks the board
 * type, binds native entry points from a plug-in library and opens the serial handler. It then
 * waits for link traffic and checks the firmware level. After that it reads axis parameters from
 * the INI files and picks one of four I/O layouts from three PLC bits. It finishes by starting the
 * PLC thread, enabling axes and opening the TCP server. The failure paths after the report streams
 * are opened close all six of them, so a later open starts without leftover report state.
 */
using System.Linq;

namespace dorvoNix
{
    public partial class beldenoISOClass
    {
        /// <summary>
        /// Return codes: 0 connected; -5 probe says busy; -7 debug mode; -1 wrong CncType; -20
        /// library not loaded; -210 to -2114 one per missing export; -3 port or firmware failure;
        /// -4 handler not added; -2 no link traffic.
        /// </summary>
        private static unsafe int inOpenCncEI800Originale(int Com, int CncType, int mode, int Debug1, bool special)
        {
            uint cntTX, cntRX, cntTO, cntCRC;
            // The culture's decimal separator is kept in nDecOut. INI numbers later have nDecIn
            // replaced by it before Parse, so a stored "1.5" becomes "1,5" under a comma culture
            // and parses the same.
            System.Globalization.CultureInfo cInfo = new System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name);
            System.Globalization.NumberFormatInfo nInfo = new System.Globalization.NumberFormatInfo();
            nInfo      = cInfo.NumberFormat;
            nDecOut    = nInfo.NumberDecimalSeparator[0];

            chiudi = false;

            h1 = new System.IntPtr( );
            LoadDataGen(  );

            DebugConnectLog("**** NEW CONNECTION EI800 ****");
            DebugConnectLog("in Open CNC 1 (post LoadData) / Special:" + special.ToString());

            // When DebugMode is 1 the probe path is forced. If the probe fails, the check after it
            // returns -7, so debug mode never reaches the hardware.
            if (special == false) special = (DebugMode == 1) ? true : false;

            if (special)
            {
                try
                {
                    client = new System.Net.Sockets.TcpClient();
                    // The probe goes to port 6000 on the loopback address. That is the port number
                    // ServerTCP.ConnectTCP is given at the end of a successful open.
                    client.Connect("127.0.0.1", 6000);
                    System.Threading.Thread.Sleep(100);
                    DebugConnectLog("in Open CNC 2 (Client TCP Presente)");
                    _fpreset();

                    System.Text.ASCIIEncoding encoder = new System.Text.ASCIIEncoding();
                    byte[] buffer = encoder.GetBytes("TXCNC;ISWORK;" );
                    clientStream = client.GetStream();
                    clientStream.Write(buffer, 0, buffer.Length);
                    clientStream.Flush();

                    // Only one Read is done, so the reply is assumed to arrive in one chunk that
                    // fits in bufferrx.
                    int bytesRead = clientStream.Read(bufferrx, 0, bufferrx.Length);
                    string Response = encoder.GetString(bufferrx, 0, bytesRead);
                    string[] WHS = Response.Split(';');
                    // The reply is split on ';'. For "ISWORK;x;3" the third field parses to 3,
                    // which is non-zero, so the open is refused with -5. A zero, a non-numeric
                    // third field or any other first field counts as free and returns 0 with
                    // GiaConnesso set.
                    if (WHS[0] == "ISWORK")
                    {
                        if (int.TryParse(WHS[2], out int ww))
                            if (ww != 0)
                            {
                                client.Close();
                                ConnessioneRifiutata = true;
                                System.Windows.Forms.MessageBox.Show("Smarcat Is busy! (" + ww + ")");
                                return -5;
                            }
                    }
                    GiaConnesso = true;
                    ConnessioneRifiutata = false;
                    return 0;
                }
                catch
                {
                    DebugConnectLog("in Open CNC 2 (Client TCP Presente)");
                    client.Close();
                }
            }

            ConnessioneRifiutata = false;

            if (DebugMode == 1)
            {
                System.Windows.Forms.MessageBox.Show("Debug Mode = 1!");
                return -7;
            }

            DebugConnectLog("in Open CNC 4 Scheda: " + CncType.ToString() );

            // contatt is incremented only for attempts that got past the probe and the debug
            // check.
            contatt++;

            // Only CncType 103 is accepted. Any other value sets chiudi and esci and returns -1
            // before any library is loaded.
            if (CncType != 103)
            {
                chiudi = true;
                esci = true;
                DebugConnectLog("in Open CNC 5 (Scheda non corretta connessione rifiutata) ");
                return -1;
            }

            //***************************** Dynamic Loading Library
            module = LoadLibrary("PlugIn_IP.dll");
            // A zero handle means the plug-in library could not be loaded. Nothing else has been
            // touched yet, so a plain return is enough.
            if (module == System.IntPtr.Zero)
            {
                return -20;
            }

            //*****Function SetOverrideScale
            System.IntPtr SetOverrideScale_ptr = GetProcAddress(module, "SetOverrideScale");
            // Each export below is looked up by name and turned into a typed delegate. A missing
            // one returns its own code, so the code alone tells which export was absent. The
            // delegates are later called like the other native board calls, with h1 as their first
            // argument.
            if(SetOverrideScale_ptr == System.IntPtr.Zero)
                return -210;
            SetOverrideScale = (SetOverrideScaleDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(SetOverrideScale_ptr, typeof(SetOverrideScaleDelegate));

            //*****Function GetOverrideScale
            System.IntPtr GetOverrideScale_ptr = GetProcAddress(module, "GetOverrideScale");
            if(GetOverrideScale_ptr == System.IntPtr.Zero)
                return -211;
            GetOverrideScale = (GetOverrideScaleDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetOverrideScale_ptr, typeof(GetOverrideScaleDelegate));

            //*****Function SetAxisPhy
            System.IntPtr SetAxisPhy_ptr = GetProcAddress(module, "SetAxisPhy");
            if(SetAxisPhy_ptr == System.IntPtr.Zero)
                return -212;
            SetAxisPhy = (SetAxisPhyDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(SetAxisPhy_ptr, typeof(SetAxisPhyDelegate));

            //*****Function SetAxisInt
            System.IntPtr SetAxisInt_ptr = GetProcAddress(module, "SetAxisInt");
            if(SetAxisInt_ptr == System.IntPtr.Zero)
                return -213;
            SetAxisInt = (SetAxisIntDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(SetAxisInt_ptr, typeof(SetAxisIntDelegate));

//*****Function SetAxisOffset
            System.IntPtr SetAxisOffset_ptr = GetProcAddress(module, "SetAxisOffset");
            if(SetAxisOffset_ptr == System.IntPtr.Zero)
                return -214;
            SetAxisOffset = (SetAxisOffsetDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(SetAxisOffset_ptr, typeof(SetAxisOffsetDelegate));

//*****Function GetAxisOFFSET
            System.IntPtr GetAxisOffset_ptr = GetProcAddress(module, "GetAxisOffset");
            if(GetAxisOffset_ptr == System.IntPtr.Zero)
                return -215;
            GetAxisOffset = (GetAxisOffsetDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetAxisOffset_ptr, typeof(GetAxisOffsetDelegate));

//******Function ResetUserMemory
            System.IntPtr ResetUserMemory_ptr = GetProcAddress(module, "ResetUserMemory");
            if(ResetUserMemory_ptr == System.IntPtr.Zero)
                return -216;
            ResetUserMemory = (ResetUserMemoryDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(ResetUserMemory_ptr, typeof(ResetUserMemoryDelegate));

            //*****Function PLCSetMem
            System.IntPtr PLCSetMem_ptr = GetProcAddress(module, "SetPLCMem");
            if(PLCSetMem_ptr == System.IntPtr.Zero)
                return -218;
            PLCSetMem = (PLCSetMemDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(PLCSetMem_ptr, typeof(PLCSetMemDelegate));

            //*****Function PLCGetMem
            System.IntPtr PLCGetMem_ptr = GetProcAddress(module, "GetPLCMem");
            if(PLCGetMem_ptr == System.IntPtr.Zero)
                return -219;
            PLCGetMem = (PLCGetMemDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(PLCGetMem_ptr, typeof(PLCGetMemDelegate));


            //*****Function PLCGetBit
            System.IntPtr PLCGetBit_ptr = GetProcAddress(module, "GetPLCBit");
            if(PLCGetBit_ptr == System.IntPtr.Zero)
                return -2110;
            PLCGetBit = (PLCGetBitDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(PLCGetBit_ptr, typeof(PLCGetBitDelegate));

            //*****Function PLCSetBit
            System.IntPtr PLCSetBit_ptr = GetProcAddress(module, "SetPLCBit");
            if(PLCSetBit_ptr == System.IntPtr.Zero)
                return -2111;
            PLCSetBit = (PLCSetBitDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(PLCSetBit_ptr, typeof(PLCSetBitDelegate));

            //*****Function PLCResetBit
            System.IntPtr PLCResetBit_ptr = GetProcAddress(module, "ResetPLCBit");
            if(PLCResetBit_ptr == System.IntPtr.Zero)
                return -2112;
            PLCResetBit = (PLCResetBitDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(PLCResetBit_ptr, typeof(PLCResetBitDelegate));

            //*****Function PLCNotBit
            System.IntPtr PLCNotBit_ptr = GetProcAddress(module, "NotPLCBit");
            if(PLCNotBit_ptr == System.IntPtr.Zero)
                return -2113;
            PLCNotBit = (PLCNotBitDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(PLCNotBit_ptr, typeof(PLCNotBitDelegate));

            //*****Function GETFEED
            System.IntPtr GetFeed_ptr = GetProcAddress(module, "GetFeed");
            if(GetFeed_ptr == System.IntPtr.Zero)
                return -2114;
            GetFeed = (GetFeedDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetFeed_ptr, typeof(GetFeedDelegate));


            DebugConnectLog("in Open CNC 6 (Caricamento DLL dinamico OK) ");

            // Close old
            inCloseCnc();
            esci = false;
            chiudi = false;
            // Open
            DebugConnectLog("in Open CNC 7 (Reset Report DIR) ");
            try
            {
                // The previous report folder is rotated. The old "_bak" copy is deleted, with a
                // 500 ms pause after the delete. The current folder is copied to "_bak" and the
                // folder is created if absent. Errors only raise a message box and the open
                // continues.
                if (System.IO.Directory.Exists(REPORTDIR + "_bak")) { System.IO.Directory.Delete(REPORTDIR + "_bak", true); System.Threading.Thread.Sleep(500); }
                if (System.IO.Directory.Exists(REPORTDIR)) { copyFile(REPORTDIR, REPORTDIR + "_bak"); }
                if (!System.IO.Directory.Exists(REPORTDIR)) System.IO.Directory.CreateDirectory(REPORTDIR);
            }
            catch(System.Exception EE  ) { System.Windows.Forms.MessageBox.Show(EE.ToString()); }

            // The six report streams opened here are the ones every later failure path closes with
            // the matching ReportClose calls.
            ReportOpenCmd(false); ReportOpenInp(false);ReportOpenOut(false);
            ReportOpenDbg(false);ReportOpenPoint(false); ReportOpenTrace(false);
            if (!System.IO.Directory.Exists(BASETEMPFILE)) System.IO.Directory.CreateDirectory(BASETEMPFILE);

            // A negative Com skips forcing a port. Otherwise the value is incremented before use,
            // so Com 0 is passed to ForceCom as 1.
            if (Com > -1 )
            {
                Com++;
                ListCmd.Clear(  );
                
                ReportCmd("OpenCNC...Inizio", true);
                try
                { 
                    ForceCom((short)Com); 
                }
                catch(System.Exception EX) 
                { 
                    // A failure to force the port rolls back the report streams and returns -3.
                    // The same code is used for a firmware level that is too low.
                    string s = EX.ToString(); 
                    chiudi = true;esci = true;
                    ReportCloseCmd(  );
                    ReportCloseInp(  );
                    ReportCloseOut(  );
                    ReportCloseDbg(  );
                    ReportClosePoint(  );
                    ReportCloseTrace(  );
                    return -3; 
                }
            }

            // apertura connessione
            board      = TBoardType.BOARDTYPE_T1100_6_EXT_IP;
            // board records the six-axis type, while the handler below is added with the sub-board
            // type. The Vmax branch further down tests board.
            _subBoard  = TBoardType.BOARDTYPE_EI0800_EXT_IP;

            DebugConnectLog("in Open CNC 8 (Tentativo connessione: EI800) ");
            // On success AddComHandler fills h1, the handle that every later board call in this
            // method uses.
            if (AddComHandler(TBoardType.BOARDTYPE_EI0800_EXT_IP, "T1006", out h1) == false)
            {
                ReportCmd("OpenCNC...Add handler ERROR", true);
                chiudi = true;esci = true;
                ReportCloseCmd(  );
                ReportCloseInp(  );
                ReportCloseOut(  );
                ReportCloseDbg(  );
                ReportClosePoint(  );
                ReportCloseTrace(  );
                DebugConnectLog("in Open CNC 9 (Errore Handler connessione rifiutata) ");
                return -4;
            }

            // SetStats is called first, then GetStats reads the counters that are logged as a
            // baseline.
            SetStats(h1);
            GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();
            ReportCmd(dbgStr, true);

            // Polls the link counters for up to 500 ms until at least 2 frames have been sent and
            // 2 received. With TX 3 and RX 1 after 500 ms the loop ends and the check below fails.
            tWaitEnd = System.Environment.TickCount;
            do
            {
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            } while (((System.Environment.TickCount - tWaitEnd) < 500) && ((cntTX < 2) || (cntRX < 2)));
            // The link counts as up only when the handler reports healthy and both counters
            // reached 2. Otherwise the branch at the end closes everything and returns -2.
            if ((CheckComHandler(h1)==true) && (cntTX >= 2) && (cntRX >= 2))
            {

                DebugConnectLog("in Open CNC 10 (Connessione stabilita) ");
                dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();

                // MAX_BUF_START is taken from m_attesaISO on each successful open.
                MAX_BUF_START = (int)m_attesaISO;
                SetPVT(h1, false);  //Velocity Mode
                TrajStartDelay(h1, true);  //  Velocity Mode and Step Start mode
                GetBoardVersion(h1);
                GetBoardSerial(h1);
                SetWork(h1, false);
                // The board memory read here is 40 bytes, which fills exactly 20 two-byte chars.
                // The text stops at the first zero char, or keeps all 20 if none is zero. If the
                // read fails, sID stays empty.
                char[] bID = new char[20];
                int bID_start = 4400;
                string sID = "";
                fixed (char* pbID = bID)
                {
                    if (GetDataMem(h1, (void*)pbID, bID_start, 40))
                    {
                        System.Text.StringBuilder s = new System.Text.StringBuilder();
                        for (int i = 0; i < 20; i++)
                            if (bID[i] != 0) s.Append(bID[i]);
                            else
                                break;
                        sID = s.ToString();
                    }
                }

                // The version summary collects the assembly, native DLL, BIARC plug-in, board
                // firmware, kernel, libraries, serial number and board ID string, and writes it to
                // the command report.
                Versioni =
                    "\ndorvoNix\t: " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() +
                    "\ninDLL\t: " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(GetVerDLL()) +
                    "\nPlugIn_BIARC\t: " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(InterIso.BIARC_GetVer()) +
                    "\nFirmware\t: " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(GetVerSoft(h1)) +
                    "\nKernel\t: " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(GetVerKernel(h1)) +
                    "\nSystem\t: " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(GetVerSysLib(h1)) +
                    "\nMotion\t: " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(GetVerMotLib(h1)) +
                    "\nSerial\t: " + System.Runtime.InteropServices.Marshal.PtrToStringAnsi(GetSerialNumber(h1)) +
                    "\nDati\t: " + sID;
                ReportCmd(Versioni, true);
                FirmWareVer = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(GetVerSoft(h1));
                // The firmware table is cleared and refilled on every open, so repeated opens do
                // not add duplicate entries.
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

                int xxxx = 0, yyyy = 0;
                // The firmware string is split on '.' and its first three parts are passed to
                // GetLivello. For "02.07.010" the parts are "02", "07" and "010". A string with
                // only two parts throws on the third index, and the catch sets Livello to 0.
                if (FirmWareVer.Split('.').Count() > 1)
                {
                    try
                    {
                        Livello = FirmWareLevel.GetLivello(FirmWareVer.Split('.')[0], FirmWareVer.Split('.')[1], FirmWareVer.Split('.')[2]);
                    }
                    catch { Livello = 0; }
                }
                else
                {
                    Livello = 0;
                }
                ReportCmd("OpenCNC...Livello:" + Livello.ToString() + "/" + xxxx.ToString() + "-" + FirmWareVer, true);
                // Any Livello below 2 is rejected. The session just opened is closed, the user is
                // told to upgrade, and -3 is returned.
                if (Livello < 2)
                {
                    inCloseCnc(  );
                    esci = chiudi = true;
                    System.Windows.Forms.MessageBox.Show("Error: Upgrade Firmware (Ver 04.04.001 or more)");
                    ReportCmd("OpenCNC...Firmware Old", true);
                    ReportCloseCmd(  );
                    ReportCloseInp(  );
                    ReportCloseOut(  );
                    ReportCloseDbg(  );
                    ReportClosePoint(  );
                    ReportCloseTrace(  );
                    return -3;
                }

                // DataReceve is given APPLICATIONDIR and reads the board data before the
                // interpolator and axis setup below.
                DataReceve(APPLICATIONDIR); // inizializza e legge SCHEDA

                if (!ushort.TryParse(pINI_CONFIG.ReadKey("GENERALI", "Decimals"), out PRECISION)) PRECISION = 3;
                PRECISION = 3;

                // The BIARC interpolator is set up with the tolerance and buffer settings, then
                // its minimum angle, current speed and per-axis acceleration. The acceleration for
                // indexes 0 to 2 comes from INI sections A1 to A3.
                InterIso.BIARC_Init(m_dErroreDistanza, m_dSogliaLungMin, m_dSogliaG1Norm, m_nDimVision, m_nDimBuffer, PRECISION);
                InterIso.BIARC_SetAngle(m_AngoloMin);
                InterIso.BIARC_SetVeloc(lastVel);
                InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc").Replace(nDecIn, nDecOut)), 0);
                InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A2", "Acc").Replace(nDecIn, nDecOut)), 1);
                InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A3", "Acc").Replace(nDecIn, nDecOut)), 2);
                 // fDEC becomes a fixed-point format string that matches PRECISION, for example
                 // "F3" for 3 decimals.
                 fDEC = "F" + PRECISION.ToString("0");
                SetDecimals(h1, PRECISION);
            
                bool A = false;
                // Each flag is read into a local through a pointer. The first true one, checked in
                // the order A, B, C, picks the machine layout below. When none is set, the final
                // else applies a default layout.
                PLCGetBit(h1, Bit2Bit(plcBit.B_SISTEMA), &A);
                bool B = false;
                PLCGetBit(h1, Bit2Bit(plcBit.B_FRESA), &B);
                bool C = false;
                PLCGetBit(h1, Bit2Bit(plcBit.B_GEMINUS), &C);


                if (A)   //Sistema
                {
                    ReportCmd("OpenCNC...SISTEMA Add ", true);
                    // ASSEC still holds the value it had before this call, because the
                    // reassignment by layout comes after these branches.
                    if(TipoTappeto==0) PresetA(h1, ASSEC, 0);
                    // Input masks 1 to 15 and 19 are cleared and input 0 is left unchanged. All 16
                    // output masks are cleared. Probe table entry 0 comes from ProbeDat and entry
                    // 1 uses fixed values.
                    for (ushort I = 0; I < 16; I++)
                        if (I != 0)
                            SetInputMask(h1, (ushort)(I),  false);
                    SetInputMask            (h1, 19 , false);

                    for (ushort I = 0; I < 16; I++) 
                            SetOutputMask   (h1, (ushort)(I), false);
                    bool R= SetTastTab(h1, 0, ProbeDat.senso_on, (float)ProbeDat.vel_on, ProbeDat.senso_off, (float)ProbeDat.vel_off, ProbeDat.inp, ProbeDat.mask);
                            R= SetTastTab(h1, 1, 0, 2       , 0, 1, 1009, 0);

                    fSistema = true;
                    fFresa = fGeminus = false;
                    ResetOut((byte)(Output2Output(41) - 1));
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);

                    SetOscFilter((float)0.001, ASSEX);
                    SetOscFilter((float)0.001, ASSEY);
                    ReportCmd("OpenCNC...SISTEMA  OK", true);
                }
                else
                    if (B)   //FRESA
                {
                    ReportCmd("OpenCNC...FRESA Add ", true);
                    // In this layout input 0 and output 12 keep their masks. Afterwards mapped
                    // input 1, mapped input 33 and mapped output 13 are enabled, each shifted down
                    // by one to a zero-based index.
                    for (ushort I = 0; I < 16; I++) if (I != 0) SetInputMask(h1, (ushort)(I), false);
                    for (ushort I = 0; I < 16; I++) if (I != 12) SetOutputMask(h1, (ushort)(I), false);
                    bool R = SetTastTab(h1, 0, ProbeDat.senso_on, (float)ProbeDat.vel_on, ProbeDat.senso_off, (float)ProbeDat.vel_off, ProbeDat.inp, ProbeDat.mask);
                          R = SetTastTab(h1, 1, 0, (float)ProbeDat.vel_on, 0, (float)ProbeDat.vel_off, 1009, 0);
                    fFresa = true;
                    fSistema = false;
                    fGeminus = false;
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(13) - 1), true);
                    SetInputMask(h1, (ushort)(Input2Input(33) - 1), true);
                    // This layout gets an oscillation filter of 0.02 on X and Y, while the other
                    // three layouts use 0.001.
                    SetOscFilter((float)0.02, ASSEX);
                    SetOscFilter((float)0.02, ASSEY);
                    ReportCmd("OpenCNC...FRESA  OK", true);
                }
                else
                    if (C)    //Geminus
                {
                    ReportCmd("OpenCNC...GEMINUS Add ", true);
                    // Input 7 is skipped by the clearing loop and input 13 is then enabled.
                    // Outputs 2 and 8 keep their masks.
                    for (ushort I = 0; I < 16; I++) if (I != 7)  SetInputMask(h1, (ushort)(I), false);
                    SetInputMask(h1, 13, true);
                    for (ushort I = 0; I < 16; I++) if ((I != 2) && (I != 8) ) SetOutputMask(h1, (ushort)(I), false);

                    fSistema = false; fFresa = false; fGeminus = true;
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(13) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(40) - 1), true);
                    SetOscFilter((float)0.001, ASSEX);
                    SetOscFilter((float)0.001, ASSEY);
                    ReportCmd("OpenCNC...GEMINUS  OK", true);

                }
                else
                {
                    // With no layout bit set, input 7 and output 2 are left unchanged. The three
                    // layout flags are cleared so the PLC thread priority and the axis enabling
                    // below treat the machine as plain.
                    for (ushort I = 0; I < 16; I++) if (I != 7) SetInputMask(h1, I, false);
                    for (ushort I = 0; I < 16; I++) if (I != 2) SetOutputMask(h1, I, false);
                    fSistema = false; fFresa = false; fGeminus = false;
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(13) - 1), true);
                    SetOscFilter((float)0.001, ASSEX);
                    SetOscFilter((float)0.001, ASSEY);
                }

                // The extra axes are renumbered by layout: Fresa uses C=6, V=4, U=5 and every
                // other layout uses C=4, V=5, U=6. Every array access and INI section that follows
                // uses these values.
                if (fFresa)
                {
                    ASSEC = 6; ASSEV = 4; ASSEU = 5;
                }
                else
                {
                    ASSEC = 4; ASSEV = 5; ASSEU = 6;
                }

                Vmax[ASSEX]     = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "VMax").Replace(nDecIn, nDecOut));
                Vmax[ASSEY]     = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "VMax").Replace(nDecIn, nDecOut));
                Vmax[ASSEZ]     = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "VMax").Replace(nDecIn, nDecOut));
                Vmax[ASSEW]     = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "VMax").Replace(nDecIn, nDecOut));
                if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                {
                    // The INI section is built from the axis index plus one. With ASSEV 5 it reads
                    // "PARAM A6", and with ASSEV 4 under Fresa it reads "PARAM A5".
                    Vmax[ASSEV] = double.Parse(pINI_PARAM.ReadKey("PARAM A" +  (ASSEV+1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                    Vmax[ASSEU] = double.Parse(pINI_PARAM.ReadKey("PARAM A" +  (ASSEU+1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                    Vmax[ASSEC] = double.Parse(pINI_PARAM.ReadKey("PARAM A" +  (ASSEC+1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                }
                // These Parse calls are outside any try block. A missing or malformed INI value
                // throws out of the method after the board is already open.
                Qzero[ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1"   , "QZero").Replace(nDecIn, nDecOut));
                Qzero[ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2"   , "QZero").Replace(nDecIn, nDecOut));
                Qzero[ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3"   , "QZero").Replace(nDecIn, nDecOut));
                Qzero[ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4"   , "QZero").Replace(nDecIn, nDecOut));

                Qmin[ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1"   , "QMin").Replace(nDecIn, nDecOut));
                Qmin[ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2"   , "QMin").Replace(nDecIn, nDecOut));
                Qmin[ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3"   , "QMin").Replace(nDecIn, nDecOut));
                Qmin[ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4"   , "QMin").Replace(nDecIn, nDecOut));

                Qmax[ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "Qmax").Replace(nDecIn, nDecOut));
                Qmax[ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "Qmax").Replace(nDecIn, nDecOut));
                Qmax[ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "Qmax").Replace(nDecIn, nDecOut));
                Qmax[ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "Qmax").Replace(nDecIn, nDecOut));

                Kpx = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "KP").Replace(nDecIn, nDecOut));
                Kpy = float.Parse(pINI_PARAM.ReadKey("PARAM A2", "KP").Replace(nDecIn, nDecOut));

                // The loop covers every axis index from ASSEX up to ASSEC inclusive. The Fresa
                // layout, where ASSEC is 6, reads encoder data for more sections than the others.
                // Encoder counts are parsed as uint with no separator replacement.
                for (int i = ASSEX; i < (ASSEC + 1); i++)
                {
                    Enc_imp[i] = uint.Parse(pINI_PARAM.ReadKey("PARAM A" +(i+1).ToString() , "Encoder"));
                    Enc_mm[i]  = double.Parse(pINI_PARAM.ReadKey("PARAM A" +(i+1).ToString() , "Sviluppo").Replace(nDecIn, nDecOut));
                }

                // The override ADC limits are plain unsigned integers, so no decimal separator
                // replacement is needed.
                OvrAdcMin[0] = ushort.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMin0"));
                OvrAdcMax[0] = ushort.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMax0"));

              

                lastVel = 0;
                XYacc = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc").Replace(nDecIn, nDecOut));
                XYdec = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Dec").Replace(nDecIn, nDecOut));

                // The calibration stop and the 5-unit engage and release times are set for the
                // four main axes only. The C, U and V axes get their calibration parameters later,
                // by layout.
                SetOverrideScale(h1, 0);
                SetACalibrationStop(h1, ASSEX, 0);
                SetACalibrationStop(h1, ASSEY, 0);
                SetACalibrationStop(h1, ASSEZ, 0);
                SetACalibrationStop(h1, ASSEW, 0);

                SetACalibrationTimeImpegno  (h1, ASSEX, (byte)5); SetACalibrationTimeRilascio(h1, ASSEX, (byte)5);
                SetACalibrationTimeImpegno  (h1, ASSEY, (byte)5); SetACalibrationTimeRilascio(h1, ASSEY, (byte)5);
                SetACalibrationTimeImpegno  (h1, ASSEZ, (byte)5); SetACalibrationTimeRilascio(h1, ASSEZ, (byte)5);
                SetACalibrationTimeImpegno  (h1, ASSEW, (byte)5); SetACalibrationTimeRilascio(h1, ASSEW, (byte)5);
                fTesta = 0;
                // The board is kept out of work mode while axis names and parameters are loaded.
                // Work mode is switched on again only after errors are reset further down.
                SetWork(h1, false);      // caricare Parametri degli assi

                SetAxisPhy(h1, "XYZWVUAB"); SetAxisInt(h1, "XYZWVUAB");
                
                fStartUp = true;
                SetGioco(OffsetX,OffsetY);

                SetTimeTastatura( configurazioneBeldeno.Tastatore.TempoImpegnoMicro );

                // The presence of OVRHW.TXT in the application folder selects option 2, and its
                // absence selects option 1.
                if (System.IO.File.Exists(APPLICATIONDIR + "\\OVRHW.TXT"))
                    SetOptions(2);
                else
                    SetOptions(1);

                SetACalibrationParam(h1, ASSEX, 0, 1, -1, 0);
                SetACalibrationParam(h1, ASSEY, 0, 1, -1, 0);
                SetACalibrationParam(h1, ASSEZ, 0, 0, -1, 0);
                SetACalibrationParam(h1, ASSEW, 0, 0, -1, 0);
                InitEra();
                SetDebug(104);
                // Leftover profile outputs from the previous session are deleted so the new run
                // writes fresh files.
                if (System.IO.File.Exists(REPORTDIR + "\\inPrfOut.iso")) System.IO.File.Delete(REPORTDIR + "\\inPrfOut.iso");
                if (System.IO.File.Exists(REPORTDIR + "\\inPrfRun.csv")) System.IO.File.Delete(REPORTDIR + "\\inPrfRun.csv");
                if (System.IO.File.Exists(REPORTDIR + "\\inPrfOutPost.iso")) System.IO.File.Delete(REPORTDIR + "\\inPrfOutPost.iso");
                ReportCmd("OpenCNC...Fine", true);
                logTime.Start(  );

                fForceWrite = true;
                ListCmd.Clear(  );

                // The reset sequence clears the ISO queue and the BIARC interpolator, stops all
                // motion and leaves work mode. It then clears the run flags and resets the queue a
                // second time before resuming the override.
                ResetIsoList ( h1);
                InterIso.BIARC_Reset();
                StopAll(h1);
                SetWork(h1, false);
                fFigura = false;
                fTrajRun = false;
                fWaitEnd = false;
                _fpreset();
                esci = false;
                chiudi = false;
                ResetIsoList(h1);
                ResumeOverride ( h1);

                if (fSistema)
                {
                    SetACalibrationParam(h1, ASSEC, 0, 0, -1, 0);
                }

                if (fFresa)
                {
                    SetACalibrationParam(h1, ASSEU, 0, 0, -1, 0);
                    SetACalibrationParam(h1, ASSEV, 0, 0, -1, 0);
                }

                // Four bytes at board memory 2400 are read into j to name the statistics files.
                // For j = 1234 the file is the base name followed by "1234.csv". If the read
                // fails, a fixed placeholder name is used instead.
                int j; int WWW = 2400;
                if (GetDataMem(h1, (void*)(&j), WWW, 4) == true)
                {
                    STATISTICFILECSV = BASESTATISTICFILECSV + j.ToString() + ".csv";
                    STATISTICFILECSVSINGLE = BASESTATISTICFILECSVSINGLE + j.ToString() + ".csv";
                }
                else
                {
                    STATISTICFILECSV = BASESTATISTICFILECSV + "xxxxxxxx.csv";
                    STATISTICFILECSVSINGLE = BASESTATISTICFILECSVSINGLE + "xxxxxxxx.csv";
                }
                LoadStat(  );
                LoadListStat(STATISTICFILECSV);
                LoadListStatSingle(STATISTICFILECSVSINGLE);


                WindowsProcess.SetHightSpeed();
                if (IsWindows11()) WindowsProcess.SetHightSpeedBackGround();

                // A new PLC thread is created on every successful open. It runs at highest
                // priority when any machine layout flag is set, and below normal otherwise.
                PLC_Thread = new System.Threading.Thread(new System.Threading.ThreadStart(ISOtraslate.PLC));
                if ((fSistema || fFresa) || fGeminus)
                    PLC_Thread.Priority = System.Threading.ThreadPriority.Highest;
                else
                    PLC_Thread.Priority = System.Threading.ThreadPriority.BelowNormal;
                PLC_Thread.Start();
                
                SetEmergencyLatch(h1, -1);

                // The && chain stops at the first axis whose error reset fails. The
                // layout-specific C, U and V resets run only when all four main axes reset.
                if (ResetAError(h1, ASSEX) && ResetAError(h1, ASSEY) && ResetAError(h1, ASSEZ) &&
                    ResetAError(h1, ASSEW))
                {
                    {
                        if (fSistema)
                            ResetAError(h1, ASSEC);
                        else if (fFresa)
                        {
                            ResetAError(h1, ASSEU);
                            ResetAError(h1, ASSEV);
                        }
                    }
                }

                ResetError(h1);

                SetWork(h1, true);

                // Axes are enabled only while no emergency is reported. Axes that are already
                // enabled are skipped, and C, U and V are included according to the layout flags.
                if (GetEmergency(h1) == false)
                {
                    if (!GetAEnable(h1, ASSEX)) SetAEnable (h1, ASSEX, true);
                    if (!GetAEnable(h1, ASSEY)) SetAEnable (h1, ASSEY, true);
                    if (!GetAEnable(h1, ASSEZ)) SetAEnable (h1, ASSEZ, true);
                    if (!GetAEnable(h1, ASSEW)) SetAEnable (h1, ASSEW, true);
                    if (fSistema)
                        if (!GetAEnable(h1, ASSEC)) SetAEnable(h1, ASSEC, true);
                    if (fFresa)
                    {
                        if (!GetAEnable(h1, ASSEU)) SetAEnable(h1, ASSEU, true);
                        if (!GetAEnable(h1, ASSEV)) SetAEnable(h1, ASSEV, true);
                    }
                }

                ServerTCP = new Remoto.TCP();
                ServerTCP.ConnectTCP(6000);

                return 0;
            }
            else
            {
                // When there is no link traffic or the handler is unhealthy, the handler is
                // closed, chiudi is set, all reports are closed and -2 is returned.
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
                return -2;
            }
        }
    }
}
