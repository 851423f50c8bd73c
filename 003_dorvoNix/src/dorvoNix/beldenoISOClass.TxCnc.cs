using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Net.Sockets;
using System.Threading;

namespace dorvoNix
{
    public partial class beldenoISOClass
    {
        /// <summary>
        /// Sends Comando and fills Risposta with the reply text, which is "$" on a normal local
        /// send and "_" instead of "$" while fManuale is set. nCmd is used only as a label in the
        /// TX and STATUS report lines. The returned value is 0 when nothing special happened,
        /// 0x00020000 when a 'G67 O1' query finds the machine idle, 0x00010000 after a detected
        /// fault and 0x80000000 when ListRemove fails. On the remote path it is the numeric code
        /// sent back by the peer.
        /// </summary>
        unsafe public static UInt32 inTxCnc(string Comando, ref StringBuilder Risposta, string nCmd)
        {
            // fStampa decides whether the RX, STATUS, CONNECT and ISOERR lines are written at the
            // end; it is set by report mode, by the end-of-operation case and by any fault.
            bool fStampa = false;

            // stato is the value returned. InterIso_spedisciComando may also change it through its
            // ref parameter, and a fault later overwrites whatever it holds with 0x00010000.
            UInt32 stato = 0;
            // Raw flag word from the board's emergency list. It stays 0 during start-up because
            // the call that fills it is then skipped.
            UInt32 stateSpecial = 0;
            // Filled through a pointer by GetEmergencyListSpecial on T1100_6_EXT_IP boards only;
            // it is printed in the STATUS line on both board types.
            ulong extErrCodes = 0;
            // Filled through a pointer by GetEmergencyList on T1110 boards; it is not printed
            // anywhere below.
            UInt32 extIntErrCodes = 0;
            bool bRet;
            bool bEmer;
            int iErrClass;

            // When the connection was refused, the call returns 0 at once and Risposta keeps
            // whatever it held before.
            if (ConnessioneRifiutata)
                return 0;

            // Cleared here so every later path starts from an empty reply and only appends its own
            // text.
            Risposta.Clear();

            if (GiaConnesso)
            {
                #region CONNESSIONE_GIA_STABILITA
                // Stays -1 when the client is not connected or the reply does not start with
                // "TXCNC". The cast on return then gives 0xFFFFFFFF. If the third field does not
                // parse, TryParse sets it to 0.
                int myretRem = -1;

                if (client.Connected)
                {
                    ASCIIEncoding enc = new ASCIIEncoding();
                    // The request is framed as "TXCNC;<command>;TCP" in ASCII, so characters
                    // outside ASCII are sent as '?'.
                    byte[] bufferTX = enc.GetBytes("TXCNC;" + Comando + ";TCP");
                    clientStream = client.GetStream();
                    clientStream.Write(bufferTX, 0, bufferTX.Length);
                    clientStream.Flush();

                    // Reads once into the shared bufferrx. The reply is expected as "TXCNC;<reply
                    // text>;<numeric code>", the second field becomes Risposta and the third is
                    // returned.
                    int numberOfBytesRead = clientStream.Read(bufferrx, 0, bufferrx.Length);
                    string message = enc.GetString(bufferrx, 0, numberOfBytesRead);
                    string[] split = message.Split(';');
                    if (split[0] == "TXCNC")
                    {
                        Risposta.Clear();
                        Risposta.Append(split[1]);
                        int.TryParse(split[2], out myretRem);
                    }
                }

                return (uint)myretRem;
                #endregion
            }
            else
                if (h1 == IntPtr.Zero)
                    return 1;
            // Reset on every local call; only the fault branches further down set it true again,
            // which forces the end-of-call report.
            fForceWrite = false;

            // The trimmed command also replaces Comando for the ParseCmd and send steps below.
            Comando = sb_Trim(Comando);
            // OldComando keeps the command for the TX line only when start-up or command reporting
            // is active; otherwise it keeps the text from an earlier call.
            if (fStartUp || (fReportMask & DEF_REPORT_CMD) != 0)
            {
                OldComando = Comando;
                fStampa = true;
            }

            // fForceWrite was cleared just above, so this test holds exactly when start-up or
            // command reporting is on and fStampa was set. The '*' shortcut below is therefore
            // taken only in that reporting mode.
            if ((!(!fForceWrite && !fStartUp) || (fReportMask & DEF_REPORT_CMD) != 0) && fStampa)
            {
                // TX line format: "TX:n.<nCmd>:" followed by a readable form of the command.
                dbgStr = "TX:n." + nCmd + ":";
                // A first character from 0x01 to 0x1F is shown as its control-key letter. For
                // example 0x03 gives 'A' + 3 - 1 = 'C', printed as "(CTRL+C : 0x03)". A NUL first
                // character is printed as the wait marker instead of the raw text.
                if ((OldComando[0] >= 0x01) && (OldComando[0] <= 0x1F))
                {
                    string st = "(CTRL+" + ((char)('A' + OldComando[0] - 1)).ToString() + " : 0x" + Convert.ToByte(OldComando[0]).ToString("X2") + ")";
                    dbgStr += st;
                }
                else if (OldComando[0] == 0)
                    dbgStr += "<<< ATTESA >>>";
                else
                    dbgStr += OldComando;

                // A command starting with '*' is written to the report as it stands and never
                // reaches the controller. The reply is "$", Comando is emptied, and the jump to
                // L10 skips ListRemove, ParseCmd and the send step.
                if (Comando[0] == '*')
                {
                    ReportCmd(Comando, true);
                    bRet = false;
                    Risposta.Append("$");
                    Comando = "";
                    goto L10;
                }
                else
                    ReportCmd(dbgStr, true);
            }

            // 'G67 O1' is answered locally with "$" and is not sent. bRet is false, so ParseCmd
            // and the send step below are skipped, but ListRemove still runs. The chain reports
            // only the first reason the machine is still busy: loading, queued commands, ISO,
            // program or trajectory buffers, interpreter not empty, axis calibration, jog,
            // movement, load/unload cycles, conveyor measurement or tool probing. The
            // end-of-operation case at the bottom is reached only when none of these hold.
            if (Comando.Contains("G67 O1"))
            {
                bRet = false;
                Risposta.Append("$");
                Comando = "";
                // The two reload cases restart the wait timer tWaitEnd, which is printed in the
                // STATUS line when fWaitEndPrint is set. The other busy cases only log which
                // condition is still active, with the current trajectory entity.
                if ((GetIsoLoading(h1) && !GetInterpHold(h1)))
                {
                    tWaitEnd = Environment.TickCount;
                    dbgStr = "RELOAD1";
                    ReportCmd(dbgStr, true);
                }
                else
                    if ((ListCmd.Count > 0 && !GetInterpHold(h1)))
                    {
                        tWaitEnd = Environment.TickCount;
                        dbgStr = "RELOAD2";
                        ReportCmd(dbgStr, true);
                    }
                    else
                        if ((IsoBufferCount(h1) > 0 && !GetInterpHold(h1)))
                            ReportCmd("Attesa fine lavorazione timeout:1-" + TrajGetEntity(h1), true);
                        else
                            if ((ProgBufferCount(h1) > 0 && !GetInterpHold(h1)))
                                ReportCmd("Attesa fine lavorazione timeout:2-" + TrajGetEntity(h1), true);
                            else
                                if ((TrajBufferCount(h1) > 0) && !GetInterpHold(h1))
                                    ReportCmd("Attesa fine lavorazione timeout:3-" + TrajGetEntity(h1), true);
                                else
                                    if (!GetInterpEmpty(h1) && !GetInterpHold(h1))
                                        ReportCmd("Attesa fine lavorazione timeout:5-" + TrajGetEntity(h1), true);
                                    else if (MyGetACalibrationRunning(ASSEX))
                                        ReportCmd("Attesa fine lavorazione timeout:6 AsseX Cal", true);
                                    else if (MyGetACalibrationRunning(ASSEY))
                                        ReportCmd("Attesa fine lavorazione timeout:7 AsseY Cal", true);
                                    else if (GetACalibrationRunning(h1, ASSEZ))
                                        ReportCmd("Attesa fine lavorazione timeout:8 AsseZ Cal", true);
                                    else if (GetACalibrationRunning(h1, ASSEW))
                                        ReportCmd("Attesa fine lavorazione timeout:9 AsseW Cal", true);
                                    else if (fSistema && board== TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetACalibrationRunning(h1, ASSEC))
                                        ReportCmd("Attesa fine lavorazione timeout:9b AsseC Cal", true);
                                    else if (fSistema && board == TBoardType.BOARDTYPE_T1110 && GetACalibrationRunning(h_exp, ASSEC))
                                        ReportCmd("Attesa fine lavorazione timeout:9b AsseC Cal", true);
                                    else if (fFresa && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetACalibrationRunning(h1, ASSEU))
                                        ReportCmd("Attesa fine lavorazione timeout:9b AsseU Cal", true);
                                    else if (fFresa && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetACalibrationRunning(h1, ASSEV))
                                        ReportCmd("Attesa fine lavorazione timeout:9b AsseV Cal", true);
                                    else if (GetJog(h1, ASSEX))
                                        ReportCmd("Attesa fine lavorazione timeout:10 AsseX Jog", true);
                                    else if (GetJog(h1, ASSEY))
                                        ReportCmd("Attesa fine lavorazione timeout:11 AsseY Jog", true);
                                    else if (GetJog(h1, ASSEZ))
                                        ReportCmd("Attesa fine lavorazione timeout:12 AsseZ Jog", true);
                                    else if (GetJog(h1, ASSEW))
                                        ReportCmd("Attesa fine lavorazione timeout:13 AsseW Jog", true);
                                    else if (fSistema && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetJog(h1, ASSEC))
                                        ReportCmd("Attesa fine lavorazione timeout:13b AsseC Jog", true);
                                    else if (fSistema && board == TBoardType.BOARDTYPE_T1110 && GetJog(h_exp, ASSEC))
                                        ReportCmd("Attesa fine lavorazione timeout:13b AsseC Jog", true);
                                    else if (fFresa && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetJog(h1, ASSEU))
                                        ReportCmd("Attesa fine lavorazione timeout:13b AsseU Jog", true);
                                    else if (fFresa && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetJog(h1, ASSEV))
                                        ReportCmd("Attesa fine lavorazione timeout:13b AsseV Jog", true);
                                    else if (GetARunning(h1, ASSEX))
                                        ReportCmd("Attesa fine lavorazione timeout:14 AsseX Mov", true);
                                    else if (GetARunning(h1, ASSEY))
                                        ReportCmd("Attesa fine lavorazione timeout:15 AsseY Mov", true);
                                    else if (GetARunning(h1, ASSEZ))
                                        ReportCmd("Attesa fine lavorazione timeout:16 AsseZ Mov", true);
                                    else if (GetARunning(h1, ASSEW))
                                        ReportCmd("Attesa fine lavorazione timeout:17 AsseW Mov", true);
                                    else if (fSistema && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetARunning(h1, ASSEC))
                                        ReportCmd("Attesa fine lavorazione timeout:17b AsseC Mov", true);
                                    else if (fSistema && board == TBoardType.BOARDTYPE_T1110 && GetARunning(h_exp, ASSEC))
                                        ReportCmd("Attesa fine lavorazione timeout:17b AsseC Mov", true);
                                    else if (fFresa && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetARunning(h1, ASSEU))
                                        ReportCmd("Attesa fine lavorazione timeout:17b AsseU Mov", true);
                                    else if (fFresa && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetARunning(h1, ASSEV))
                                        ReportCmd("Attesa fine lavorazione timeout:17b AsseV Mov", true);

                                    else if (fCarico != 0)
                                        ReportCmd("Attesa fine lavorazione timeout:Carico:" + fCarico, true);
                                    else if (fScarico != 0)
                                        ReportCmd("Attesa fine lavorazione timeout:Scarico:" + fScarico, true);
                                    else if (fConveyorLenght != 0)
                                        ReportCmd("Attesa fine lavorazione timeout:Misurazione tappeto:" + fConveyorLenght, true);
                                    else if (inTastatura > 0 && inTastatura < 10)
                                        ReportCmd("Attesa fine lavorazione timeout:Tastatura utensile:" + inTastatura, true);
                                    else
                                    {
                                        // Every busy test failed, so the work is finished. The
                                        // 0x00020000 return value reports this to the caller, and
                                        // fStampa makes the end-of-call lines get printed.
                                        ReportCmd("Attesa fine lavorazione timeout:18 Fine Operazione", true);
                                        stato = 0x00020000;
                                        fStampa = true;

                                        // startStop marks a job whose totals have not yet been
                                        // recorded. Clearing it first makes the statistics update
                                        // below run once per job, even if 'G67 O1' is sent again.
                                        if (statistiche.startStop)
                                        {
                                            statistiche.startStop = false;
                                            // The stopwatch is stopped before reading, so both
                                            // reads of ElapsedMilliseconds below give the same
                                            // value. Integer division keeps whole seconds only:
                                            // 12,999 ms adds 12 s.
                                            tWork.Stop();
                                            statistiche.workTime += (tWork.ElapsedMilliseconds / 1000);
                                            statistiche.workCounter++;
                                            // Each axis total is truncated to long and added to
                                            // the running sums, so fractions are dropped per job.
                                            statistiche.workXY_T1 += (long)xyTot_T1;
                                            statistiche.workXY_T2 += (long)xyTot_T2;
                                            statistiche.workX += (long)xTot;
                                            statistiche.workY += (long)yTot;
                                            statistiche.workZ += (long)zTot;
                                            statistiche.workW += (long)wTot;
                                            statistiche.workU += (long)uTot;
                                            statistiche.workV += (long)vTot;
                                            statistiche.workC += (long)cTot;

                                            // statisticheSingle holds only the job just finished.
                                            // Each axis accumulator is copied into it and then set
                                            // to 0, so the next job starts counting from zero.
                                            statisticheSingle.startStop = false;
                                            statisticheSingle.workTime = (tWork.ElapsedMilliseconds / 1000);
                                            statisticheSingle.workCounter = 1;
                                            statisticheSingle.workXY_T1 = (long)xyTot_T1;
                                            xyTot_T1 = 0;
                                            statisticheSingle.workXY_T2 = (long)xyTot_T2;
                                            xyTot_T2 = 0;
                                            statisticheSingle.workX = (long)xTot;
                                            xTot = 0;
                                            statisticheSingle.workY = (long)yTot;
                                            yTot = 0;
                                            statisticheSingle.workZ = (long)zTot;
                                            zTot = 0;
                                            statisticheSingle.workW = (long)wTot;
                                            wTot = 0;
                                            statisticheSingle.workU = (long)uTot;
                                            uTot = 0;
                                            statisticheSingle.workV = (long)vTot;
                                            vTot = 0;
                                            statisticheSingle.workC = (long)cTot;
                                            cTot = 0;

                                            // The per-job CSV is written first, then the
                                            // cumulative statistics and the cumulative CSV, all
                                            // from the values just updated.
                                            SaveListStatSingle(STATISTICFILECSVSINGLE);
                                            SaveStat();
                                            SaveListStat(STATISTICFILECSV);
                                        }

                                        // tWaitCompare is reset only in the end-of-operation case,
                                        // not in the busy cases above.
                                        tWaitCompare = 0;
                                    }
                // Pumps pending Windows messages and yields 1 ms, so the user interface keeps
                // working while a caller keeps sending 'G67 O1' in a loop.
                Application.DoEvents();
                Thread.Sleep(1);
            }
            else
            {
                // Every command other than '*' and 'G67 O1' goes on to ParseCmd.
                bRet = true;
            }
            try {
                // A false result from ListRemove sets status 0x80000000 and error 10 and skips
                // parsing and sending. Any exception thrown by it is swallowed and processing
                // continues as if it had succeeded.
                if (! ListRemove())
                {
                    stato = 0x80000000;
                    fError = 10;
                    goto L10;

                }
            } catch
            {

            }
            #region INIZIO_ELABORAZIONE_COMANDO_CNC
            // ParseCmd can rewrite Comando through ref, and its output replaces the reply. When it
            // returns false, nothing is sent and Risposta keeps that output instead of "$".
            if (bRet)
            {
                string CmdOut;
                bRet = ParseCmd(ref Comando, out CmdOut);
                Risposta.Clear();
                Risposta.Append(CmdOut);
            }
            if (bRet)
            {
                // An empty command after parsing sends nothing but still gets the "$" reply below.
                if (Comando != "")
                {
                    bool init_ret;
                    // When ParseCmd queued extra commands, the main command goes first, followed
                    // by mCommand[0] to mCommand[multicommand-1]. For example, multicommand = 2
                    // sends three commands in order. multicommand is reset to 0 on success and on
                    // failure, so the queue is never sent twice.
                    if (multicommand > 0)
                    {
                        init_ret = InterIso_spedisciComando(Comando, ref stato);
                        if (!init_ret)
                        {
                            // Error 11 means the main command failed, and error 12 means one of
                            // the queued extras failed. Commands already sent are not undone.
                            fError = 11;
                            multicommand = 0;
                            goto L10;
                        }
                        for (int i = 0; i < multicommand; i++)
                        {
                            init_ret = InterIso_spedisciComando(mCommand[i], ref stato);
                            if (!init_ret)
                            {
                                fError = 12;
                                multicommand = 0;
                                goto L10;
                            }
                        }
                        multicommand = 0;
                    }
                    else
                    {
                        init_ret = true;
                        init_ret = InterIso_spedisciComando(Comando, ref stato);
                    }
                    // On the multi-command path every failure has already jumped to L10, so error
                    // 13 comes only from the single-command send.
                    if (!init_ret)
                    {
                        fError = 13;
                        goto L10;
                    }
                }
                // A successful send replaces the ParseCmd output with "$".
                Risposta.Clear();
                Risposta.Append("$");
            }
        #endregion

        // Every local path that passed the handle check joins here. The reply is finished and the
        // controller state is checked.
        L10:;
            if (fManuale)
            {
                // In manual mode each "$" in the reply becomes "_", which also covers the "$" set
                // by the '*' and 'G67 O1' shortcuts.
                Risposta.Replace('$', '_');
            }
            // The short pause and message pump come before the emergency flag and ISO error class
            // are read, so those two values are read after the command has been handed over.
            Thread.Sleep(5);
            Application.DoEvents();
            bEmer = GetEmergency(h1);
            iErrClass = GetIsoErrorClass(h1);

            #region	FINE_ELABORAIONE_COMANDO_CNC
            // Fault handling depends on the board: this branch covers T1100_6_EXT_IP boards, the
            // next covers T1110, and on any other board stato is returned without checks or status
            // lines.
            if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
            {
                // The fault test runs only outside start-up. It fires on any flag from the special
                // emergency list, the emergency input, an ISO error class above 0, or an internal
                // error from this call. The non-short-circuit '|' still reads bEmer after the
                // emergency list has been read.
                if (!fStartUp && (((stateSpecial = GetEmergencyListSpecial(h1, &extErrCodes)) != 0) | bEmer | (iErrClass > 0) || fError > 0))
                {
                    bool dbSendCfg = false;
                    int[] errVal = new int[3];
                    // A clear CONNECTION bit counts as connected. A set bit later adds bit 31 to
                    // the error mask and makes the CONNECT counters get printed.
                    connected = ((stateSpecial & CONNECTION) == 0);
                    // The fault response stops work on the controller, sets the emergency flag and
                    // returns 0x00010000, which overrides an earlier 0x00020000 or 0x80000000.
                    SetWork(h1, false);
                    emergency = true;
                    stato = 0x00010000;
                    fFigura = false;
                    fTrajRun = false;
                    fWaitEnd = false;
                    // A load or unload phase between 1 and 100 is moved to 100. Values of 0, below
                    // 0 or above 100 stay unchanged, so for example 37 becomes 100 and 150 stays
                    // 150.
                    if (fCarico > 0 && fCarico <= 100)
                        fCarico = 100;
                    if (fScarico > 0 && fScarico <= 100)
                        fScarico = 100;
                    // Both clamp outputs are switched off, and the Hiwin zero references, conveyor
                    // measurement, tool probing and M selection are cleared.
                    ResetOut(Output2Output((uint)TBeldenoBoardIOType.OUT_XCLAMP));
                    ResetOut(Output2Output((uint)TBeldenoBoardIOType.OUT_YCLAMP));
                    _zeroHiwinX = 0;
                    _zeroHiwinY = 0;
                    if (fConveyorLenght > 0)
                    {
                        fConveyorLenght = 0;
                    }
                    inTastatura = 0;
                    qualeM = 0;
                    // On Geminus machines the large-sheet and left/right reservation flags are
                    // dropped together with the work flags.
                    if (fGeminus)
                    {
                        fFoglioMaxi = fEnablePrenotazione = fPrenotaDX = fPrenotaSX = false;
                    }
                    inWorkSX = inWorkDX = inWork = false;

                    #region SELNOVEL_ERROR_CODES
                    // The bitmask is built only while it is 0, so the first fault's bits persist
                    // until something elsewhere clears normalSelnovel.
                    if (normalSelnovel == 0)
                    {
                        // A set CONNECTION bit maps to bit 31 of normalSelnovel before the board's
                        // own codes are read.
                        if (!connected)
                        {
                            normalSelnovel = set_bit(normalSelnovel, 31);
                        }

                        int FenmevioErrCode;
                        // Eight queries are made. Index -1 returns general codes, 0 to 3 return
                        // per-channel codes, and 4 to 6 return codes whose meaning depends on the
                        // sub-board. The same errVal array is passed each time and read after each
                        // call. ErrCodeExtra is overwritten by every non-zero code, so only the
                        // last one survives as "index;code;v0;v1;v2".
                        for (short eTrial = -1; eTrial < 7; eTrial++)
                        {
                            FenmevioErrCode = GetErrorCodes(h1, eTrial, errVal);
                            if (eTrial == -1)
                            {
                                if (FenmevioErrCode != 0)
                                {
                                    dbSendCfg = true;
                                    ErrCodeExtra = (eTrial.ToString() + ";" + FenmevioErrCode.ToString() + ";" + errVal[0].ToString() + ";" + errVal[1].ToString() + ";" + errVal[2].ToString());
                                    // General codes map to fixed bits. Codes 17 to 24 set bits 20
                                    // to 27, codes 25 to 28 set bits 33 to 36, and code 1 uses
                                    // errVal[0] to choose bits 29 and 30 or bit 28. Code 6 sets no
                                    // bit. Any unlisted code sets bit 63.
                                    switch (FenmevioErrCode)
                                    {
                                        case 5:
                                            // Code 5 sets bit 31 for the X or Y axis and the bit
                                            // at index statOutputMax for the W or C axis. Any
                                            // other axis sets no bit.
                                            if ((errVal[0] == (int)TAxe.ASSEX) || (errVal[0] == (int)TAxe.ASSEY))
                                            {
                                                normalSelnovel = set_bit(normalSelnovel, 31);
                                            }
                                            else if ((errVal[0] == (int)TAxe.ASSEW) || (errVal[0] == (int)TAxe.ASSEC))
                                            {
                                                normalSelnovel = set_bit(normalSelnovel, (byte)statOutputMax);
                                            }
                                            break;
                                        case 17:
                                            normalSelnovel = set_bit(normalSelnovel, 20);
                                            break;
                                        case 18:
                                            normalSelnovel = set_bit(normalSelnovel, 21);
                                            break;
                                        case 19:
                                            normalSelnovel = set_bit(normalSelnovel, 22);
                                            break;
                                        case 20:
                                            normalSelnovel = set_bit(normalSelnovel, 23);
                                            break;
                                        case 21:
                                            normalSelnovel = set_bit(normalSelnovel, 24);
                                            break;
                                        case 22:
                                            normalSelnovel = set_bit(normalSelnovel, 25);
                                            break;
                                        case 23:
                                            normalSelnovel = set_bit(normalSelnovel, 26);
                                            break;
                                        case 24:
                                            normalSelnovel = set_bit(normalSelnovel, 27);
                                            break;
                                        case 25:
                                            normalSelnovel = set_bit(normalSelnovel, 33);
                                            break;
                                        case 26:
                                            normalSelnovel = set_bit(normalSelnovel, 34);
                                            break;
                                        case 27:
                                            normalSelnovel = set_bit(normalSelnovel, 35);
                                            break;
                                        case 28:
                                            normalSelnovel = set_bit(normalSelnovel, 36);
                                            break;
                                        case 1:
                                            if (errVal[0] == 1)
                                            {
                                                normalSelnovel = set_bit(normalSelnovel, 29);
                                                normalSelnovel = set_bit(normalSelnovel, 30);
                                            }
                                            else if (errVal[0] == 2)
                                            {
                                                normalSelnovel = set_bit(normalSelnovel, 28);
                                            }
                                            break;
                                        case 6:
                                            break;
                                        default:
                                            normalSelnovel = set_bit(normalSelnovel, 63);
                                            break;
                                    }
                                }
                            }
                            else if (eTrial < 4)
                            {
                                if (FenmevioErrCode != 0)
                                {
                                    dbSendCfg = true;
                                    ErrCodeExtra = (eTrial.ToString() + ";" + FenmevioErrCode.ToString() + ";" + errVal[0].ToString() + ";" + errVal[1].ToString() + ";" + errVal[2].ToString());
                                    // Per-channel codes set bit channel plus an offset: code 11
                                    // adds 0, code 14 adds 4, code 13 adds 8, code 15 adds 12 and
                                    // code 12 adds 16. For example, code 13 on channel 2 sets bit
                                    // 10. The bit is set only when errVal[0] is positive.
                                    switch (FenmevioErrCode)
                                    {
                                        case 11:
                                            if (!fSistemaHiwin)
                                            {
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)eTrial);
                                            }
                                            else
                                            {   // Codici di errore per l'uscita braccio alimentatore Beldeno/Hiwin
                                                if (errVal[0] > 0)
                                                {
                                                    // On Hiwin systems, code 11 on channels 0 and 1 also
                                                    // checks the two feed-arm position inputs. If either
                                                    // input reads false, bit 16 or 17 is set (the same
                                                    // bits as code 12) instead of bit 0 or 1.
                                                    switch (eTrial)
                                                    {
                                                        case 0:
                                                            if (!ReadInput(Input2Input((uint)TBeldenoBoardIOType.IN_FEEDARMBACK)) ||
                                                                !ReadInput(Input2Input((uint)TBeldenoBoardIOType.IN_FEEDARMFRONT)))
                                                            {
                                                                normalSelnovel = set_bit(normalSelnovel, (byte)(eTrial + 16));
                                                            }
                                                            else
                                                            {
                                                                normalSelnovel = set_bit(normalSelnovel, (byte)eTrial);
                                                            }
                                                            break;
                                                        case 1:
                                                            if (!ReadInput(Input2Input((uint)TBeldenoBoardIOType.IN_FEEDSUCKINGARMFRONT)) ||
                                                                !ReadInput(Input2Input((uint)TBeldenoBoardIOType.IN_FEEDSUCKINGARMBACK)))
                                                            {
                                                                normalSelnovel = set_bit(normalSelnovel, (byte)(eTrial + 16));
                                                            }
                                                            else
                                                            {
                                                                normalSelnovel = set_bit(normalSelnovel, (byte)eTrial);
                                                            }
                                                            break;
                                                        default:
                                                            normalSelnovel = set_bit(normalSelnovel, (byte)eTrial);
                                                            break;
                                                    }
                                                }
                                            }
                                            break;
                                        case 14:
                                            if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(eTrial + 4));
                                            break;
                                        case 13:
                                            if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(eTrial + 8));
                                            break;
                                        case 15:
                                            if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(eTrial + 12));
                                            break;
                                        case 12:
                                            if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(eTrial + 16));
                                            break;
                                        default:
                                            normalSelnovel = set_bit(normalSelnovel, 63);
                                            break;
                                    }
                                }
                            }
                            else if (eTrial < 6)
                            {
                                // Indexes 4 and 5 use bit 40 + (index - 4) plus the same offsets
                                // as the per-channel table. For example, code 15 at index 5 sets
                                // bit 40 + 1 + 12 = 53. Only the listed sub-boards are decoded, so
                                // on any other sub-board these codes set no bit.
                                if (_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD || _subBoard==TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                {
                                    if (FenmevioErrCode != 0)
                                    {
                                        dbSendCfg = true;
                                        ErrCodeExtra = (eTrial.ToString() + ";" + FenmevioErrCode.ToString() + ";" + errVal[0].ToString() + ";" + errVal[1].ToString() + ";" + errVal[2].ToString());
                                        switch (FenmevioErrCode)
                                        {
                                            case 11:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4)));
                                                break;
                                            case 14:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 4));
                                                break;
                                            case 13:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 8));
                                                break;
                                            case 15:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 12));
                                                break;
                                            case 12:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 16));
                                                break;
                                            default:
                                                normalSelnovel = set_bit(normalSelnovel, 63);
                                                break;
                                        }
                                    }
                                }
                                // EI0400 sub-boards use their own table: code 10 takes offset 0,
                                // code 16 offset 4, codes 11 and 12 offset 16, code 20 offset 20,
                                // and code 6 sets the statOutputMax bit. For code 15 any non-zero
                                // errVal[0] counts, including negative values.
                                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP)
                                {
                                    if (FenmevioErrCode != 0)
                                    {
                                        dbSendCfg = true;
                                        ErrCodeExtra = (eTrial.ToString() + ";" + FenmevioErrCode.ToString() + ";" + errVal[0].ToString() + ";" + errVal[1].ToString() + ";" + errVal[2].ToString());
                                        switch (FenmevioErrCode)
                                        {
                                            case 10:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4)));
                                                break;
                                            case 16:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 4));
                                                break;
                                            case 13:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 8));
                                                break;
                                            case 15:
                                                if (errVal[0] != 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 12));
                                                break;
                                            case 11:
                                            case 12:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 16));
                                                break;
                                            case 20:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 20));
                                                break;
                                            case 6:
                                                normalSelnovel = set_bit(normalSelnovel, (byte)statOutputMax);
                                                break;
                                            default:
                                                normalSelnovel = set_bit(normalSelnovel, 63);
                                                break;
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Index 6 starts at bit 42. EI0800 sub-boards use the per-channel
                                // table. Every other sub-board uses the EI0400-style table without
                                // code 20, so for example code 16 there sets bit 42 + 4 = 46.
                                if (_subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                {
                                    if (FenmevioErrCode != 0)
                                    {
                                        dbSendCfg = true;
                                        ErrCodeExtra = (eTrial.ToString() + ";" + FenmevioErrCode.ToString() + ";" + errVal[0].ToString() + ";" + errVal[1].ToString() + ";" + errVal[2].ToString());
                                        switch (FenmevioErrCode)
                                        {
                                            case 11:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4)));
                                                break;
                                            case 14:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 4));
                                                break;
                                            case 13:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 8));
                                                break;
                                            case 15:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 12));
                                                break;
                                            case 12:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 16));
                                                break;
                                            default:
                                                normalSelnovel = set_bit(normalSelnovel, 63);
                                                break;
                                        }
                                    }
                                }
                                else
                                {
                                    if (FenmevioErrCode != 0)
                                    {
                                        dbSendCfg = true;
                                        ErrCodeExtra = (eTrial.ToString() + ";" + FenmevioErrCode.ToString() + ";" + errVal[0].ToString() + ";" + errVal[1].ToString() + ";" + errVal[2].ToString());
                                        switch (FenmevioErrCode)
                                        {
                                            case 10:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4)));
                                                break;
                                            case 16:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 4));
                                                break;
                                            case 13:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 8));
                                                break;
                                            case 15:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 12));
                                                break;
                                            case 11:
                                            case 12:
                                                if (errVal[0] > 0) normalSelnovel = set_bit(normalSelnovel, (byte)(40 + (eTrial - 4) + 16));
                                                break;
                                            case 6:
                                                normalSelnovel = set_bit(normalSelnovel, (byte)statOutputMax);
                                                break;
                                            default:
                                                normalSelnovel = set_bit(normalSelnovel, 63);
                                                break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    #endregion


                    // The error string starts with normalSelnovel in decimal, then "-10/" with the
                    // internal error, its two values and text, and only this form is logged.
                    // Otherwise it carries the ISO error class, code, line and value, for example
                    // "4-2/7/15/0".
                    if (fError > 0)
                    {
                        CodeErrorStr = normalSelnovel.ToString() + "-10/" + fError.ToString() + "/" + fErrorVal1.ToString() + "/" + fErrorVal2.ToString() + "/" + fErrorStr;
                        Log(CodeErrorStr);
                    }
                    else
                    {
                        CodeErrorStr = normalSelnovel.ToString() + "-" + GetIsoErrorClass(h1).ToString() + "/" + GetIsoErrorCode(h1).ToString() + "/" + GetIsoErrorIsoLine(h1).ToString() + "/" + GetIsoErrorValue(h1).ToString();
                    }
                    fStampa = true;
                    // The controller is stopped, work is switched off and the ISO list is reset.
                    // fForceWrite then guarantees that the report block below runs, since fStampa
                    // was set just before.
                    StopAll(h1);
                    SetWork(h1, false);
                    ResetIsoList(h1);
                    fForceWrite = true;
                }
                else
                {
                    // Without a fault the emergency flag is cleared, but only on this board type.
                    emergency = false;
                }

                // Outside a fault this runs only in start-up or command-reporting mode with
                // fStampa set, which is the same gate as the TX line.
                if ((!(!fForceWrite && !fStartUp) || (fReportMask & DEF_REPORT_CMD) != 0) && fStampa)
                {
                    dbgStr = "RX:";
                    dbgStr += Risposta?.ToString();
                    ReportCmd(dbgStr, true);

                    // The STATUS line holds these fields separated by ';': status, error mask,
                    // last extra code, extended codes, emergency, internal error, ISO class, the
                    // interpreter flags, override, trajectory entity and the two timers. X8 pads
                    // to at least eight hex digits, so a mask with bit 40 set prints as 11 digits.
                    // Each timer prints 0 unless its print flag is set.
                    dbgStr = "STATUS:n." + nCmd + ":" +
                            stato.ToString("X8") + ";" +
                            normalSelnovel.ToString("X8") + ";" +
                            ErrCodeExtra + ";" +
                            extErrCodes.ToString("X8") + ";" +
                            bEmer.ToString() + ";" +
                            fError.ToString() + ";" +
                            iErrClass.ToString() + ";" +
                            GetInterpOn(h1).ToString() + ";" +
                            GetInterpEnd(h1).ToString() + ";" +
                            GetInterpRun(h1).ToString() + ";" +
                            GetInterpEmpty(h1).ToString() + ";" +
                            GetInterpHold(h1).ToString() + ";" +
                            GetInterpUpDown(h1).ToString() + ";" +
                            GetOverrideValue(h1, 0).ToString() + ";" +
                            TrajGetEntity(h1) + ";" +
                            (fWaitEndPrint ? tWaitEnd : 0).ToString() + ";" +
                            ((uint)(fTrajRunPrint ? tTrajRun : 0)).ToString();
                    ReportCmd(dbgStr, true);
                    // The four counters from GetStats are printed only when the CONNECTION bit is
                    // set, which is the disconnected case according to the test above.
                    if (!fStartUp && ((stateSpecial & CONNECTION) == CONNECTION))
                    {
                        uint cntTX, cntRX, cntTO, cntCRC;
                        GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                        dbgStr = "CONNECT:" + cntTX.ToString() + "/" + cntRX.ToString() + "/" + cntTO.ToString() + "/" + cntCRC.ToString() + "/" + TrajGetEntity(h1).ToString();
                        ReportCmd(dbgStr, true);
                    }
                    // The ISO error class is read again here instead of reusing iErrClass, so this
                    // line reflects the controller state after the stop and reset above.
                    if (GetIsoErrorClass(h1) > 0)
                    {
                        dbgStr = "ISOERR:" +
                                 GetIsoErrorClass(h1).ToString() + ";" +
                                 GetIsoErrorCode(h1).ToString() + ";" +
                                 GetIsoErrorValue(h1).ToString() + ";" +
                                 GetIsoErrorIsoLine(h1).ToString();
                        ReportCmd(dbgStr, true);
                    }

                    // Both print flags are cleared after a report, so each timer value appears in
                    // at most one STATUS line until something sets its flag again.
                    fWaitEndPrint = false;
                    fTrajRunPrint = false;
                }
                #endregion
            }
            else if (board == TBoardType.BOARDTYPE_T1110)
            {
                // T1110 boards report through GetEmergencyList into the 32-bit extIntErrCodes.
                // extErrCodes stays 0 here but is still printed. This path does not build
                // normalSelnovel and does not clear the emergency flag.
                if (!fStartUp && (((stateSpecial = GetEmergencyList(h1, &extIntErrCodes)) != 0) | bEmer | (iErrClass > 0) || fError > 0))
                {
                    // CodeErrorCount counts every call that finds a fault on this board. Unlike
                    // the other board branch, this one neither stops the controller nor switches
                    // off work or clamps.
                    CodeErrorCount++;
                    stato = 0x00010000;
                    fFigura = false;
                    fTrajRun = false;
                    fWaitEnd = false;
                    if (fError > 0)
                    {
                        // Here the error string starts with the raw stateSpecial word in decimal,
                        // and the internal-error form has no text part and is not logged.
                        CodeErrorStr = stateSpecial.ToString() + "-10/" + fError.ToString() + "/" + fErrorVal1.ToString() + "/" + fErrorVal2.ToString();
                    }
                    else
                    {
                        CodeErrorStr = stateSpecial.ToString() + "-" + GetIsoErrorClass(h1).ToString() + "/" + GetIsoErrorCode(h1).ToString() + "/" + GetIsoErrorIsoLine(h1).ToString() + "/" + GetIsoErrorValue(h1).ToString();
                    }
                    fStampa = true;
                    ResetIsoList(h1);
                    fForceWrite = true;
                }

                if ((!(!fForceWrite && !fStartUp) || (fReportMask & DEF_REPORT_CMD) != 0) && fStampa)
                {
                    dbgStr = "RX:";
                    dbgStr += Risposta?.ToString();
                    ReportCmd(dbgStr, true);

                    // The T1110 STATUS line has no error mask, extra code or trajectory entity,
                    // and its second field is the raw stateSpecial word.
                    dbgStr = "STATUS:n." + nCmd + ":" +
                            stato.ToString("X8") + ";" +
                            stateSpecial.ToString("X8") + ";" +
                            extErrCodes.ToString("X8") + ";" +
                            bEmer.ToString() + ";" +
                            fError.ToString() + ";" +
                            iErrClass.ToString() + ";" +
                            GetInterpOn(h1).ToString() + ";" +
                            GetInterpEnd(h1).ToString() + ";" +
                            GetInterpRun(h1).ToString() + ";" +
                            GetInterpEmpty(h1).ToString() + ";" +
                            GetInterpHold(h1).ToString() + ";" +
                            GetInterpUpDown(h1).ToString() + ";" +
                            GetOverrideValue(h1, 0).ToString() + ";" +
                            (fWaitEndPrint ? tWaitEnd : 0).ToString() + ";" +
                            ((uint)(fTrajRunPrint ? tTrajRun : 0)).ToString();
                    ReportCmd(dbgStr, true);
                    if (!fStartUp && ((stateSpecial & CONNECTION) == CONNECTION))
                    {
                        uint cntTX, cntRX, cntTO, cntCRC;
                        GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                        dbgStr = "CONNECT:" + cntTX.ToString() + "/" + cntRX.ToString() + "/" + cntTO.ToString() + "/" + cntCRC.ToString() + "/" + TrajGetEntity(h1).ToString();
                        ReportCmd(dbgStr, true);
                    }
                    if (GetIsoErrorClass(h1) > 0)
                    {
                        dbgStr = "ISOERR:" +
                                 GetIsoErrorClass(h1).ToString() + ";" +
                                 GetIsoErrorCode(h1).ToString() + ";" +
                                 GetIsoErrorValue(h1).ToString() + ";" +
                                 GetIsoErrorIsoLine(h1).ToString();
                        ReportCmd(dbgStr, true);
                    }

                    fWaitEndPrint = false;
                    fTrajRunPrint = false;
                }
            }

            // A fault on either checked board returns 0x00010000. Error 10 from ListRemove is a
            // fault as well, so 0x80000000 is returned only during start-up or on other board
            // types.
            return stato;
        }

        #region FUNZIONI SUPPLEMENTARI

        // Arrotonda i valori specificati in ingresso secondo la precisione dei movimenti macchina.
        // Serve per mandare alla dll le quote della stessa precisione richiesta da Beldeno.
        public static double TOPRECISION(double v) { return TOPRECISION((float)v); }
        /// <summary>
        /// Scales by powerConst[PRECISION], adds 0.5 with the sign of v so halves round away from
        /// zero, truncates through long and scales back. With a factor of 100, 1.236 gives 123.6 +
        /// 0.5 = 124.1, which becomes 124 and then 1.24, and -1.236 gives -124.1, which becomes
        /// -124 and then -1.24. The double overload goes through float first, so inputs keep only
        /// float precision.
        /// </summary>
        public static double TOPRECISION(float v) { return (1.0 * (long)(v * powerConst[(int)PRECISION] + (v < 0 ? -0.5f : 0.5f))) / (double)powerConst[(int)PRECISION]; }

        /// <summary>
        /// Only writes the "TCP CLOSE" report line; client and clientStream are left as they are.
        /// </summary>
        public static void TCP_Close()
        {
            ReportCmd("TCP CLOSE", true);
        }

        #endregion

        #region VARIABILI (LoadDataTCP)
        /// <summary>
        /// Reloads the general data and pushes it to the controller: backlash offsets, gains,
        /// probing time and, on T1100_6_EXT_IP boards other than the old sub-board, look-ahead and
        /// the coil table.
        /// </summary>
        public static void LoadDataTCP()
        {
            ReportCmd("Load Data TCP", true);

            // LoadDataGen runs before the setters that read OffsetX, the Kp values and the probing
            // settings.
            LoadDataGen();
            SetGioco(OffsetX, OffsetY);
            // Each blade gain overrides the normal gain unless it is 0. For example, KpxLama = 0
            // with Kpx = 12 sends 12. The cast to int drops any fraction.
            SetKP((int)(KpxLama == 0 ? Kpx : KpxLama), (int)(KpyLama == 0 ? Kpy : KpyLama));
            SetTimeTastatura(configurazioneBeldeno.Tastatore.TempoImpegnoMicro);
            if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
            {
                if (!(_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD))
                {
                    // Look-ahead is enabled only when fEnableLookahead equals exactly 1, and the
                    // coil table is sent only when fCoil is set.
                    SetLookahead(fEnableLookahead == 1);
                    if (fCoil)
                        SetCoilTab();
                }
            }
        }
        #endregion
    }
}
