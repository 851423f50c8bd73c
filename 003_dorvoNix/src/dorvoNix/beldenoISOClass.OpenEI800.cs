/*
 * Opens the connection to the EI800 board, unless another instance already answers on the local
 * TCP port 6000. inOpenCncEI800 tries that local endpoint first and goes on to the hardware only
 * when the connection throws. It then checks the board type and tries two DLL folders in turn.
 * Each try loads the modules, rotates the report folder, reopens the logs, adds a communication
 * handler and waits for traffic. On success it checks the firmware level, raises process priority,
 * starts the PLC polling thread and opens its own TCP server; every path returns 0 for success or
 * a negative code.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Windows.Forms;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Text;
using System.Xml.Serialization;
using System.Net.Sockets;

using System.Globalization;

using System.Windows.Forms;
using System.Security.Cryptography;
using System.Security;
using System.Security.Principal;
using System.Security.AccessControl;

using Remoto;


namespace dorvoNix

{
    public partial class beldenoISOClass
    {

        /// <summary>
        /// Returns 0 when connected, either through the local server in special mode or through the
        /// board. It returns -5 when the local server reports busy and -4 when the server is
        /// present without special mode or the handler cannot be added. It returns -7 for debug
        /// mode without a server, -1 for a CncType other than 103, -3 when ForceCom throws or the
        /// firmware level is below 2, and -2 when both DLL folders fail. Mode and Debug1 are not
        /// read here.
        /// </summary>
        private static int inOpenCncEI800(int Com, int CncType,int mode, int Debug1,bool special)
        {
            // The four cnt values are filled by GetStats; the wait loop below checks only the TX
            // and RX counts.
            uint cntTX, cntRX, cntTO, cntCRC, ua, ub, uc, ud, ue, uf, ug, uh;
            System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo(CultureInfo.CurrentCulture.Name);
            System.Globalization.NumberFormatInfo nfi = new System.Globalization.NumberFormatInfo();
            // nDecOut keeps the first character of the current culture's decimal separator, for
            // example ',' under an Italian culture and '.' under en-US.
            nfi = ci.NumberFormat;
            nDecOut = nfi.NumberDecimalSeparator[0];
            chiudi = false;
            h1 = new IntPtr();

            LoadDataGen();
            DebugConnectLog("**** NEW CONNECTION EI800 ****");

            DebugConnectLog("in Open CNC 1 (post LoadData) / Special:"+special.ToString());
            // DebugMode 1 forces special, so a reachable local server is always used in that mode;
            // if none is reachable, the -7 exit below stops before any hardware is touched.
            if (!special) special = DebugMode == 1;

            try
            {
                // Any exception from here to the end of the try block falls to the catch and
                // continues with the hardware path. That includes a failed read or a reply with
                // fewer than three fields.
                client = new Remoto.TCP.TcpClientWithTimeout("127.0.0.1", 6000, 50).Connect();
                if (special)
                {
                    Thread.Sleep(100);
                    DebugConnectLog("in Open CNC 2 (Client TCP Presente)");
                    _fpreset();
                    ASCIIEncoding asciiEncoding = new ASCIIEncoding();
                    // The reply is split on ';' and field 2 holds the busy value, so "ISWORK;x;3"
                    // gives busy 3 and a -5 refusal. If TryParse fails, busy stays 0 and counts as
                    // not busy.
                    byte[] data = asciiEncoding.GetBytes("TXCNC;ISWORK;");
                    clientStream = client.GetStream();
                    clientStream.Write(data, 0, data.Length);
                    clientStream.Flush();
                    DebugConnectLog("in Open CNC 2 (ISWORK?)");
                    int count = clientStream.Read(bufferrx, 0, bufferrx.Length);
                    string dataReceived = asciiEncoding.GetString(bufferrx, 0, count);
                    string[] d = dataReceived.Split(';');
                    // A reply whose first field is not ISWORK is accepted as if the server were
                    // idle.
                    if (d[0] == "ISWORK")
                    {
                        int.TryParse(d[2], out int busy);
                        DebugConnectLog("in Open CNC 2 (ISWORK=" + busy.ToString() + ")");
                        if (busy != 0)
                        {
                            client.Close();
                            ConnessioneRifiutata = true;
                            MessageBox.Show("Smarcat Is busy! (" + busy.ToString() + ")");
                            return -5;
                        }
                    }
                    GiaConnesso = true;
                    ConnessioneRifiutata = false;
                    DebugConnectLog("in Open CNC 2 (exit 0)");
                    return 0;
                }
                else
                {
                    DebugConnectLog("in Open CNC 2.1 (Client TCP- No special) ");
                    return -4;
                }
            }
            catch
            {
                DebugConnectLog("in Open CNC 3 (No Client TCP) ");
                client.Close();
            }
            // Reaching this point means no local server answered.
            ConnessioneRifiutata = false;
             
            if (DebugMode ==1)
            {
                MessageBox.Show("Debug Mode = 1!");
                return -7;
            }
            DebugConnectLog("in Open CNC 4 Scheda: " + CncType.ToString());
            contatt++;
            // Rejection sets chiudi and esci, the same pair every failure exit below sets.
            if (CncType != 103)
            {
                chiudi = true;
                esci = true;
                DebugConnectLog("in Open CNC 5 (Scheda non corretta connessione rifiutata) ");
                return -1;
            }

            // Two passes: the first uses inDLL_12 and the second inDLL_11. A failed pass unloads
            // its modules before the next one starts.
            for (int i = 0; i < 2; i++)
            {
                if (i == 1)
                     pathDll = APPLICATIONDIR + "\\inDLL_11\\";
                else pathDll = APPLICATIONDIR + "\\inDLL_12\\";

                module = LoadInDLL(pathDll);
                module1 = LoadPluginIPDLL(pathDll);
                DebugConnectLog("in Open CNC 6 (Caricamento DLL dinamico OK)- DLL:" + pathDll + "ver:" + Marshal.PtrToStringAnsi(GetVerDLL()));
                // Closes any earlier connection before the flags and reports are reset for this
                // pass.
                inCloseCnc();
                esci = false;
                chiudi = false;
                DebugConnectLog("in Open CNC 7 (Reset Report DIR) ");
                try
                {
                    // The old backup is deleted first, so the current report folder can be copied
                    // to REPORTDIR_bak and then recreated if missing. Errors here only show a
                    // message and do not stop the attempt.
                    if (Directory.Exists(REPORTDIR+"_bak"))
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
                catch (Exception ex2)
                {
                    MessageBox.Show(ex2.ToString());
                }
                ReportOpenCmd(false);
                ReportOpenInp(false);
                ReportOpenOut(false);
                ReportOpenDbg(false);
                ReportOpenPoint(false);
                ReportOpenTrace(false);
                if (!Directory.Exists(BASETEMPFILE))
                    Directory.CreateDirectory(BASETEMPFILE);
                if (Com > -1)
                {
                    // Com is raised only on the first pass and keeps that value, so Com 3 gives
                    // ForceCom(4) on both passes. A negative Com skips forcing the port.
                    if (i == 0) Com += 1;
                    ListCmd.Clear();
                    ReportCmd("OpenCNC...Inizio", true);
                    try
                    {
                        // If ForceCom throws, the reports are closed and -3 is returned at once,
                        // so the second folder is not tried.
                        ForceCom((short)Com);
                    }
                    catch (Exception exc)
                    {
                        string problem = exc.ToString();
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
                board = TBoardType.BOARDTYPE_T1100_6_EXT_IP;
                _subBoard = TBoardType.BOARDTYPE_EI0800_EXT_IP;
                DebugConnectLog("in Open CNC 8 (Tentativo connessione: EI800) ");
                // Failing to add the handler ends the method with -4 rather than trying the other
                // folder.
                if (!AddComHandler(TBoardType.BOARDTYPE_EI0800_EXT_IP, "T1006", out h1))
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
                // After resetting statistics, the loop polls for up to 500 ms until both TX and RX
                // reach 2. For example, TX 2 and RX 1 at the deadline fails the check below, and
                // the next folder is tried.
                SetStats(h1);
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();
                ReportCmd(dbgStr, true);
                tWaitEnd = Environment.TickCount;
                do
                    GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                while (Environment.TickCount - tWaitEnd < 500 && (cntTX < 2U || cntRX < 2U));
                if (CheckComHandler(h1) && cntTX >= 2U && cntRX >= 2U)
                {
                    DebugConnectLog("in Open CNC 10 (Connessione stabilita) ");

                    dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();
                    MAX_BUF_START = m_attesaISO;
                    SetPVT(h1, false);
                    TrajStartDelay(h1, true);
                    GetBoardVersion(h1);
                    GetBoardSerial(h1);
                    SetWork(h1, false);
                    FirmWareVer = Marshal.PtrToStringAnsi(GetVerSoft(h1));

                    // The table is cleared before refilling, so repeated opens do not add the same
                    // entries again.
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

                    int s1 = 0;
                    int s2 = 0;
                    // The version is split on '.' and its first three parts go to GetLivello. A
                    // string without a dot gives Livello 0, and any exception from the lookup,
                    // such as a missing third part, also gives 0.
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
                    ReportCmd("OpenCNC...Livello:" + Livello.ToString() + "/" + s1.ToString() + "-" + FirmWareVer, true);
                    // A level below 2 closes the connection just made and returns -3, the same
                    // code as a ForceCom failure.
                    if (Livello < 2)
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
                    // Windows 11 optimizations
                    if (IsWindows11()) 
                        WindowsProcess.SetHightSpeedBackGround();

                    // The PLC thread gets Highest priority when any of fSistema, fFresa or
                    // fGeminus is set, and BelowNormal otherwise. It starts before the TCP server
                    // opens.
                    PLC_Thread = new Thread(new ThreadStart(ISOtraslate.PLC));
                    if (!(!fSistema && !fFresa) || fGeminus)
                        PLC_Thread.Priority = ThreadPriority.Highest;
                    else
                        PLC_Thread.Priority = ThreadPriority.BelowNormal;

                    PLC_Thread.Start();  // Data polling and retriving thread

                    // The server listens on port 6000, the port probed at the start of this
                    // method.
                    ServerTCP = new Remoto.TCP();
                    ServerTCP.ConnectTCP(6000);
                    _fpreset();
                    return 0;
                }
                // Removes the handler and unloads both modules so the next pass starts from a
                // clean load.
                DebugConnectLog("in Open CNC 12 (Connessione Fallita unLoad DLL:" + i.ToString() + ")");
                DelComHandler(out h1);
                unLoadDLL(module);
                unLoadDLL(module1);
            }
            // Both passes failed; the not-connected close runs and every report is closed before
            // returning -2.
            DebugConnectLog("in Open CNC 11 (Connessione non stabilita) ");
            inCloseCncNotConnected();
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
