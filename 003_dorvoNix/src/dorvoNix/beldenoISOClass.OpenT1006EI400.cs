/*
 * Opens the link to a motion-control board, in two variants that share the same static state (h1,
 * client, chiudi, esci, module, module1 and the report streams). Each variant first probes a local
 * TCP listener on port 6000. If one answers, the method either asks it whether it is busy and
 * attaches to it, or refuses with -4, and never touches the hardware. If nothing answers, it loads
 * the driver DLLs, rotates the report directory, opens the report logs, optionally forces a COM
 * port, registers a handler, and polls the link counters for up to 500 ms. After that it checks
 * the firmware level against a table, starts the PLC thread and opens its own TCP server on port
 * 6000, which is what a later call's probe will find. The EI400 variant repeats the hardware part
 * with a second DLL directory when the first attempt gets no link.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Threading;
using Ionic.Zip;
using System.Windows.Forms;
using System.Net.Sockets;
using Remoto;
using System.Diagnostics;



namespace dorvoNix
{
    public partial class beldenoISOClass
    {
        #region "---------- OPEN CNC ------------- "

        /// <summary>
        /// Opens a board of type 101. Return codes: 0 means the link is up, or the method attached
        /// to a running instance. -1 means the CncType is wrong, -2 no link within 500 ms, -3 a COM
        /// failure or firmware too old, -4 a listener is present without special or AddComHandler
        /// failed, -5 the listener reports busy, and -7 means DebugMode is 1 and no listener was
        /// found.
        /// </summary>
        private static int inOpenCncT1006(int Com, int CncType, int mode, int Debug1, bool special)
        {

            // nDecOut takes the first character of the current culture's decimal separator, for
            // example ',' under it-IT or '.' under en-US.
            CultureInfo MyC = new CultureInfo(CultureInfo.CurrentCulture.Name);
            NumberFormatInfo MyNFI = new NumberFormatInfo();
            MyNFI = MyC.NumberFormat;
            nDecOut = MyNFI.NumberDecimalSeparator[0];

            chiudi = false;

            uint cntTX;
            uint cntRX;
            uint cntTO;
            uint cntCRC;


            // h1 starts as a zero handle; AddComHandler fills it later through its out parameter.
            h1 = new IntPtr();
            LoadDataGen();

            DebugConnectLog("**** NEW CONNECTION T1006 ****");
            DebugConnectLog("in Open CNC 1 (post LoadData) / Special:" + special);

            // DebugMode 1 forces the attach path. With a listener present, the method then
            // attaches instead of returning -4. Without one, it stops at the -7 check further
            // down.
            if (special == false)  special = (DebugMode == 1);


            //Controllo se è presente Smarcat
            try
            {
                TCP.TcpClientWithTimeout tcpClient = new TCP.TcpClientWithTimeout("127.0.0.1", 6000, 50);
                client = tcpClient.Connect();
                
                if (special)
                {
                    Thread.Sleep(100);
#region " Special Connection "
                    DebugConnectLog("in Open CNC 2 (Client TCP Presente)");

                    // Connessione speciale
                    _fpreset();
                    ASCIIEncoding asen = new ASCIIEncoding();
                    // The query is the ASCII text "TXCNC;ISWORK;", written and flushed on the
                    // client stream.
                    byte[] ba2 = asen.GetBytes("TXCNC;ISWORK;");
                    clientStream = client.GetStream();
                    clientStream.Write(ba2, 0, ba2.Length);
                    clientStream.Flush();
                    DebugConnectLog("in Open CNC 2 (ISWORK?)");

                    // The reply is decoded from whatever this single Read returns, k bytes of
                    // bufferrx.
                    int k = clientStream.Read(bufferrx, 0, bufferrx.Length);
                    //Converte negli array di stringhe
                    string data = asen.GetString(bufferrx, 0, k);
                    // Fields are split on ';'. A reply "ISWORK;a;3;" gives ["ISWORK","a","3",""],
                    // and busy is read from index 2, so 3. If TryParse fails, busy stays 0 and the
                    // listener counts as free. If the first field is not ISWORK, the busy check is
                    // skipped and the method still returns 0.
                    string[] commandarray = data.Split(';');
              
                    if (commandarray[0] == "ISWORK")
                    {
                        int busy;
                        int.TryParse(commandarray[2], out busy);
                        DebugConnectLog("in Open CNC 2 (ISWORK=" + busy + ")");

                        // A non-zero busy value closes the client, marks the connection as refused
                        // and returns -5 after a message box.
                        if (busy != 0)
                        {
                            client.Close();
                            ConnessioneRifiutata = true;
                            MessageBox.Show("Smarcat Is busy! (" + busy + ")");
                            return -5;
                        }
                    }

                    // Smarcat non busy

                    GiaConnesso = true;
                    ConnessioneRifiutata = false;
                    DebugConnectLog("in Open CNC 2 (exit 0)");
                    return 0;

                    #endregion
                }
                else
                {
                    // special false ma client ok (app giò aperta SERVER)
                    DebugConnectLog("in Open CNC 2.1 (Client TCP- No special) ");
                    // A listener answered but the call is not special, so the board is treated as
                    // owned elsewhere.
                    return -4;
                }

            }
            catch
            {
                // Any exception in the try lands here, including one from the ISWORK exchange.
                // Such a failure therefore falls through to opening the hardware directly.
                DebugConnectLog("in Open CNC 3 (No Client TCP) ");
                client.Close();
            }


            ConnessioneRifiutata = false;
            // Only reached when no listener answered. With DebugMode 1 nothing is loaded and -7 is
            // returned.
            if (DebugMode == 1)
            {
                MessageBox.Show("Debug Mode = 1!");
                return -7;
            }
             
            
                // Apertura Load Library a seconda della versione CNC
                DebugConnectLog("in Open CNC 4 Scheda: " + CncType);

                // contatt counts the attempts that got past the listener probe.
                contatt++;

                // Only CncType 101 continues. Anything else sets chiudi and esci and returns -1
                // before any DLL is loaded.
                if (CncType != 101)
                {
                    chiudi = true;
                    esci = true;
                    DebugConnectLog("in Open CNC 5 (Scheda non corretta connessione rifiutata) ");
                    return -1;
                }


                // Both the driver DLL and the IP plugin DLL come from the inDLL_12 subfolder of
                // APPLICATIONDIR. Their handles stay in module and module1.
                pathDll = APPLICATIONDIR + @"\inDLL_12\";
                module = LoadInDLL(pathDll);

                module1 = LoadPluginIPDLL(pathDll);

                DebugConnectLog("in Open CNC 6 (Caricamento DLL dinamico OK) ");

                // Data is reloaded with the new DLLs, any previous session is closed with
                // inCloseCnc, and then esci and chiudi are cleared so the open can proceed.
                LoadDataGen();
                inCloseCnc();
                esci = false;
                chiudi = false;

                DebugConnectLog("in Open CNC 7 (Reset Report DIR) ");

                //Reset della directory di report (vecchi report di debug)
                try
                {

                    // Report rotation: the old _bak folder is deleted with a 500 ms pause, the
                    // current REPORTDIR is copied to _bak, and REPORTDIR is created if it is
                    // missing. Any error only shows a message box; the open continues.
                    if (System.IO.Directory.Exists(REPORTDIR + @"_bak"))
                    {
                        Directory.Delete(REPORTDIR + @"_bak", true);
                        Thread.Sleep(500);
                    }
                    // If directory does not exist, create it

                    if (System.IO.Directory.Exists(REPORTDIR))
                    {
                        copyFile(REPORTDIR, REPORTDIR + @"_bak");
                    }

                    if (!System.IO.Directory.Exists(REPORTDIR)) System.IO.Directory.CreateDirectory(REPORTDIR);

                }
                catch (Exception ee)
                {
                    MessageBox.Show(ee.ToString());
                }

                // Six report streams are opened here. Every failure return below closes the same
                // six.
                ReportOpenCmd(false);
                ReportOpenInp(false);
                ReportOpenOut(false);

                ReportOpenDbg(false);
                ReportOpenPoint(false);
                ReportOpenTrace(false);
                //Apertura directory temporanea
                if (!System.IO.Directory.Exists(BASETEMPFILE)) System.IO.Directory.CreateDirectory(BASETEMPFILE);



                
                // Com -1 or lower skips forcing a port. Otherwise the value is shifted by one
                // before ForceCom, so Com 0 becomes ForceCom(1).
                if (Com > -1)
                {
                    Com = Com + 1;
                    ListCmd.Clear();
                    ReportCmd("OpenCNC...Inizio", true);

                    // Apertura con COM come richiesto (parametro passato in origine)
                    try
                    {
                        ForceCom((short)(Com));
                    }
                    catch (Exception eee)
                    {
                        // If ForceCom throws, the exception text is discarded, the reports are
                        // closed and -3 is returned.
                        String s = eee.ToString();
                        chiudi = true;
                        esci = true;
                        ReportCloseCmd();
                        ReportCloseInp();
                        ReportCloseOut();
                        ReportCloseDbg();
                        ReportClosePoint();
                        ReportCloseTrace();
                        return -3;
                    }
                }

                // Dichiaro handler per tipo stretto Q6X6 EIP
                board = TBoardType.BOARDTYPE_T1100_6_EXT_IP;
                // board holds the family type, while _subBoard holds the specific variant, the
                // same value that is passed to AddComHandler.
                _subBoard = TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD;
                DebugConnectLog("in Open CNC 8 (Tentativo connessione: T1006) ");


                // AddComHandler writes the handle into h1. A false result returns -4, the same
                // code used when a listener is present without special.
                if (AddComHandler(TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD, "T1006", out h1) == false) 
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
                    return -4;
                }

                // SetStats comes before the first GetStats. The starting counters are written to
                // the command report as CONNECT:tx,rx,timeouts,crc.
                SetStats(h1);

                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);


                dbgStr = "CONNECT:" +
                                 cntTX.ToString() + "," +
                                 cntRX.ToString() + "," +
                                 cntTO.ToString() + "," +
                                 cntCRC.ToString();
                ReportCmd(dbgStr, true);

                // tWaitEnd holds the tick count at the start of the wait. The subtraction in the
                // loop stays correct across TickCount wraparound because both values are int.
                tWaitEnd = Environment.TickCount;

                // Busy loop with no sleep. It ends as soon as both the cntTX and cntRX counters reach
                // 2, or when the 500 ms run out.
                do
                {
                    GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                    // attende fino a timeout o connessioni asse disponibili
                    if (
                        Environment.TickCount - tWaitEnd >= 500 ||
                        (cntTX >= 2 && cntRX >= 2))
                        break;
                }
                while (true);

                // collegato

                if (CheckComHandler(h1) && cntTX >= 2 && cntRX >= 2)
                {
                    DebugConnectLog("in Open CNC 10 (Connessione stabilita) ");
                    dbgStr = "CONNECT:" +
                                     cntTX.ToString() + "," +
                                     cntRX.ToString() + "," +
                                     cntTO.ToString() + "," +
                                     cntCRC.ToString();

                    // MAX_BUF_START is copied from m_attesaISO before any motion is configured.
                    MAX_BUF_START = m_attesaISO;
                    // Setup runs with SetWork false: PVT off, trajectory start delay on, and the
                    // board version and serial read. SetWork is set true only after the firmware
                    // check and the PLC thread start.
                    SetPVT(h1, false);
                    TrajStartDelay(h1, true);

                    GetBoardVersion(h1);
                    GetBoardSerial(h1);
                    SetWork(h1, false);

                    // GetVerSoft returns a pointer to an ANSI string, which is copied into
                    // FirmWareVer.
                    FirmWareVer = Marshal.PtrToStringAnsi(GetVerSoft(h1));

                    // The version table is rebuilt on every open. GetLivello looks up the
                    // connected version's major, minor and build strings in it to give Livello.
                    FirmWareLevel.Clear();

                    FirmWareLevel.Add("01", "00", "001");
                    FirmWareLevel.Add("01", "01", "004");
                    FirmWareLevel.Add("02", "06", "001");
                    FirmWareLevel.Add("02", "06", "004");
                    FirmWareLevel.Add("02", "07", "001");
                    FirmWareLevel.Add("02", "07", "002");
                    FirmWareLevel.Add("02", "07", "003");
                    FirmWareLevel.Add("02", "07", "004");
                    FirmWareLevel.Add("02", "07", "009");
                    FirmWareLevel.Add("02", "07", "011");

                    // Verificoch FirmWare sia più recente di 2.6.1
                    int Max_Live = 0;
                    // A version needs three dot-separated parts. "02.07.004" is looked up as
                    // ("02","07","004"). "02.07" splits into two parts, so indexing [2] throws and
                    // the catch sets Livello 0, as it does when GetLivello throws. A string
                    // without a dot gives 0 through the else branch.
                    if (FirmWareVer.Split(new Char[] { '.' }).Count() > 1)
                    {
                        try
                        {
                            Livello = FirmWareLevel.GetLivello(FirmWareVer.Split(new Char[] { '.' })[0], FirmWareVer.Split(new Char[] { '.' })[1], FirmWareVer.Split(new Char[] { '.' })[2]);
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





                    ReportCmd("OpenCNC...Livello:" + Livello + "/" + Max_Live + "-" + FirmWareVer, true);

                    // Any Livello below 2 closes the board, shows the upgrade message, closes the
                    // reports and returns -3.
                    if ((Livello) < 2)
                    {
                        inCloseCnc();
                        chiudi = true;
                        esci = true;
                        MessageBox.Show("Error: Upgrade Firmware (Ver 02.06.001 or more)");
                        ReportCmd("OpenCNC...Firmware Old", true);
                        ReportCloseCmd();
                        ReportCloseInp();
                        ReportCloseOut();
                        ReportCloseDbg();
                        ReportClosePoint();
                        ReportCloseTrace();
                        return -3;
                    }


                    // Raises the process to high priority. The background variant is applied only
                    // when IsWindows11 is true.
                    WindowsProcess.SetHightSpeed();
                    if (IsWindows11())
                        WindowsProcess.SetHightSpeedBackGround();


                    // Non faccio il reset allarmi come su EI0400



                    // Avvio Thread per delayed Action (es OutPut)
                    PLC_Thread = new Thread(ISOtraslate.PLC);
                    PLC_Thread.Priority = ThreadPriority.Highest;
                    PLC_Thread.Start();



                    // Axes are enabled only when GetEmergency is false, and only those that read
                    // as disabled. C is enabled only when fSistema is set. The fFresa block that
                    // follows is not governed by fSistema, because that if statement already ended
                    // at the semicolon, so U and V depend on fFresa alone.
                    SetWork(h1, true);
                    if (GetEmergency(h1) == false)
                    {
                        // reset ABILITA sugli assi
                        if (!GetAEnable(h1, ASSEX)) SetAEnable(h1, ASSEX, true);
                        if (!GetAEnable(h1, ASSEY)) SetAEnable(h1, ASSEY, true);
                        if (!GetAEnable(h1, ASSEZ)) SetAEnable(h1, ASSEZ, true);
                        if (!GetAEnable(h1, ASSEW)) SetAEnable(h1, ASSEW, true);

                        if (fSistema) if (!GetAEnable(h1, ASSEC)) SetAEnable(h1, ASSEC, true);
                        {

                            if (fFresa)
                            {
                                if (!GetAEnable(h1, ASSEU)) SetAEnable(h1, ASSEU, true);
                                if (!GetAEnable(h1, ASSEV)) SetAEnable(h1, ASSEV, true);
                            }
                        }
                    }

                    // Opens this instance's own server on port 6000. A later open call will reach
                    // it in the probe above and take the attach path or return -4.
                    ServerTCP = new TCP();
                    ServerTCP.ConnectTCP(6000);
                    DebugConnectLog("**** END CONNECTION ****");

                    // _fpreset reinitializes the C runtime floating-point state before returning.
                    _fpreset();

                    return 0;

                }
                else
                {
                    DebugConnectLog("in Open CNC 11 (Connessione non stabilita) ");
                    // The link did not come up: the board is closed with inCloseCncNotConnected,
                    // chiudi is set and -2 is returned.
                    inCloseCncNotConnected();
                    chiudi = true;
                   ReportCmd("OpenCNC...Errore", true);
                    ReportCloseCmd();
                    ReportCloseInp();
                    ReportCloseOut();
                    ReportCloseDbg();
                    ReportClosePoint();
                    ReportCloseTrace();
                    return -2; //Errore di connessione
                }
 
        }

        /// <summary>
        /// Opens a board of type 102 with the same listener probe and return codes as
        /// inOpenCncT1006. It differs in four ways: it makes up to two hardware attempts, it can
        /// zip the report history, it clears axis errors instead of enabling axes, and it chooses
        /// the PLC thread priority from the machine flags.
        /// </summary>
        private static int inOpenCncEI400(int Com, int CncType, int mode, int Debug1, bool special)
        {

            CultureInfo MyC = new CultureInfo(CultureInfo.CurrentCulture.Name);
            NumberFormatInfo MyNFI = new NumberFormatInfo();
            MyNFI = MyC.NumberFormat;
            nDecOut = MyNFI.NumberDecimalSeparator[0];

            chiudi = false;

            uint cntTX;
            uint cntRX;
            uint cntTO;
            uint cntCRC;


            h1 = new IntPtr();
            LoadDataGen();

            DebugConnectLog("**** NEW CONNECTION EI400 ****");
            DebugConnectLog("in Open CNC 1 (post LoadData) / Special:" + special);

            // As in the 101 path, DebugMode 1 forces special, so the attach path or the -7 exit is
            // taken.
            if (special == false) special = (DebugMode == 1);


            //Controllo se è presente Smarcat
            try
            {
                TCP.TcpClientWithTimeout tcpClient = new TCP.TcpClientWithTimeout("127.0.0.1", 6000, 50);
                client = tcpClient.Connect();
                
                if (special)
                {
                    Thread.Sleep(100);
                    #region " Special Connection "
                    DebugConnectLog("in Open CNC 2 (Client TCP Presente)");

                    // Connessione speciale
                    _fpreset();
                    ASCIIEncoding asen = new ASCIIEncoding();
                    byte[] ba2 = asen.GetBytes("TXCNC;ISWORK;");
                    clientStream = client.GetStream();
                    clientStream.Write(ba2, 0, ba2.Length);
                    clientStream.Flush();
                    DebugConnectLog("in Open CNC 2 (ISWORK?)");

                    int k = clientStream.Read(bufferrx, 0, bufferrx.Length);
                    //Converte negli array di stringhe
                    string data = asen.GetString(bufferrx, 0, k);
                    string[] commandarray = data.Split(';');

                    if (commandarray[0] == "ISWORK")
                    {
                        int busy;
                        int.TryParse(commandarray[2], out busy);
                        DebugConnectLog("in Open CNC 2 (ISWORK=" + busy + ")");

                        if (busy != 0)
                        {
                            client.Close();
                            ConnessioneRifiutata = true;
                            MessageBox.Show("Smarcat Is busy! (" + busy + ")");
                            return -5;
                        }
                    }

                    // Smarcat non busy

                    GiaConnesso = true;
                    ConnessioneRifiutata = false;
                    DebugConnectLog("in Open CNC 2 (exit 0)");
                    return 0;
                    #endregion
                }
                else
                {
                    // special false ma client ok (app già aperta SERVER)
                    DebugConnectLog("in Open CNC 2.1 (Client TCP- No special) ");
                    return -4;
                }

            }
            catch
            {
                // Exceptions from the probe or the ISWORK exchange are swallowed here, and the
                // method continues to the hardware open.
                DebugConnectLog("in Open CNC 3 (No Client TCP) ");
                client.Close();
            }


            ConnessioneRifiutata = false;
            if (DebugMode == 1)
            {
                MessageBox.Show("Debug Mode = 1!");
                return -7;
            }


            // Apertura Load Library a seconda della versione CNC
            DebugConnectLog("in Open CNC 4 Scheda: " + CncType);

            contatt++;
            // Only CncType 102 continues; anything else returns -1 with chiudi and esci set.
            if (CncType != 102) //* EI400
            {
                chiudi = true;
                esci = true;
                DebugConnectLog("in Open CNC 5 (Scheda non corretta connessione rifiutata) ");
                return -1;
            }

            // First pass loads the drivers from inDLL_12, second pass from inDLL_11. Each pass
            // reloads data, rotates the reports, reopens the logs and registers a new handler.
            for (int CHA = 0; CHA < 2; CHA++)
            {
                if (CHA == 0)
                    pathDll = APPLICATIONDIR + @"\inDLL_12\";
                else
                    pathDll = APPLICATIONDIR + @"\inDLL_11\";
                module = LoadInDLL(pathDll);

                module1 = LoadPluginIPDLL(pathDll);

                DebugConnectLog("in Open CNC 6 (Caricamento DLL dinamico OK) ");

                LoadDataGen();
                inCloseCnc();
                esci = false;
                chiudi = false;


                DebugConnectLog("in Open CNC 7 (Reset Report DIR) ");

                //Reset della directory di report (vecchi report di debug)
                try
                {

                     if (System.IO.Directory.Exists(REPORTDIR + @"_bak"))
                    {
                        Directory.Delete(REPORTDIR + @"_bak", true);
                        Thread.Sleep(500);
                    }
                    // If directory does not exist, create it

                    if (System.IO.Directory.Exists(REPORTDIR))
                    {
                        copyFile(REPORTDIR, REPORTDIR + @"_bak");
                    }
                  
                   if (!System.IO.Directory.Exists(REPORTDIR)) System.IO.Directory.CreateDirectory(REPORTDIR);
                    // With fReportHinstory set, REPORTDIR is zipped with Ionic.Zip into
                    // REPORTDIR_Zip as Report_ followed by Utili.actual2str() and .zip. This
                    // happens after the copy to _bak and after REPORTDIR has been created if
                    // missing.
                    if (fReportHinstory)
                    {
                        if (System.IO.Directory.Exists(REPORTDIR))
                        {
                            
                            if (!System.IO.Directory.Exists(REPORTDIR + "_Zip")) 
                            {
                                System.IO.Directory.CreateDirectory(REPORTDIR + "_Zip");

                            }
                            string filename = REPORTDIR + "_Zip" + @"\Report_" + Utili.actual2str() + ".zip";
                            using (ZipFile zip = new ZipFile()) { zip.AddDirectory(REPORTDIR);
                            zip.Save(filename);
                            }

                            
                        }

                    }
                    
                }
                catch (Exception ee)
                {
                    MessageBox.Show(ee.ToString());
                }

                ReportOpenCmd(false);
                ReportOpenInp(false);
                ReportOpenOut(false);

                ReportOpenDbg(false);
                ReportOpenPoint(false);
                ReportOpenTrace(false);

                //Apertura directory temporanea
                if (!System.IO.Directory.Exists(BASETEMPFILE)) System.IO.Directory.CreateDirectory(BASETEMPFILE);



                if (Com > -1)
                {
                    // The shift by one happens only on the first pass. Com is the parameter
                    // itself, so the second pass reuses the shifted value: Com 0 gives ForceCom(1)
                    // on both passes.
                    if (CHA == 0) Com = Com + 1;
                    ListCmd.Clear();
                    ReportCmd("OpenCNC...Inizio", true);

                    // Apertura con COM come richiesto (parametro passato in origine)
                    try
                    {
                        ForceCom((short)(Com));
                    }
                    catch (Exception eee)
                    {
                        String s = eee.ToString();
                        chiudi = true;
                        esci = true;
                        ReportCloseCmd();
                        ReportCloseInp();
                        ReportCloseOut();
                        ReportCloseDbg();
                        ReportClosePoint();
                        ReportCloseTrace();
                        return -3;
                    }
                }

                // Dichiaro handler per tipo stretto Q6X6 EIP
                board = TBoardType.BOARDTYPE_T1100_6_EXT_IP;
                _subBoard = TBoardType.BOARDTYPE_EI0400_EXT_IP;
                DebugConnectLog("in Open CNC 8 (Tentativo connessione: EI400) ");

                // Registers the handler with the EI0400 variant. A false result returns -4 at
                // once, with no second pass.
                if (AddComHandler(TBoardType.BOARDTYPE_EI0400_EXT_IP, "T1006", out h1) == false)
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
                    return -4;
                }

                SetStats(h1);

                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);


                dbgStr = "CONNECT:" +
                                 cntTX.ToString() + "," +
                                 cntRX.ToString() + "," +
                                 cntTO.ToString() + "," +
                                 cntCRC.ToString();
                ReportCmd(dbgStr, true);

                tWaitEnd = Environment.TickCount;

                // Polls the same way as the 101 path: it stops after 500 ms, or as soon as both
                // cntTX and cntRX reach 2.
                do
                {
                    GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                    // attende fino a timeout o connessioni asse disponibili
                    if (
                        Environment.TickCount - tWaitEnd >= 500 ||
                        (cntTX >= 2 && cntRX >= 2))
                        break;
                }
                while (true);

                // collegato
                
                if (CheckComHandler(h1) && cntTX >= 2 && cntRX >= 2)
                {
                    DebugConnectLog("in Open CNC 10 (Connessione stabilita) ");
                    dbgStr = "CONNECT:" +
                                     cntTX.ToString() + "," +
                                     cntRX.ToString() + "," +
                                     cntTO.ToString() + "," +
                                     cntCRC.ToString();

                    MAX_BUF_START = m_attesaISO;
                    SetPVT(h1, false);
                    TrajStartDelay(h1, true);

                    GetBoardVersion(h1);
                    GetBoardSerial(h1);
                    SetWork(h1, false);

                    FirmWareVer = Marshal.PtrToStringAnsi(GetVerSoft(h1));

                    // This table has 21 entries and differs from the 101 table. The cutoff of
                    // Livello 2 below uses it.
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
                    FirmWareLevel.Add("02", "07", "016");
                    FirmWareLevel.Add("02", "07", "017");
                    FirmWareLevel.Add("02", "08", "001");
                    FirmWareLevel.Add("02", "08", "003");
                    FirmWareLevel.Add("02", "09", "004");
                    FirmWareLevel.Add("02", "09", "006");
                    FirmWareLevel.Add("02", "09", "007");
                    FirmWareLevel.Add("02", "09", "009");
                    FirmWareLevel.Add("02", "09", "010");

                    int Max_Live = 0;
                    // Parsing works as in the 101 path: fewer than three parts, or a GetLivello
                    // exception, gives Livello 0.
                    if (FirmWareVer.Split(new Char[] { '.' }).Count() > 1)
                    {
                        try
                        {
                            Livello = FirmWareLevel.GetLivello(FirmWareVer.Split(new Char[] { '.' })[0], FirmWareVer.Split(new Char[] { '.' })[1], FirmWareVer.Split(new Char[] { '.' })[2]);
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





                    ReportCmd("OpenCNC...Livello:" + Livello + "/" + Max_Live + "-" + FirmWareVer, true);

                    if ((Livello) < 2)
                        {
                            inCloseCnc();
                            chiudi = true;
                            esci = true;
                            MessageBox.Show("Error: Upgrade Firmware (Ver 02.06.001 or more)");
                            ReportCmd("OpenCNC...Firmware Old", true);
                            ReportCloseCmd();
                            ReportCloseInp();
                            ReportCloseOut();
                            ReportCloseDbg();
                            ReportClosePoint();
                            ReportCloseTrace();
                            return -3;
                        }


                    WindowsProcess.SetHightSpeed();
                    if (IsWindows11())
                        WindowsProcess.SetHightSpeedBackGround();


                    // The emergency latch is set with -1 before the axis errors are cleared.
                    SetEmergencyLatch(h1, -1);

                    // The && chain stops at the first ResetAError that returns false. In that case
                    // the later main axes are not reset and C, U and V are skipped. When all four
                    // succeed, C is reset if fSistema is set, or U and V if fFresa is set and
                    // fSistema is not.
                    if (ResetAError(h1, ASSEX)
                        && ResetAError(h1, ASSEY)
                        && ResetAError(h1, ASSEZ)
                        && ResetAError(h1, ASSEW))
                    { 
                        if (fSistema)
                        {
                            ResetAError(h1, ASSEC); //Asse X alternativo per gli Api
                        }
                        else if (fFresa)
                        {
                            ResetAError(h1, ASSEU);
                            ResetAError(h1, ASSEV);
                        }
                    }

                    //Reset assi
                    ResetError(h1);

                    // Avvio Thread per delayed Action (es OutPut)
                    PLC_Thread = new Thread(ISOtraslate.PLC);
                    // Highest priority when any of fSistema, fFresa or fGeminus is set; otherwise
                    // BelowNormal.
                    if (fSistema || fFresa || fGeminus)
                        PLC_Thread.Priority = ThreadPriority.Highest;
                    else
                        PLC_Thread.Priority = ThreadPriority.BelowNormal;

                    PLC_Thread.Start();

 
                    // Opens this instance's own server on port 6000, then resets the
                    // floating-point state before returning 0.
                    ServerTCP = new TCP();
                    ServerTCP.ConnectTCP(6000);
                    _fpreset();


                    return 0;



                }
                else
                {
                    // This pass got no link. The handler is deleted and both DLL modules are
                    // unloaded, so the next pass can load the inDLL_11 set into module and
                    // module1.
                    DelComHandler(out h1);
                    unLoadDLL(module);
                    unLoadDLL(module1);
                    // provo alla rovescia
               }

            }

            // Reached only after both driver sets failed to bring up the cntTX and cntRX counters.
            DebugConnectLog("in Open CNC 11 (Connessione non stabilita) ");
            // Both passes have failed: the board is closed with inCloseCncNotConnected, chiudi is
            // set, the six report streams are closed and -2 is returned.
            inCloseCncNotConnected();
            chiudi = true;
            ReportCmd("OpenCNC...Errore", true);
            ReportCloseCmd();
            ReportCloseInp();
            ReportCloseOut();
            ReportCloseDbg();
            ReportClosePoint();
            ReportCloseTrace();
            return -2; //Errore di connessione
        }
        #endregion
    }
}
