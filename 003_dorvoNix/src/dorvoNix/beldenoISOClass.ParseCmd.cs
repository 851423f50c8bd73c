/*
 * Turns one text line from a host into either an immediate action on a motion board or a rewritten
 * board command for the caller to queue. ParseCmd first lets bare coordinate lines through while a
 * figure is streaming. It then tests a fixed else-if chain of control characters, PLC codes,
 * keywords, G, S, M, @ and T words and bare coordinates, so the first test that matches decides
 * the line. Immediate branches call board functions on h1, h_exp or h_expIO1 and fill Risposta.
 * Queuing branches rewrite Comando, may put follow-on lines in mCommand with their count in
 * multicommand, and return true. Shared static flags such as qualeM, inTastatura, fCarico and ovr
 * let one command arm a state that a later poll command reads back.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;


using System.Linq;


using System.Threading;



namespace dorvoNix
{ 
    public partial class beldenoISOClass : IISOClass
    {
        #region ISO


        /// <summary>
        /// Parses one command line from the host, acts on the board for immediate commands, and may
        /// rewrite Comando into the board-level command to queue. A true return means the caller
        /// should queue the rewritten Comando, plus multicommand extra lines taken from mCommand. A
        /// false return means the command was fully handled here, and Risposta holds any reply. An
        /// empty Risposta means no acknowledgement was produced.
        /// </summary>
        static unsafe public bool ParseCmd(ref string Comando, out string Risposta)
        {
            // A branch that never sets ret leaves it false, so the line counts as fully handled
            // here even when Comando was rewritten. Only branches that set ret to true hand
            // Comando, and any mCommand lines, back to the caller for queuing.
            bool ret = false;
            // Every prefix test passes val as an out argument, so each failed test overwrites it
            // too. A branch may rely only on the value written by its own matching test, and
            // further tests inside the branch overwrite val again, as in G6, G51 and G501.
            float val;
            // val2 to val4 receive secondary words such as L, K and P, and the per-axis G52
            // values. This keeps their parsing apart from val, which some branches still need
            // afterwards.
            float val2, val3, val4;
            // valDummy receives the output of tests where only the presence of a letter matters,
            // as in G50, G51 and G54, so those tests leave val untouched.
            float valDummy;

            // Jog_vel stays 0 when a G6 line has no F word, and StartJog then receives a speed of
            // 0 for every axis in that line.
            float Jog_vel = 0.0f;

            // Comando must hold at least one char, because indexing Comando[0] on an empty string
            // throws IndexOutOfRangeException. Risposta is assigned before the figure-streaming
            // shortcut, which can return before any other branch runs.
            Risposta = "";

            // While a figure is being streamed, bare coordinate lines that start with X or Y are
            // sent straight to G0G1 with the last motion code. This skips the whole dispatch chain
            // below. The check must stay first, because the later branches would match the same
            // text by other prefixes.
            if (fFigura && (Comando[0] == 'X' || Comando[0] == 'Y'))
                if (
                    (ip_ConvRigaASCII_NUM(out val, Comando, "X") == 1) ||
                    (ip_ConvRigaASCII_NUM(out val, Comando, "Y") == 1) ||
                    (ip_ConvRigaASCII_NUM(out val, Comando, "Z") == 1) ||
                    (ip_ConvRigaASCII_NUM(out val, Comando, "W") == 1) ||
                    (ip_ConvRigaASCII_NUM(out val, Comando, "C") == 1) ||
                    (ip_ConvRigaASCII_NUM(out val, Comando, "U") == 1) ||
                    (ip_ConvRigaASCII_NUM(out val, Comando, "V") == 1) ||
                    (ip_ConvRigaASCII_NUM(out val, Comando, "F") == 1)
                )
                {
                    // lastCmd holds the last G0 or G1 seen. A coordinate-only line inherits that
                    // motion mode.
                    ret = G0G1(ref Comando, lastCmd);
                    // "$" is the acknowledgement only when nothing was queued. A queued move is
                    // acknowledged by the caller once it is executed.
                    if (!ret) Risposta = "$";
                    // When none of the eight letters parses a number, control falls through to the
                    // full chain below. A bare "X" with no value is then handled like any other
                    // line.
                    return (ret);
                }

            #region General

            // Single control characters select the status, pause, resume and start commands. The
            // comparisons are against char codes, not digits.
            if (Comando[0] == 1)
            {
                // The first field of the status reply is "?00" or "?32". Outside ISO mode it is
                // always "?00". Inside ISO mode it is "?00" only while the interpolator is on
                // hold.
                if (inISO)
                {
                    // GetInterpHold reads the interpolator hold on h1. The resume command clears
                    // the same hold with ResetHold, so a status poll after resume reports "?32" in
                    // ISO mode.
                    if (GetInterpHold(h1)) Risposta = "?00"; else Risposta = "?32";
                }
                else
                    Risposta = "?00";

                // Each axis reports "32" when its calibration flag is not set and "00" when it is.
                Risposta +=
                    "X" + (GetACalibration(h1, ASSEX) ? "32" : "00") +
                    "Y" + (GetACalibration(h1, ASSEY) ? "32" : "00") +
                    "Z" + (GetACalibration(h1, ASSEZ) ? "32" : "00") +
                    "W" + (checkFresaPark() ? ((GetACalibration(h1, ASSEW)) ? "32" : "00") : "32");

                // In every field built this way, a true GetACalibration gives "32" and a false one
                // gives "00". For W the flag is read only when checkFresaPark() is true, and
                // otherwise the field is a fixed "32".
                if (fSistema)
                {
                    // With TipoTappeto zero there is no C axis to report, so C is reported as
                    // "32".
                    if (TipoTappeto == 0)       // no pinza
                        Risposta += "C32";
                    else
                    {
                        // On the T1110 the C axis lives on the expansion handle h_exp. On the
                        // T1100 it is on the main handle h1. Any other board type appends no C
                        // field at all.
                        if (board == TBoardType.BOARDTYPE_T1110)
                            Risposta += "C" + (GetACalibration(h_exp, ASSEC) ? "32" : "00");
                        else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            Risposta += "C" + (GetACalibration(h1, ASSEC) ? "32" : "00");
                    }
                }
                else
                {
                    // Without fSistema the C axis is absent and always reports "32".
                    Risposta += "C32";
                }
                // U and V are read on milling setups only. Otherwise the fixed text "U32V32" keeps
                // the reply the same length, three chars per axis.
                if (fFresa)
                {
                    Risposta += "U" + (GetACalibration(h1, ASSEU) ? "32" : "00");
                    Risposta += "V" + (GetACalibration(h1, ASSEV) ? "32" : "00");
                }
                else Risposta += "U32V32";

                // The status reply ends with "$", the terminator that most replies in this method
                // carry. The position replies of commands 23 and 28 are the exceptions.
                Risposta += "$";

            }
            else if (Comando[0] == 2)
            {
                // Pause. It only acts while the board is in work state. Otherwise no reply is
                // produced.
                if (GetWork(h1))
                {
                    // DEF_OVRDLL chooses between ramping the override value from here and using
                    // the board's own pause. Resume and ESC test the same switch, so the three
                    // commands stay in step.
                    if (DEF_OVRDLL)
                    {
                        // ovr == 0 marks "not yet paused by override". A second pause while
                        // already ramped down does nothing.
                        if (ovr == 0)
                        {
                            // Ramps the override down from lastOvr in steps. The steps sum to 100,
                            // so any override up to 100 reaches 0. Example: lastOvr 40 gives 35,
                            // 30, 25, 20, 15, 10, 5, 0, then stays at 0.
                            short[] step = { 5, 5, 5, 5, 5, 5, 5, 5, 10, 10, 10, 15, 15 }; ovr = lastOvr;

                            // wait is a float so it can drop below zero before the clamp. ovr
                            // keeps the pre-pause override so that resume can ramp back up to it
                            // and ESC can restore it in one step.
                            float wait = ovr;
                            // All thirteen steps always run. Once wait reaches 0, the remaining
                            // iterations keep writing 0 to the board.
                            for (short j = 0; j < step.Length; j++)
                            {
                                wait -= step[j];
                                // Clamped at zero so the cast to ushort never wraps to a large
                                // value.
                                if (wait < 0) wait = 0;
                                // Commands are blocked around each override write. The previous
                                // blocked state is restored, not forced to false.
                                bool s = GetBlockedCmd(h1);
                                SetBlockedCmd(h1, true);
                                // Only override channel 0 is ramped here. The &30 command writes
                                // channels 0 and 2 together.
                                SetOverrideValue(h1, 0, (ushort)wait);
                                SetBlockedCmd(h1, s);
                            }
                        }
                    }
                    else
                    {
                        // Without the override DLL path, the board's own pause is used and output
                        // 11 of the turret signals the paused state.
                        PauseOverride(h1);
                        // Turret output 11 is switched off again by resume, so it follows the
                        // paused state in both override modes.
                        SetTorretta(11, true);
                    }

                    // The reply is sent in both override modes, but only when GetWork(h1) reported
                    // the work state.
                    Risposta = "$";
                }

            }
            else if (Comando[0] == 3)
            {
                // Outside the work state, resume does nothing and sends no reply, the same as
                // pause.
                if (GetWork(h1))
                {
                    // Resume clears an interpolator hold first, then deals with an end-of-piece
                    // pause or the override ramp.
                    if (GetInterpHold(h1))
                    {
                        // Clearing the interpolator hold does not depend on the end-of-piece or
                        // override handling below, so one resume can release a hold and a pause
                        // together.
                        ResetHold(h1);
                        SetTorretta(11, false);
                    }
                    // An end-of-piece pause (set when '~' reported PFP) is released by clearing
                    // both the request and the status bits in the PLC.
                    if (fHold)
                    {
                        fHold = false;
                        // Bit2Bit turns each plcBit value into the form PLCResetBit takes. The
                        // request bit is cleared before the status bit, and output 11 is switched
                        // off afterwards.
                        PLCResetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_RIC_PAUSA_FINE_PEZZO));
                        PLCResetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_PAUSA_FINE_PEZZO));
                        SetTorretta(11, false);
                    }
                    else if (DEF_OVRDLL)
                    {
                        // ovr != 0 marks a pause done by the override ramp. It is ramped back up
                        // and then cleared so a second resume does nothing.
                        if (ovr != 0)
                        {
                            // Twenty steps of 5 reach 100. The ramp stops at ovr because each
                            // value is clamped to it. Example: ovr 40 gives 5, 10 … 40, then stays
                            // at 40 for the remaining steps.
                            short[] step = { 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5 };

                            // The ramp starts from 0, the value the pause ramp left on channel 0.
                            float wait = 0;
                            for (short j = 0; j < step.Length; j++)
                            {
                                wait += step[j];
                                if (wait > ovr) wait = ovr;
                                bool s = GetBlockedCmd(h1);
                                SetBlockedCmd(h1, true);
                                SetOverrideValue(h1, 0, (ushort)wait);
                                SetBlockedCmd(h1, s);
                            }
                            // Clearing ovr re-arms the pause ramp, whose guard is ovr == 0. A
                            // second resume in a row therefore skips the ramp.
                            ovr = 0;
                        }
                    }
                    else
                    {
                        // With the vacuum off, resuming is deferred. fFresaOn is set to 5 and the
                        // override is not released here.
                        if (VuotoOff)
                        {
                            // With fFresaOn set to 5, the '^' query no longer reports "ONV",
                            // because that reply needs fFresaOn to be 0. ResumeOverride is not
                            // called on this path.
                            fFresaOn = 5;
                        }
                        else
                        {
                            // ResumeOverride undoes the PauseOverride done by the pause command
                            // without DEF_OVRDLL.
                            ResumeOverride(h1);
                            SetTorretta(11, false);
                        }
                    }
                    // Every resume path acknowledges once GetWork(h1) was true, including the
                    // deferred vacuum-off case.
                    Risposta = "$";
                }
            }
            else if (Comando[0] == '\n')
            {
                // Start of trajectory. If the work state cannot be set, no reply is sent.
                if (SetWork(h1, true))
                {
                    // With a start buffer larger than one, the interpolator is suspended so that
                    // several blocks can be queued before motion begins. The reset and ESC paths
                    // resume it.
                    if (MAX_BUF_START > 1)
                    {
                        // The reset and ESC paths clear fFirstSuspend and fInterpSuspended again.
                        // countInterpSuspended restarts from 0 for each new trajectory.
                        fFirstSuspend = true;
                        ReportCmd("Suspend", true);
                        SuspendInterp(h1);
                        fInterpSuspended = true;
                        countInterpSuspended = 0;
                    }

                    // Start tick for trajectory timing. Environment.TickCount wraps after about
                    // 24.9 days, and the uint cast keeps differences valid across the sign change.
                    tTrajRun = (uint)Environment.TickCount;
                    // fTrajRun is the flag the char 31 query tests. Within ParseCmd, only ESC
                    // clears it.
                    fTrajRun = true;
                    fTrajRunPrint = false;
                    Risposta = "$";
                }
            }
            else if (Comando[0] == 31)                        // ?         Traj. active
            {
                // Traj-active query. It replies "$" only while a trajectory is flagged as running,
                // and otherwise sends an empty reply.
                if (fTrajRun)
                {
                    // The reply stays "$" until ESC clears fTrajRun, because no other branch in
                    // ParseCmd sets it false.
                    Risposta = "$";
                }
            }
            else if (Comando[0] == 30)                        // isoStart
            {
                // ISO start is idempotent. The worker thread is initialised only on the first
                // start, and the command is acknowledged every time.
                if (!inISO)
                {
                    // inISO changes how several branches behave: PLC writes are ignored, jog only
                    // replies, and @51 skips its writes. @94 and @202 queue commands instead of
                    // writing to memory. ParseCmd sets inISO but never clears it.
                    inISO = true;
                    // The message bit is cleared before the worker starts, so the '~' poll does
                    // not report a message left from before the start.
                    PLCResetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE));
                    ISOtraslate.ISOWorkThreadInit();
                }
                Risposta = "$";
            }
            else if (Comando[0] == 26)                        // isoResume
            {
                // On the T1110 below level 4, resume is refused with "-1$".
                if (board == TBoardType.BOARDTYPE_T1110 && Livello < 4)
                {
                    // On the T1110 below level 4 the piece counter is also not read by code 243,
                    // and the (IP) markers are dropped. Resume therefore has no counter to work
                    // from.
                    Risposta = "-1$";
                }
                else
                {
                    int riga;
                    // The counter is read through riga's address, one of the pointer calls that
                    // need the method to be unsafe.
                    PLCGetMem(h1, beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_COUNT_PEZZI), &riga);
                    // pezziISOStop keeps the last counter read. Code 243 and RESETRESUME also
                    // write it.
                    pezziISOStop = riga;
                    // Recovery is possible only if the PLC piece counter is positive. With zero
                    // pieces done there is nothing to resume from, and the reply is "-1$".
                    if (pezziISOStop > 0)
                    {
                        PLCResetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE));
                        // "0$" follows ISOWorkRecovery without any check of its outcome. Only a
                        // zero or negative counter gives "-1$".
                        ISOtraslate.ISOWorkRecovery();
                        Risposta = "0$";
                    }
                    else Risposta = "-1$";
                }
            }
            else if (Comando[0] == 12)              // ResetError
            {
                // Error reset. The ISO list and the stored error codes are cleared before the axes
                // are reset.
                ResetIsoList(h1);
                // fError and both error values are cleared before any axis reset, so they are zero
                // even when an axis then fails to reset.
                fError = 0;
                fErrorVal1 = 0;
                fErrorVal2 = 0;


                // Undoes the start-buffer suspension, so the interpolator does not stay suspended
                // after an error.
                if (MAX_BUF_START > 1)
                {
                    // The suspension is undone before the axes are reset and the work state is
                    // toggled, so the interpolator is running again when work resumes.
                    fFirstSuspend = false;
                    ResumeInterp(h1);
                    fInterpSuspended = false;
                    countInterpSuspended = 0;
                }

                // Boards other than the T1110 and the T1100 only get the ISO list reset and the
                // interpolator resume above, and no reply is sent.
                if (board == TBoardType.BOARDTYPE_T1110)
                {
                    // The "$" reply is produced only if every axis error resets. The && stops at
                    // the first failure, so later axes are then not reset.
                    if (
                        ResetAError(h1, ASSEX) &&
                        ResetAError(h1, ASSEY) &&
                        ResetAError(h1, ASSEZ) &&
                        ResetAError(h1, ASSEW)
                    )
                    {
                        // On the T1110 with fSistema, C sits on h_exp, and its error reset decides
                        // whether "$" is sent.
                        if (fSistema)
                        {
                            if (ResetAError(h_exp, ASSEC)) Risposta = "$";
                        }
                        else
                            Risposta = "$";
                        // C is re-enabled on h_exp even when its own error reset failed, as long
                        // as X to W all reset.
                        if (fSistema)
                        {
                            if (!GetAEnable(h_exp, ASSEC)) SetAEnable(h_exp, ASSEC, true);
                        }
                    }
                    // The work state is toggled with a pause between off and on, 500 ms on the
                    // T1110 and 1000 ms on the T1100.
                    SetWork(h1, false);
                    // Thread.Sleep blocks the thread that called ParseCmd for the whole pause. The
                    // T1110 reset takes at least 500 ms.
                    Thread.Sleep(500);
                    SetWork(h1, true);
                }
                else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                {
                    // On the T1100 the emergency latch is cleared before the axis errors are
                    // reset.
                    SetEmergencyLatch(h1, -1);
                    // fSistema is tested before fFresa below, so with both flags set the U and V
                    // errors are not reset here.
                    if (
                        ResetAError(h1, ASSEX) &&
                        ResetAError(h1, ASSEY) &&
                        ResetAError(h1, ASSEZ) &&
                        ResetAError(h1, ASSEW)
                    )
                    {
                        if (fSistema)
                        {
                            if (ResetAError(h1, ASSEC)) Risposta = "$";
                        }
                        else if (fFresa)
                        {
                            if (ResetAError(h1, ASSEU) && ResetAError(h1, ASSEV)) Risposta = "$";
                        }
                        else
                            Risposta = "$";
                    }

                    // ResetError runs whether or not the axis resets succeeded and "$" was set.
                    ResetError(h1);
                    // Any probing in progress is abandoned, so a later M50 can start a new one.
                    inTastatura = 0;
                    // The T1100 toggles work off and on with a one-second pause, and only then
                    // restores calibration parameters and enables. A reset on this board therefore
                    // takes at least 1.3 s of sleeps.
                    SetWork(h1, false);
                    Thread.Sleep(1000);
                    SetWork(h1, true);

                    // Calibration parameters are restored to the same values that G51 uses on this
                    // board.
                    SetACalibrationParam(h1, ASSEX, 0, 1, -1, 0);
                    SetACalibrationParam(h1, ASSEY, 0, 1, -1, 0);
                    SetACalibrationParam(h1, ASSEZ, 0, 0, -1, 0);
                    SetACalibrationParam(h1, ASSEW, 0, 0, -1, 0);
                    if (fFresa)
                    {
                        // U gets 0, 1, -1, 0 here, while G51 on this board passes 0, 0, -1, 0 for
                        // U. V and the other axes use the same values as G51.
                        SetACalibrationParam(h1, ASSEU, 0, 1, -1, 0);
                        SetACalibrationParam(h1, ASSEV, 0, 0, -1, 0);
                    }
                    if (fSistema) SetACalibrationParam(h1, ASSEC, 0, 0, -1, 0);

                    // Axes are re-enabled only when no emergency is active.
                    if (!GetEmergency(h1))
                    {
                        // Each axis is enabled only if GetAEnable reports it off, so an axis that
                        // is already enabled gets no call.
                        if (!GetAEnable(h1, ASSEX)) SetAEnable(h1, ASSEX, true);
                        if (!GetAEnable(h1, ASSEY)) SetAEnable(h1, ASSEY, true);
                        if (!GetAEnable(h1, ASSEZ)) SetAEnable(h1, ASSEZ, true);
                        if (!GetAEnable(h1, ASSEW)) SetAEnable(h1, ASSEW, true);
                        if (fSistema)
                        {
                            if (!GetAEnable(h1, ASSEC)) SetAEnable(h1, ASSEC, true);
                            // 99 is used as the abort state for loader and unloader sequences.
                            // Only sequences already in progress (non-zero) are set to it.
                            if (fCarico > 0) fCarico = 99;
                            if (fScarico > 0) fScarico = 99;
                        }
                        if (fFresa)
                        {
                            if (!GetAEnable(h1, ASSEU)) SetAEnable(h1, ASSEU, true);
                            if (!GetAEnable(h1, ASSEV)) SetAEnable(h1, ASSEV, true);
                        }
                        if (fCoil)
                        {
                            // ASSEB is handled only under fCoil and only on the T1100 path. The
                            // T1110 reset never touches it.
                            if (!GetAEnable(h1, ASSEB)) SetAEnable(h1, ASSEB, true);
                            // The coil axis B is re-enabled, its table is reloaded, it is marked
                            // calibrated and preset to 0.
                            SetCoilTab();
                            // B is marked calibrated through DEBUG_SetCalibrationState rather than
                            // SetACalibration. PresetA then sets its position to 0.
                            DEBUG_SetCalibrationState(h1, ASSEB, true);
                            PresetA(h1, ASSEB, 0f);
                        }
                        // Output 19 is pulsed for 100 ms, only when out of emergency.
                        SetOut(Output2Output(19));
                        Thread.Sleep(100);
                        ResetOut(Output2Output(19));
                    }

                    // Output 38 is pulsed for 200 ms on every reset. Outputs 44 and 45 are left
                    // off.
                    SetOut(Output2Output(38));
                    // The 200 ms pulse on output 38 runs even during an emergency, unlike the
                    // pulse on output 19 above.
                    Thread.Sleep(200);
                    ResetOut(Output2Output(38));
                    ResetOut(Output2Output(44));
                    ResetOut(Output2Output(45));
                    // _zeroHiwinX, _zeroHiwinY and normalSelnovel are zeroed and ErrCodeExtra is
                    // emptied only on the T1100 path.
                    _zeroHiwinX = 0;
                    _zeroHiwinY = 0;
                    normalSelnovel = 0;
                    ErrCodeExtra = "";
                }
            }
            else if (Comando[0] == 16)                    // ESC
            {
                // ESC stops everything. The flags are cleared first so that no other path keeps
                // feeding the board while it stops.
                fStartUp = false;
                // ESC is the only branch in ParseCmd that sets fForceWrite.
                fForceWrite = true;
                // Clearing fFigura turns off the streaming shortcut at the top of ParseCmd, so
                // later bare X or Y lines go through the full chain.
                fFigura = false;
                fTrajRun = false;
                fWaitEnd = false;
                // After StopAll, each jog is also stopped axis by axis with StopJog, the same
                // calls used when a G6 jog fails.
                StopAll(h1);
                StopJog(h1, ASSEX);
                StopJog(h1, ASSEY);
                StopJog(h1, ASSEZ);
                StopJog(h1, ASSEW);


                // The C axis is stopped on the handle that owns it for this board type.
                if (fSistema)
                {
                    if (board == TBoardType.BOARDTYPE_T1110)
                    {
                        // On the T1110 the C axis is stopped through h_exp, the handle also used
                        // for C in the status reply, in jog and in G51.
                        StopA(h_exp, ASSEC);
                        StopJog(h_exp, ASSEC);
                    }
                    else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                    {
                        StopA(h1, ASSEC);
                        StopJog(h1, ASSEC);
                    }
                    // As in the T1100 reset, only loader and unloader sequences with a state above
                    // 0 are moved to 99.
                    if (fCarico > 0) fCarico = 99;
                    if (fScarico > 0) fScarico = 99;
                }
                if (fFresa)
                {
                    StopJog(h1, ASSEU);
                    StopJog(h1, ASSEV);
                }
                // Work state is cleared both before and after the ISO list reset.
                inTastatura = 0;
                // Work is switched off before ResetIsoList and again after it, and is switched
                // back on only at the end of ESC.
                SetWork(h1, false);

                ResetIsoList(h1);
                SetWork(h1, false);

                // Pending commands and the biarc interpolator state are discarded, so the next
                // program starts from a clean state.
                ListCmd.Clear();
                InterIso.BIARC_Reset();

                // The suspension from the '\n' start is undone in the same way as in the error
                // reset.
                if (MAX_BUF_START > 1)
                {
                    fFirstSuspend = false;
                    ResumeInterp(h1);
                    fInterpSuspended = false;
                    countInterpSuspended = 0;
                }




                // Clearing VuotoOff and fFresaOn means that after ESC the '^' query cannot report
                // "ONV" and resume no longer defers.
                VuotoOff = false;
                fFresaOn = 0;
                // A paused override is restored to its pre-pause value in one step rather than
                // ramped.
                if (DEF_OVRDLL)
                {
                    // ovr != 0 means the pause ramp ran and resume has not yet undone it.
                    if (ovr != 0f)
                    {
                        bool s = GetBlockedCmd(h1);
                        SetBlockedCmd(h1, true);
                        // The saved value goes straight to channel 0 and ovr is cleared, so a
                        // later resume does not ramp again.
                        SetOverrideValue(h1, 0, (ushort)ovr);
                        SetBlockedCmd(h1, s);
                        ovr = 0;
                    }
                }
                else
                {
                    // Without DEF_OVRDLL, ResumeOverride is called on every ESC, whether or not a
                    // pause is active.
                    ResumeOverride(h1);

                }

                // If M44 changed the arc speed factor, the normal factor is written back. The
                // value is divided by 1000 and converted to the board's number format. The T1110
                // needs the bytes reversed and uses a short address; the T1100 uses a wide
                // address.
                if (changeKvel)
                {
                    // The flag is cleared first, so the restore runs once per M44.
                    changeKvel = false;
                    // Example: a KVelG2G3Norm of 1500 is passed to FloatToLong as 1.5, and the
                    // result is written as four bytes.
                    int i = FloatToLong(h1, (float)KVelG2G3Norm / 1000);
                    if (board == TBoardType.BOARDTYPE_T1110)
                    {
                        // On the T1110 the reversed value goes to a short user address. This is
                        // the same byte handling as the '[' and ']' writes.
                        i = ReverseBytes(i);
                        SetDataUser(h1, &i, 0x2EE3, 4);
                    }
                    else
                        if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            SetDataUser(h1, &i, 0x10840000, 4);
                }
                // After M56 the normal arc factor is restored, and on EI sub-boards above level 8
                // the normal zero speed as well.
                if (fSpeedModeAP)
                {
                    // The flag is cleared first, so the restore runs once per M56. The arc factor
                    // write matches the M44 restore above.
                    fSpeedModeAP = false;
                    int i = FloatToLong(h1, (float)KVelG2G3Norm / 1000);
                    if (board == TBoardType.BOARDTYPE_T1110)
                    {
                        i = ReverseBytes(i);
                        SetDataUser(h1, &i, 0x2EE3, 4);
                    }
                    else
                       if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                    {
                        SetDataUser(h1, &i, 0x10840000, 4);
                        if ((_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP) && Livello > 8)
                        {
                            // ZeroVelNorm is converted without the division by 1000 used for the
                            // arc factor. Only EI sub-boards above level 8 get this second write.
                            i = FloatToLong(h1, (float)ZeroVelNorm);
                            SetDataUser(h1, &i, 0x10960000, 4);
                        }
                    }
                }
                // ESC ends with work on again and always replies "$", whatever the board calls
                // above returned.
                SetWork(h1, true);
                Risposta = "$";
            }
            else if (Comando[0] == 23)                      // feeder
            {
                // Position reply. The number of axes depends on the machine type. The C position
                // comes from InfoAxisExp on the T1110.
                if (fSistema)
                {
                    // With fSistema on a board that is neither type, Risposta stays empty and the
                    // reply is blank.
                    if (board == TBoardType.BOARDTYPE_T1110)
                        Risposta = string.Format("X{0} Y{1} Z{2} W{3} C{4}",
                            InfoAxis[ASSEX].pos, InfoAxis[ASSEY].pos, InfoAxis[ASSEZ].pos, InfoAxis[ASSEW].pos, InfoAxisExp[ASSEC].pos);
                    else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                        Risposta = string.Format("X{0} Y{1} Z{2} W{3} C{4}",
                            InfoAxis[ASSEX].pos, InfoAxis[ASSEY].pos, InfoAxis[ASSEZ].pos, InfoAxis[ASSEW].pos, InfoAxis[ASSEC].pos);
                }
                else if (fFresa)
                    Risposta = string.Format("X{0} Y{1} Z{2} W{3} U{4} V{5}",
                        InfoAxis[ASSEX].pos, InfoAxis[ASSEY].pos, InfoAxis[ASSEZ].pos, InfoAxis[ASSEW].pos, InfoAxis[ASSEU].pos, InfoAxis[ASSEV].pos);
                else
                    Risposta = string.Format("X{0} Y{1} Z{2} W{3}",
                        InfoAxis[ASSEX].pos, InfoAxis[ASSEY].pos, InfoAxis[ASSEZ].pos, InfoAxis[ASSEW].pos);

                // Numbers are formatted with the local decimal separator, so nDecOut is replaced
                // by nDecIn, the separator the host expects.
                Risposta = Risposta.Replace(nDecOut, nDecIn);
            }
            else if (Comando[0] == 28)                  // post feeder
            {
                // Reads fresh axis data before the post values are reported. The array is pinned
                // by fixed while the board writes into it.
                TInfoAxisDataType[] dItem = new TInfoAxisDataType[10];
                fixed (TInfoAxisDataType* pInfo = &dItem[0])
                {
                    double time = 0;
                    ReadInfoAxis(h1, &time, pInfo, -1);
                }

                // The reply uses the post fields of InfoAxis and, unlike the 23 reply, always
                // lists four axes whatever the machine type.
                Risposta = string.Format("X{0} Y{1} Z{2} W{3}",
                    InfoAxis[ASSEX].post, InfoAxis[ASSEY].post, InfoAxis[ASSEZ].post, InfoAxis[ASSEW].post);

                Risposta = Risposta.Replace(nDecOut, nDecIn);
            }
            else if (Comando[0] == 24)                //close report files
            {
                // Every report file is closed and then reopened with true.
                ReportCloseCmd();
                // The six report streams are all closed first and then reopened in the same order.
                // "$" is sent without checking any of these calls.
                ReportCloseInp();
                ReportCloseOut();
                ReportCloseDbg();
                ReportClosePoint();
                ReportCloseTrace();

                ReportOpenCmd(true);
                ReportOpenInp(true);
                ReportOpenOut(true);
                ReportOpenDbg(true);
                ReportOpenPoint(true);
                ReportOpenTrace(true);
                Risposta = "$";
            }
            else if (Comando[0] == '[')
            {
                // '[' and ']' set and clear the work flag in board user memory. The T1110 stores
                // values big-endian, so the int is byte-reversed; the T1100 takes it as is.
                inWork = true;
                // to holds the word to write: 1 when '[' sets work and 0 when ']' clears it.
                int to = 1;
                if (board == TBoardType.BOARDTYPE_T1110)
                {
                    // Example: ReverseBytes turns 1 into 0x01000000, so the T1110 sees 1 in its
                    // big-endian order.
                    to = ReverseBytes(to);
                    if (SetDataUser(h1, &to, 0x2C88, 4)) Risposta = "$";
                }
                else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                {
                    // On any other board inWork is still set, but nothing is written and no reply
                    // is sent.
                    if (SetDataUser(h1, &to, 0x10800000, 4)) Risposta = "$";
                }
            }
            else if (Comando[0] == ']')
            {
                // inWork is cleared before the board write, so it reads false even if the write
                // fails.
                inWork = false;
                int to = 0;
                if (board == TBoardType.BOARDTYPE_T1110)
                {
                    to = ReverseBytes(to);
                    if (SetDataUser(h1, &to, 0x2C88, 4)) Risposta = "$";
                }
                else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                {
                    if (SetDataUser(h1, &to, 0x10800000, 4)) Risposta = "$";
                }
            }
            else if (Comando[0] == '{')
            {
                // '{' and '}' only act on Geminus machines on the T1100. Codes 11 and 10 go into
                // the same user word that '[' and ']' use.
                if (fGeminus)
                {
                    // On the T1110, fEnablePrenotazione is still set, but nothing is written and
                    // no reply is sent.
                    fEnablePrenotazione = true;
                    int to = 11;
                    if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                    {
                        if (SetDataUser(h1, &to, 0x10800000, 4)) Risposta = "$";
                    }
                }
            }
            else if (Comando[0] == '}')
            {
                if (fGeminus)
                {
                    // Disabling reservations also drops any pending left and right reservations.
                    fPrenotaDX = fPrenotaSX = fEnablePrenotazione = false;
                    int to = 10;
                    if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                    {
                        // Only a successful write to the shared user word gives "$". Without
                        // fGeminus the '}' command does nothing and sends no reply.
                        if (SetDataUser(h1, &to, 0x10800000, 4)) Risposta = "$";
                    }
                }
            }
            else if (Comando[0] == '^')
            {
                bool check = false;
                PLCGetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_STATUS_PAUSA), &check);
                // Pause query. A PLC pause takes precedence over a vacuum-off pause. "ONV" is
                // reported only when the vacuum is off and the spindle restart is not pending
                // (fFresaOn == 0).
                if (check)
                {
                    // The query itself switches turret output 11 on while a PLC pause is active,
                    // not only the pause command.
                    Risposta = "ON$";
                    SetTorretta(11, true);
                }
                else if (VuotoOff && fFresaOn == 0)
                {
                    Risposta = "ONV$";
                    // The vacuum-off case is written to the command report on every poll that
                    // reports it.
                    ReportCmd("***** Vuoto Off: ", true);
                    SetTorretta(11, true);
                }
                else
                    Risposta = "OFF$";
            }
            else if (Comando[0] == '~')
            {
                bool check = false;
                bool check2 = false;
                PLCGetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE), &check);
                PLCGetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_PAUSA_FINE_PEZZO), &check2);
                // A PLC message takes precedence over an end-of-piece pause. The message bit is
                // cleared once the message has been read, so each message is reported once.
                if (check)
                {
                    int msg;
                    // The number comes from M_MESSAGE, the memory that MSC, MSP and FP fill
                    // through G503. Example: after MSC12 the reply is "M<12>$".
                    PLCGetMem(h1, beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_MESSAGE), &msg);
                    Risposta = "M<" + msg.ToString() + ">$";
                    PLCResetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE));
                }
                else if (check2)
                {
                    // "PFP$" is reported on every poll while the end-of-piece bit stays set, and
                    // fHold is set again each time.
                    Risposta = "PFP$";
                    // fHold makes the next resume command clear the end-of-piece bits.
                    fHold = true;
                    SetTorretta(11, true);
                }
                else
                    Risposta = "W$";
            }
            else if (Comando[0] == '|')
            {
                // Polls the result of the last M command that waits: 46 for the loader, 50 and 70
                // for probing. qualeM goes back to 0 once a final result is reported.
                if (qualeM == 46)
                {
                    // Both sequences idle means the load is complete, and the reply is "1$".
                    if (fCarico == 0 && fScarico == 0) { Risposta = "1$"; qualeM = 0; }
                    else
                    {
                        // Codes 91, 92, 96 and 97 reset fCarico to 0, while 93, 95, 98, 101, 104,
                        // 105, 110 and 120 leave it set. Each of these final codes clears qualeM,
                        // so later polls return "-100$". 92 and 97 share "-2$", and 93 and 110
                        // share "-4$". Any other non-idle state gives "0$", meaning still running.
                        if (fCarico == 91) { Risposta = "2$"; fCarico = 0; SetTorretta(4, true); qualeM = 0; }
                        else if (fCarico == 92) { Risposta = "-2$"; fCarico = 0; SetTorretta(4, true); qualeM = 0; }
                        else if (fCarico == 96) { Risposta = "-3$"; fCarico = 0; SetTorretta(2, true); qualeM = 0; }
                        else if (fCarico == 95) { Risposta = "-5$"; SetTorretta(10, true); qualeM = 0; }
                        else if (fCarico == 97) { Risposta = "-2$"; fCarico = 0; SetTorretta(4, true); qualeM = 0; }
                        else if (fCarico == 98) { Risposta = "-1$"; SetTorretta(1, true); qualeM = 0; }
                        else if (fCarico == 93) { Risposta = "-4$"; SetTorretta(1, true); qualeM = 0; }
                        else if (fCarico == 101) { Risposta = "-6$"; qualeM = 0; }
                        else if (fCarico == 104) { Risposta = "-7$"; SetTorretta(1, true); qualeM = 0; }
                        else if (fCarico == 105) { Risposta = "-8$"; SetTorretta(1, true); qualeM = 0; }
                        else if (fCarico == 110) { Risposta = "-4$"; SetTorretta(1, true); qualeM = 0; }
                        else if (fCarico == 120) { Risposta = "-9$"; SetTorretta(1, true); qualeM = 0; }
                        else Risposta = "0$";
                    }
                }
                else if (qualeM == 50)
                {
                    // inTastatura is 1 while an M50 probe is pending. ParseCmd itself only ever
                    // sets it to 0 or 1, so the value 2 must come from outside this method.
                    if (inTastatura == 2)
                    {
                        inTastatura = 0;
                        // M50 reports the probe amount negated and M70 reports it as is. Both
                        // reply only once probing has reached state 2.
                        Risposta = (-QtaTastatura).ToString(fDEC) + "$";
                        qualeM = 0;
                    }
                    else Risposta = "0$";
                }
                else if (qualeM == 70)
                {
                    if (inTastatura == 2)
                    {
                        inTastatura = 0;
                        // M70 reports QtaTastatura unchanged, and clears inTastatura so a new M50
                        // can start.
                        Risposta = (QtaTastatura).ToString(fDEC) + "$";
                        qualeM = 0;
                    }
                    else Risposta = "0$";
                }
                else
                {
                    // No pending M command gives "-100$".
                    Risposta = "-100$";
                }

            }
            else if (Comando[0] == 6)
            {
                // Requests an end-of-piece pause. There is no reply.
                PLCSetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_RIC_PAUSA_FINE_PEZZO));
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "&20 Q") == 1)
            {
                // PLC data writes are ignored while in ISO mode, and no reply is sent.
                if (!inISO)
                {
                    // The parsed code is truncated to int before the switch. A "&20 Q" line is
                    // matched here even in ISO mode, so it never falls through to later branches.
                    switch ((int)val)
                    {
                        case 200:
                            {
                                // The value is everything after the first '='. Without '=' nothing
                                // is written and no reply is sent.
                                int eq = Comando.IndexOfAny("=".ToCharArray());
                                if (eq >= 0)
                                {
                                    int pos2;
                                    // A value that does not parse is written as 0.
                                    if (!int.TryParse(Comando.Substring(eq + 1), out pos2)) pos2 = 0;
                                    // Example: "&20 Q200=15" writes the int 15 into data memory at
                                    // 2400, the address the 200 read case returns.
                                    if (SetDataMem(h1, &pos2, 2400, 4)) Risposta = "$";
                                }
                            }
                            break;
                        case 300:
                            {
                                int eq = Comando.IndexOfAny("=".ToCharArray());
                                if (eq >= 0)
                                {
                                    // Up to 20 chars are written as 40 bytes, because chars are
                                    // UTF-16. A shorter text is zero-padded, so a read stops at
                                    // the first zero char.
                                    char[] pos2 = new char[20];
                                    // Example: "=ABC" copies three chars and leaves the other
                                    // seventeen zero. Text past 20 chars is cut off.
                                    char[] src = Comando.Substring(eq + 1).ToCharArray();
                                    Array.Copy(src, pos2, Math.Min(src.Length, pos2.Length));
                                    fixed (char* pp = pos2)
                                    {
                                        // The 300 read case reads the same 40 bytes back, stopping
                                        // at the first zero char.
                                        if (SetDataMem(h1, pp, 4400, 40)) Risposta = "$";
                                    }
                                }
                            }
                            break;
                        // The four unload codes share one parse. Only the target address differs
                        // between them.
                        case 209:
                        case 211:
                        case 212:
                        case 213:
                            {
                                int eq = Comando.IndexOfAny("=".ToCharArray());
                                if (eq >= 0)
                                {
                                    float pos3;
                                    if (board == TBoardType.BOARDTYPE_T1110)
                                    {
                                        // nDecIn is swapped for nDecOut first, because
                                        // float.TryParse uses the local decimal separator.
                                        if (!float.TryParse(Comando.Substring(eq + 1).Replace(nDecIn, nDecOut), out pos3)) pos3 = 0;
                                        // Stored in tenths as a 16-bit value. Example: "12,5"
                                        // becomes 125. Values beyond about ±3276.7 do not fit in
                                        // the cast.
                                        pos3 *= 10f;
                                        // The cast truncates toward zero, so 12.56 becomes 125.6
                                        // and then 125.
                                        Int16 pos4 = (short)pos3;
                                        pos4 = ReverseBytes(pos4);
                                        // pos5 starts at zero, so only the two bytes at the start
                                        // of its storage carry the reversed short when four bytes
                                        // are written.
                                        int pos5 = 0;
                                        *(Int16*)&pos5 = pos4;
                                        // On the T1110 the address is 11000 plus the code, for
                                        // example 11209 for code 209.
                                        if (SetDataUser(h1, &pos5, 11000 + (int)val, 4)) Risposta = "$";
                                    }
                                    else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    {
                                        // ppp selects one of four user addresses. Only the four
                                        // listed codes reach this block.
                                        int ppp = 0;
                                        if (val == 209) ppp = 0x10700000;   //Scarico stazione 1
                                        if (val == 211) ppp = 0x10710000;   //Scarico stazione 3
                                        if (val == 212) ppp = 0x10720000;   //Scarico stazione 5
                                        if (val == 213) ppp = 0x10730000;   //Scarico stazione 7
                                        if (!float.TryParse(Comando.Substring(eq + 1).Replace(nDecIn, nDecOut), out pos3)) pos3 = 0;
                                        pos3 *= 10f;
                                        Int16 pos4 = (short)pos3;
                                        // Widening the short to int sign-extends a negative value.
                                        // On the T1110 path the other two bytes stay zero instead.
                                        int pos5 = pos4;
                                        if (SetDataUser(h1, &pos5, ppp, 4)) Risposta = "$";
                                    }
                                }
                            }
                            break;
                        default:
                            // Unknown codes are acknowledged and dropped.
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                            break;
                    }
                }
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "&20 S") == 1)  //Scrittura PLC
            {
                if (!inISO)
                {
                    switch ((int)val)
                    {
                        case 0:
                        case 1:
                        case 2:
                        case 3:
                        case 4:
                        case 5:
                            {
                                int eq = Comando.IndexOfAny("=".ToCharArray());
                                if (eq >= 0)
                                {
                                    int pos2;
                                    if (!int.TryParse(Comando.Substring(eq + 1), out pos2)) pos2 = 0;
                                    if (board == TBoardType.BOARDTYPE_T1110)
                                    {
                                        // The T1110 stores big-endian, so the int is reversed
                                        // before the write and reversed again by the %81 S read.
                                        pos2 = ReverseBytes(pos2);
                                        // On the T1110 codes 0–5 map to addresses 11300–11305. On
                                        // the T1100 each code is 0x10000 apart from 0x10740000.
                                        if (SetDataUser(h1, &pos2, 11000 + (int)(300 + val), 4)) Risposta = "$";
                                    }
                                    else
                                         if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    {
                                        // Example: code 2 goes to 0x10760000 on the T1100 and to
                                        // 11302 on the T1110. The %81 S read uses the same
                                        // addresses.
                                        if (SetDataUser(h1, &pos2, 0x10740000 + (int)(0x10000 * val), 4)) Risposta = "$";
                                    }
                                }
                            }
                            break;
                        // Code 6 is written only on the T1100. On the T1110 nothing is written and
                        // no reply is sent.
                        case 6:
                            {
                                int eq = Comando.IndexOfAny("=".ToCharArray());
                                if (eq >= 0)
                                {
                                    int pos2;
                                    if (!int.TryParse(Comando.Substring(eq + 1), out pos2)) pos2 = 0;
                                    if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    {
                                        // Only code 6 reaches here, so the offset is always 0.
                                        if (SetDataUser(h1, &pos2, 0x10850000 + (int)(0x10000 * (val - 6)), 4)) Risposta = "$";
                                    }
                                }
                            }
                            break;
                        case 7:
                            {
                                // Code 7 needs an EI sub-board and writes one user address. On
                                // other boards there is no reply.
                                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                {
                                    int eq = Comando.IndexOfAny("=".ToCharArray());
                                    if (eq >= 0)
                                    {
                                        int pos2;
                                        if (!int.TryParse(Comando.Substring(eq + 1), out pos2)) pos2 = 0;
                                        if (SetDataUser(h1, &pos2, 0x10880000 + (int)(0x10000 * (val - 7)), 4)) Risposta = "$";
                                    }
                                }
                            }
                            break;
                        case 8:
                            {
                                // Codes 8, 9 and 10 each switch one PLC bit on or off. On an EI
                                // sub-board they always reply "$" once an '=' is present.
                                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                {
                                    int eq = Comando.IndexOfAny("=".ToCharArray());
                                    if (eq >= 0)
                                    {
                                        int pos2;
                                        if (!int.TryParse(Comando.Substring(eq + 1), out pos2)) pos2 = 0;
                                        // Only the exact value 1 sets the bit. Any other value,
                                        // including one that does not parse, clears it.
                                        if (pos2 == 1) PLCSetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_SISTEMA_PLUS));
                                        else PLCResetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_SISTEMA_PLUS));

                                        Risposta = "$";
                                    }
                                }

                            }
                            break;
                        case 9:
                            {
                                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                {
                                    int eq = Comando.IndexOfAny("=".ToCharArray());
                                    if (eq >= 0)
                                    {
                                        int pos2;
                                        if (!int.TryParse(Comando.Substring(eq + 1), out pos2)) pos2 = 0;
                                        if (pos2 == 1) PLCSetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_VSERIES));
                                        else PLCResetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_VSERIES));

                                        Risposta = "$";
                                    }
                                }
                            }
                            break;
                        case 10:
                            {
                                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                {
                                    int eq = Comando.IndexOfAny("=".ToCharArray());
                                    if (eq >= 0)
                                    {
                                        int pos2;
                                        if (!int.TryParse(Comando.Substring(eq + 1), out pos2)) pos2 = 0;
                                        if (pos2 == 1) PLCSetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_COIL));
                                        else PLCResetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_COIL));

                                        Risposta = "$";
                                    }
                                }
                            }
                            break;
                        default:
                            // Unknown S codes are acknowledged, Comando is emptied and nothing is
                            // queued, the same as for Q codes.
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                            break;
                    }
                }
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "&20 T") == 1)
            {
                // The number after "&20 T" picks the turret output, and the number after '=' gives
                // its state.
                int eq = Comando.IndexOfAny("=".ToCharArray());
                if (eq >= 0)
                {
                    short tipo;
                    // Only tipo 1 switches the turret output on. Any other value switches it off.
                    if (!short.TryParse(Comando.Substring(eq + 1), out tipo)) tipo = 0;
                    bool val1 = (tipo == 1);

                    // Only a successful SetTorretta gives "$". A line without '=' gets no reply.
                    if (SetTorretta((short)val, val1)) Risposta = "$";
                }
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "CICLOON") == 0)
            {
                // Keyword branches compare the helper's result with 0, while numeric branches
                // compare with 1 and presence tests with -1. CICLOON and CICLOOFF drive turret
                // output 3.
                SetTorretta(3, true);
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "CLEARPLC") == 0)
            {
                // CLEARPLC clears PLC memory and then user memory, and replies without checking
                // either call.
                ClearPLCMem(h1);
                ResetUserMemory(h1);
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "CICLOOFF") == 0)
            {
                SetTorretta(3, false);
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "T12") == 0)
            {
                // T12 and T13 cancel a left or right reservation and switch that side's output
                // off. The '}' command and the 217 read use the same flags.
                fPrenotaSX = false;
                ResetOut(Output2Output(13));
                ReportCmd("***** Prenotazione SX OFF", true);
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "T13") == 0)
            {
                fPrenotaDX = false;
                ResetOut(Output2Output(40));
                ReportCmd("***** Prenotazione DX OFF", true);
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "T14") == 0)
            {
                // T14 and T15 only set fFoglioMaxi. Nothing is sent to the board here.
                fFoglioMaxi = true;
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "T15") == 0)
            {
                fFoglioMaxi = false;
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "T17") == 0)
            {
                // T17 and T18 mark a side as working and drop its reservation. T19 and T20 clear
                // the working mark. The 217 read uses these flags to decide whether to clear an
                // input bit.
                inWorkSX = true;
                fPrenotaSX = false;
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "T18") == 0)
            {
                inWorkDX = true;
                fPrenotaDX = false;
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "T19") == 0)
            {
                inWorkSX = false;
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "T20") == 0)
            {
                inWorkDX = false;
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "RESETRESUME") == 0)
            {
                // On the T1110 below level 4 the reset is acknowledged without touching the PLC
                // counter.
                if (board == TBoardType.BOARDTYPE_T1110 && Livello < 4)
                {
                    Risposta = "$";
                }
                else
                {
                    // The PLC counter and the cached pezziISOStop are both zeroed, so a following
                    // isoResume answers "-1$".
                    PLCSetMem(h1, beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_COUNT_PEZZI), 0);
                    pezziISOStop = 0;
                    Risposta = "$";
                }
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "&22") == 0)
            {
                // &22 is acknowledged and nothing else happens.
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "&30,") == 1)  //iFactory - Override
            {
                // minus holds the signed step. It stays 0 when the target already equals lastOvr.
                float minus = 0.0f;


                // The host sends the override on its own scale. It is converted to the board scale
                // before ramping.
                val = OvrConvertion(val, SELNOVEL2IN);

                // When lastOvr already equals the converted target, nothing is written and only
                // "$" is sent.
                if (lastOvr > val) minus = -5f;
                else if (lastOvr < val) minus = 5f;



                // Moves lastOvr toward the target in steps of 5. The last step is clamped so the
                // loop ends exactly on val. Example: 100 to 88 writes 95, 90, 88.
                if (minus != 0)
                    do
                    {
                        lastOvr += minus;

                        // The clamp makes lastOvr land exactly on val, which the loop's != test
                        // needs in order to stop.
                        if (minus < 0 && lastOvr < val) lastOvr = val;
                        else if (minus > 0 && lastOvr > val) lastOvr = val;


                        bool s = GetBlockedCmd(h1);
                        SetBlockedCmd(h1, true);
                        SetOverrideValue(h1, 0, (ushort)lastOvr);
                        // Override channels 0 and 2 are written together.
                        SetOverrideValue(h1, 2, (ushort)lastOvr);
                        SetBlockedCmd(h1, s);
                    } while (lastOvr != val);
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "%81 Q") == 1)  //ISO - Leggi
            {
                // Status reads. They work in ISO mode too.
                switch ((int)val)
                {
                    // Case 217 builds four input bytes as hex, high to low: two machine-specific
                    // bytes, then bytes 1 and 0 of h1.
                    case 217:
                        {
                            if (fSistema)
                            {
                                if (board == TBoardType.BOARDTYPE_T1110)
                                {
                                    // The reply is four bytes as hex, high to low. The first two
                                    // depend on where the machine type keeps its extra inputs.
                                    Risposta = System.Convert.ToByte(GetInputByte(h_expIO1, 1)).ToString("X2");
                                    Risposta += System.Convert.ToByte(GetInputByte(h_expIO1, 0)).ToString("X2");
                                }
                                else
                                    if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    Risposta = System.Convert.ToByte(GetInputByte(h1, 3)).ToString("X2");
                                    Risposta += System.Convert.ToByte(GetInputByte(h1, 2)).ToString("X2");
                                }
                            }
                            else if (fFresa)
                            {
                                Risposta = System.Convert.ToByte(GetInputByte(h1, 3)).ToString("X2");
                                Risposta += System.Convert.ToByte(GetInputByte(h1, 2)).ToString("X2");
                            }
                            else if (fGeminus)
                            {
                                Risposta = System.Convert.ToByte(GetInputByte(h1, 3)).ToString("X2");
                                Risposta += System.Convert.ToByte(GetInputByte(h1, 2)).ToString("X2");
                            }
                            else
                            {
                                // On the base machine the top byte only carries the start key as
                                // 00 or 01, followed by 00.
                                Risposta = (GetInput(h1, I_KEY_START) ? 1 : 0).ToString("X2");
                                Risposta += (0).ToString("X2");
                            }
                            // Byte 1 of h1 comes third on every machine type.
                            Risposta += System.Convert.ToByte(GetInputByte(h1, 1)).ToString("X2");

                            if (fGeminus)
                            {
                                byte inp;
                                // inp starts as byte 0 of h1. It is changed only by the Geminus
                                // reservation logic below.
                                inp = System.Convert.ToByte(GetInputByte(h1, 0));
                                // With reservations enabled, input bits 0 (left) and 2 (right) are
                                // forced on while a reservation is pending. They are forced off
                                // when that side is not working.
                                if (fEnablePrenotazione)
                                {
                                    // Example: fPrenotaSX true sets bit 0 even when the input is
                                    // off. With no reservation and inWorkSX false, bit 0 is
                                    // cleared. If the side is working, the raw bit is kept.
                                    if (fPrenotaSX) inp = set_bit(inp, 0); else if (!inWorkSX) inp = clear_bit(inp, 0);
                                    if (fPrenotaDX) inp = set_bit(inp, 2); else if (!inWorkDX) inp = clear_bit(inp, 2);
                                    Risposta += System.Convert.ToByte(inp).ToString("X2");
                                }
                                else
                                {
                                    // With reservations disabled, the raw byte is reported, as on
                                    // other machines.
                                    Risposta += System.Convert.ToByte(GetInputByte(h1, 0)).ToString("X2");
                                }
                            }
                            else
                            {
                                Risposta += System.Convert.ToByte(GetInputByte(h1, 0)).ToString("X2");
                            }

                            Risposta += "$";
                        }
                        break;
                    case 218:
                        {
                            // Case 218 mirrors 217 with output bytes. On the base machine the two
                            // high bytes are fixed at 00.
                            if (fSistema)
                            {
                                if (board == TBoardType.BOARDTYPE_T1110)
                                {
                                    Risposta = System.Convert.ToByte(GetOutputByte(h_expIO1, 1)).ToString("X2");
                                    Risposta += System.Convert.ToByte(GetOutputByte(h_expIO1, 0)).ToString("X2");
                                }
                                else
                                    if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    Risposta = System.Convert.ToByte(GetOutputByte(h1, 3)).ToString("X2");
                                    Risposta += System.Convert.ToByte(GetOutputByte(h1, 2)).ToString("X2");
                                }
                            }
                            else if (fFresa)
                            {
                                Risposta = System.Convert.ToByte(GetOutputByte(h1, 3)).ToString("X2");
                                Risposta += System.Convert.ToByte(GetOutputByte(h1, 2)).ToString("X2");
                            }
                            else if (fGeminus)
                            {
                                Risposta = System.Convert.ToByte(GetOutputByte(h1, 3)).ToString("X2");
                                Risposta += System.Convert.ToByte(GetOutputByte(h1, 2)).ToString("X2");
                            }
                            else
                            {
                                Risposta = (0).ToString("X2");
                                Risposta += (0).ToString("X2");
                            }
                            Risposta += System.Convert.ToByte(GetOutputByte(h1, 1)).ToString("X2");
                            Risposta += System.Convert.ToByte(GetOutputByte(h1, 0)).ToString("X2");
                            Risposta += "$";
                        }
                        break;
                    case 219:
                        // On other boards no byte is formed, and the reply is just "$".
                        if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                        {
                            byte to;
                            to = 0;
                            // Each axis input adds its own bit weight to one status byte.
                            if (GetInputAxe(h1, ASSEX, 0)) to++;
                            if (GetInputAxe(h1, ASSEY, 0)) to += 2;
                            if (GetInputAxe(h1, ASSEZ, 0)) to += 4;
                            if (GetInputAxe(h1, ASSEW, 0)) to += 8;
                            if (GetInputAxe(h1, ASSEV, 0)) to += 16;
                            if (GetInputAxe(h1, ASSEU, 0)) to += beldenoISOClass.statOutputMax;
                            if (GetInputAxe(h1, ASSEC, 0)) to += 64;
                            // Example: with only the X and Z inputs on, the byte is 1 + 4 = 5,
                            // reported as "05".
                            Risposta = System.Convert.ToByte(to).ToString("X2");
                        }
                        Risposta += "$";
                        break;
                    case 241:
                        {
                            // The override is converted back to the host scale before it is
                            // reported.
                            int mm = (int)OvrConvertion(GetOverrideValue(h1, 0), IN2SELNOVEL);
                            Risposta = mm.ToString() + "$";
                        }
                        break;
                    case 242:
                        // lineISOStop is reported as stored. ParseCmd itself never changes it.
                        Risposta = lineISOStop.ToString() + "$";
                        break;
                    case 243:
                        // On the T1110 below level 4 the piece counter is not kept and always
                        // reads 0.
                        if (board == TBoardType.BOARDTYPE_T1110 && Livello < 4)
                        {
                            // pezziISOStop is forced to 0 here, so the cached count reads 0 as
                            // well.
                            pezziISOStop = 0;
                            Risposta = pezziISOStop.ToString() + "$";
                        }
                        else
                        {
                            int riga;
                            // This is the same counter read as isoResume, which uses the value to
                            // decide whether recovery is possible.
                            PLCGetMem(h1, beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_COUNT_PEZZI), &riga);
                            pezziISOStop = riga;
                            Risposta = pezziISOStop.ToString() + "$";
                        }
                        break;
                    case 200:
                        {
                            int pz;
                            // Reads back the int written by "&20 Q200". If the read fails, the
                            // reply is a bare "$".
                            if (GetDataMem(h1, &pz, 2400, 4))
                            {
                                Risposta = pz.ToString() + "$";
                            }
                            else
                            {
                                Risposta = "$";
                            }
                        }
                        break;
                    case 300:
                        {
                            // pp holds 20 chars, so the 40-byte read fits it exactly.
                            char[] pp = new char[20];
                            fixed (char* p = pp)
                            {
                                // If the read fails, Risposta stays empty and no reply is sent.
                                if (GetDataMem(h1, p, 4400, 40))
                                {
                                    StringBuilder temp = new StringBuilder();
                                    // The text is read up to the first zero char or 20 chars,
                                    // mirroring the 40-byte write of code 300.
                                    for (int i = 0; i < 20; i++)
                                        if (pp[i] != 0) temp.Append(pp[i]); else break;
                                    Risposta = temp.ToString() + "$";
                                }
                            }
                        }
                        break;
                    case 0:
                        Risposta = CodeErrorStr + "$";
                        // The error code is reported once, then reset to "0".
                        CodeErrorStr = "0";
                        break;
                    default:
                        // Unknown read codes give "$", and nothing is queued.
                        Comando = "";
                        Risposta = "$";
                        ret = false;
                        break;
                }
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "%81 S") == 1)  //ISO - Leggi UF
            {
                // This switch has no default, so an unknown S read code leaves Risposta empty and
                // sends nothing.
                switch ((int)val)
                {
                    case 0:
                    case 1:
                    case 2:
                    case 3:
                    case 4:
                    // The T1110 values are stored big-endian and reversed back after the read. If
                    // the read fails there is no reply.
                    case 5:
                        if (board == TBoardType.BOARDTYPE_T1110)
                        {
                            int pp;
                            // Example: code 3 reads user address 11303, the one "&20 S3" writes on
                            // the T1110.
                            if (GetDataUser(h1, &pp, 11000 + (int)(300 + val), 4))
                            {
                                pp = ReverseBytes(pp);
                                Risposta = pp.ToString() + "$";
                            }
                        }
                        else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                        {
                            int pp;
                            // Example: code 3 reads 0x10770000 on the T1100, with no byte
                            // reversal.
                            if (GetDataUser(h1, &pp, 0x10740000 + (int)(0x10000 * val), 4))
                            {
                                Risposta = pp.ToString() + "$";
                            }
                        }
                        break;
                    case 6:
                        if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                        {
                            int pp;
                            // Code 6 reads the same address the "&20 S6" write uses, with an
                            // offset of 0.
                            if (GetDataUser(h1, &pp, 0x10850000 + (int)(0x10000 * (val - 6)), 4))
                            {
                                Risposta = pp.ToString() + "$";
                            }
                        }
                        break;
                    case 7:
                        if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                        {
                            int pp;
                            if (GetDataUser(h1, &pp, 0x10880000 + (int)(0x10000 * (val - 7)), 4))
                            {
                                Risposta = pp.ToString() + "$";
                            }
                        }
                        break;
                    case 8:
                        if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                        {
                            bool pp = false;
                            PLCGetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_SISTEMA_PLUS), &pp);
                            if (pp) Risposta = "1$"; else Risposta = "0$";
                        }
                        break;
                    case 9:
                        if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                        {
                            bool pp = false;
                            PLCGetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_VSERIES), &pp);
                            if (pp) Risposta = "1$"; else Risposta = "0$";
                        }
                        break;
                    case 10:
                        if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                        {
                            bool pp = false;
                            PLCGetBit(h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_COIL), &pp);
                            if (pp) Risposta = "1$"; else Risposta = "0$";
                        }
                        break;
                    case 99:
                        if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                        {
                            // Code 99 has no write counterpart here and needs level 10 or above.
                            if (Livello > 9)
                            {
                                int pp;
                                if (GetDataUser(h1, &pp, 0x10970000, 4))
                                {
                                    Risposta = pp.ToString() + "$";
                                }
                            }
                        }
                        break;
                }
            }
            else if (ip_ConvRigaASCII_MAT(out val, Comando, "%81 E0") == 1)  //ISO - Leggi EG
            {
                // The index is scaled by 4 because each global is a 4-byte float.
                val *= 4;
                // Example: index 3 reads the four bytes at data address 12 into bb, the same place
                // an E03 write stores its float.
                float bb;
                // A failed read leaves Risposta empty, so no reply is sent.
                if (GetDataMem(h1, &bb, (int)val, 4))
                {
                    // Whole values are printed without decimals. Example: 3.0 becomes "3" and 2.5
                    // becomes "2,5" with the local separator.
                    if ((bb - (int)bb) == 0)
                    {
                        // The int cast also drops the sign of a zero fraction test, so -3.0 prints
                        // as "-3".
                        Risposta = ((int)bb).ToString().Replace(nDecOut, nDecIn) + "$";
                    }
                    else Risposta =
                        bb.ToString(fDEC).Replace(nDecOut, nDecIn) + "$";
                }
            }
            else if (Comando.Contains("%51 "))
            {
                if (board == TBoardType.BOARDTYPE_T1110)
                {
                    // The T1110 reply lists X then Y, each as a converted value and a raw int
                    // joined by ',', for example "X<value>,<int>Y<value>,<int>Z0.0,0$".
                    Risposta = "X";
                    int word;
                    // The replies from GetDataUser are not checked here. If a read fails, the
                    // value left in word is what gets reported.
                    GetDataUser(h1, &word, 0x2717, 4);
                    // Each word is byte-reversed after the read, matching the reversal @51 does
                    // before storing on the T1110.
                    word = ReverseBytes(word);
                    // LongToFloat turns the board word back into the float that @51 stored through
                    // FloatToLong.
                    float value = LongToFloat(h1, word);
                    Risposta += value.ToString(fDEC).Replace(nDecOut, nDecIn);
                    Risposta += ",";
                    GetDataUser(h1, &word, 0x2719, 4);
                    word = ReverseBytes(word);
                    // The second word of each pair is printed as a plain int, with no conversion.
                    Risposta += word.ToString();
                    Risposta += "Y";
                    GetDataUser(h1, &word, 0x2718, 4);
                    word = ReverseBytes(word);
                    value = LongToFloat(h1, word);
                    Risposta += value.ToString(fDEC).Replace(nDecOut, nDecIn);
                    Risposta += ",";
                    GetDataUser(h1, &word, 0x271A, 4);
                    word = ReverseBytes(word);
                    Risposta += word.ToString();
                    // Z is always reported as zero.
                    Risposta += "Z0.0,0";
                }
                else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                {
                    // On the T1100 the axis is picked by the first letter found in order X, C, V,
                    // U. A command containing X never reaches the others.
                    if (Comando.Contains("X"))
                    {
                        // The T1100 words need no byte reversal. They are read from the addresses
                        // @51 writes for X and Y.
                        Risposta = "X";
                        int word;
                        GetDataUser(h1, &word, 0x10640000, 4);
                        float value = LongToFloat(h1, word);
                        Risposta += value.ToString(fDEC).Replace(nDecOut, nDecIn);
                        Risposta += ",";
                        GetDataUser(h1, &word, 0x10660000, 4);
                        Risposta += word.ToString();
                        Risposta += "Y";
                        GetDataUser(h1, &word, 0x10650000, 4);
                        value = LongToFloat(h1, word);
                        Risposta += value.ToString(fDEC).Replace(nDecOut, nDecIn);
                        Risposta += ",";
                        GetDataUser(h1, &word, 0x10670000, 4);
                        Risposta += word.ToString();
                        Risposta += "Z0.0,0";
                    }
                    else if (Comando.Contains("C"))
                    {
                        // C needs level 6 or above on the T1100.
                        if (Livello > 5)
                        {
                            Risposta = "C";
                            int word;
                            GetDataUser(h1, &word, 0x10680000, 4);
                            float value = LongToFloat(h1, word);
                            Risposta += value.ToString(fDEC).Replace(nDecOut, nDecIn);
                            Risposta += ",";
                            GetDataUser(h1, &word, 0x10690000, 4);
                            Risposta += word.ToString();
                        }
                        else
                        {
                            // Below the required level the axis reports "0.0,0". Risposta is
                            // appended to rather than set.
                            Risposta += "C0.0,0";
                        }
                    }
                    else if (Comando.Contains("V"))
                    {
                        // V and U need level 9 or above and an old T1100 or an EI0800 sub-board.
                        // Otherwise "0.0,0" is appended.
                        if (Livello > 8)
                        {
                            if (_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                            {
                                Risposta = "V";
                                int word;
                                GetDataUser(h1, &word, 0x10860000, 4);
                                float value = LongToFloat(h1, word);
                                Risposta += value.ToString(fDEC).Replace(nDecOut, nDecIn);
                                Risposta += ",";
                                GetDataUser(h1, &word, 0x10870000, 4);
                                Risposta += word.ToString();
                            }
                            else if (_subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                            {
                                Risposta = "V";
                                int word;
                                GetDataUser(h1, &word, 0x10920000, 4);
                                float value = LongToFloat(h1, word);
                                Risposta += value.ToString(fDEC).Replace(nDecOut, nDecIn);
                                Risposta += ",";
                                GetDataUser(h1, &word, 0x10930000, 4);
                                Risposta += word.ToString();
                            }
                            else Risposta += "V0.0,0";
                        }
                        else
                        {
                            Risposta += "V0.0,0";
                        }
                    }
                    else if (Comando.Contains("U"))
                    {
                        if (Livello > 8)
                        {
                            if (_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                            {
                                Risposta = "U";
                                int word;
                                GetDataUser(h1, &word, 0x10880000, 4);
                                float value = LongToFloat(h1, word);
                                Risposta += value.ToString(fDEC).Replace(nDecOut, nDecIn);
                                Risposta += ",";
                                GetDataUser(h1, &word, 0x10890000, 4);
                                Risposta += word.ToString();
                            }
                            else if (_subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                            {
                                Risposta = "U";
                                int word;
                                GetDataUser(h1, &word, 0x10940000, 4);
                                float value = LongToFloat(h1, word);
                                Risposta += value.ToString(fDEC).Replace(nDecOut, nDecIn);
                                Risposta += ",";
                                GetDataUser(h1, &word, 0x10950000, 4);
                                Risposta += word.ToString();
                            }
                            else Risposta += "U0.0,0";
                        }
                        else
                        {
                            Risposta += "U0.0,0";
                        }
                    }
                }

                // The terminator is appended on every path, so an unmatched board or axis letter
                // gives just "$".
                Risposta += "$";
            }
            else if (ip_ConvRigaASCII_MAT(out val, Comando, "E0") == 1)  //ISO - Scrivi EG
            {
                // Writes a global float. A line without '=' does nothing and gets no reply.
                int eq = Comando.IndexOfAny("=".ToCharArray());
                if (eq >= 0)
                {
                    float pos2;
                    int pppos = 0;
                    bool ispos = false;

                    {
                        // A value that does not parse is written as 0. Globals 2 and 3 also hold a
                        // position that is copied to user memory in board format.
                        if (!float.TryParse(Comando.Substring(eq + 1).Replace(nDecIn, nDecOut), out pos2)) pos2 = 0;
                        switch ((int)val)
                        {
                            case 2:
                            case 3:
                                ispos = true;
                                // Example: global 2 set to 10 is converted by FloatToLong for the
                                // user copy. The unconverted float 10 still goes to global memory
                                // below.
                                pppos = FloatToLong(h1, pos2);
                                if (board == TBoardType.BOARDTYPE_T1110)
                                {
                                    pppos = ReverseBytes(pppos);
                                }
                                break;
                        }
                        if (board == TBoardType.BOARDTYPE_T1110)
                        {
                            // Other globals skip the user-memory write and go straight to global
                            // memory. On the T1110 global 2 goes to 0x2713.
                            if (!ispos || SetDataUser(h1, &pppos, 0x2710 + (int)(val + 1), 4))
                            {
                                val *= 4;
                                // Example: global 5 is written at data address 20. The %81 E0 read
                                // uses the same scaling by 4.
                                if (SetDataMem(h1, &pos2, (int)val, 4)) Risposta = "$";
                            }
                        }
                        else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                        {
                            // On the T1100 global 2 goes to 0x10600000 and global 3 to 0x10610000.
                            if (!ispos || SetDataUser(h1, &pppos, 0x10600000 + (int)((val - 2) * 0x10000), 4))
                            {
                                val *= 4;
                                if (SetDataMem(h1, &pos2, (int)val, 4)) Risposta = "$";
                            }
                        }
                    }
                }
            }

            else if (ip_ConvRigaASCII_NUM(out val, Comando, "FC") == 1)  //ISO - Scrivi FG
            {
                // FC writes go to user memory only, unlike E0, which also writes global memory.
                int eq = Comando.IndexOfAny("=".ToCharArray());
                if (eq >= 0)
                {
                    float pos2;
                    int pppos;
                    bool ispos = false;
                    {
                        if (!float.TryParse(Comando.Substring(eq + 1).Replace(nDecIn, nDecOut), out pos2)) pos2 = 0;
                        // FC1/FC2 and FC3/FC4 go to separate user-memory blocks. Any other index
                        // writes nothing and sends no reply.
                        switch ((int)val)
                        {
                            case 1:
                            case 2:
                                ispos = true;
                                pppos = FloatToLong(h1, pos2);
                                if (board == TBoardType.BOARDTYPE_T1110)
                                {
                                    pppos = ReverseBytes(pppos);
                                    // Example: FC1 goes to 0x2715 and FC2 to 0x2716 on the T1110.
                                    // On the T1100 they go to 0x10620000 and 0x10630000.
                                    if (!ispos || SetDataUser(h1, &pppos, 0x2710 + (int)(val + 4), 4))
                                    {
                                        Risposta = "$";
                                    }
                                }
                                else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    if (!ispos || SetDataUser(h1, &pppos, 0x10620000 + (int)((val - 1) * 0x10000), 4))
                                    {
                                        Risposta = "$";
                                    }
                                }
                                break;
                            case 3:
                            case 4:
                                ispos = true;
                                pppos = FloatToLong(h1, pos2);
                                if (board == TBoardType.BOARDTYPE_T1110)
                                {
                                    pppos = ReverseBytes(pppos);
                                    // Example: FC3 goes to 0x271B and FC4 to 0x271C on the T1110,
                                    // and to 0x10680000 and 0x10690000 on the T1100.
                                    if (!ispos || SetDataUser(h1, &pppos, 0x2710 + (int)(val + 8), 4))
                                    {
                                        Risposta = "$";
                                    }
                                }
                                else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    if (!ispos || SetDataUser(h1, &pppos, 0x10680000 + (int)((val - 3) * 0x10000), 4))
                                    {
                                        Risposta = "$";
                                    }
                                }
                                break;
                        }
                    }
                }
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "MSC") == 1)    //ISO - Messaggio
            {
                // MSC becomes a PLC write of the message number followed by the message bit. The
                // G165 line that follows waits on that bit.
                ret = true;
                // Example: "MSC12" becomes G503F<M_MESSAGE>L12K<B_MESSAGE>, with the numbers
                // supplied by Mem2Mem and Bit2Bit.
                Comando = "G503F" + Mem2Mem(beldenoISOClass.plcMem.M_MESSAGE).ToString() + "L" + val.ToString() + "K" + Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE).ToString();
                mCommand[0] = "G165F" + Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE).ToString();
                // multicommand 1 tells the caller to queue mCommand[0] after Comando.
                multicommand = 1;
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "MSP") == 1)    //ISO - Messaggio
            {
                ret = true;
                Comando = "G503F" + Mem2Mem(beldenoISOClass.plcMem.M_MESSAGE).ToString() + "L" + val.ToString() + "K" + Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE).ToString();
                mCommand[0] = "G165F" + Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE).ToString();
                mCommand[1] = "G5";
                // MSP adds G5 after the message, which pauses after the message is shown.
                multicommand = 2;
                Risposta = "$";
            }
            else if (Comando.Contains("FP"))
            {
                // FP follows the same path as MSP with a fixed message number. Contains matches
                // "FP" anywhere in the line, and this test runs before the G, M and @ branches.
                ret = true;
                // FP uses message number 999.
                Comando = "G503F" + Mem2Mem(beldenoISOClass.plcMem.M_MESSAGE).ToString() + "L999K" + Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE).ToString();
                mCommand[0] = "G165F" + Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE).ToString();
                mCommand[1] = "G5";
                multicommand = 2;
                Risposta = "$";
            }
            else if (Comando.Contains("(IP)"))
            {
                // On a T1110 below level 4 the piece-count markers are acknowledged and dropped.
                if (board == TBoardType.BOARDTYPE_T1110 && Livello < 4)
                {
                    Comando = "";
                    Risposta = "$";
                    ret = false;
                }
                else
                {
                    ret = true;
                    // (IP) counts pieces. The incremented count is written into the PLC piece
                    // counter, which resume and the 243 read use.
                    isoCountIP++;
                    // Example: with isoCountIP at 4, (IP) raises it to 5 and queues a G503 that
                    // writes L5 into M_COUNT_PEZZI.
                    Comando = "G503F" + Mem2Mem(beldenoISOClass.plcMem.M_COUNT_PEZZI).ToString() + "L" + isoCountIP.ToString();
                    Risposta = "$";
                }
            }
            else if (Comando.Contains("(IP0)"))
            {
                if (board == TBoardType.BOARDTYPE_T1110 && Livello < 4)
                {
                    Comando = "";
                    Risposta = "$";
                    ret = false;
                }
                else
                {
                    ret = true;
                    // (IP0) restarts counting from 0, so the next (IP) writes 1.
                    isoCountIP = 0;
                    Comando = "G503F" + Mem2Mem(beldenoISOClass.plcMem.M_COUNT_PEZZI).ToString() + "L" + isoCountIP.ToString();
                    Risposta = "$";
                }
            }
            else if (Comando.Contains("(ZEROVELNORM)"))
            {
                if (board == TBoardType.BOARDTYPE_T1110 && Livello < 4)
                {
                    Comando = "";
                    Risposta = "$";
                    ret = false;
                }
                else
                {
                    ret = true;
                    // The zero speed is sent in thousandths, and the arc factor follows as a
                    // second command.
                    Comando = "G615 F" + (ZeroVelNorm * 1000).ToString("0").Replace(nDecOut, nDecIn) + Environment.NewLine;
                    // Example: ZeroVelNorm 0.5 queues "G615 F500" followed by a newline, and a
                    // KVelG2G3Norm of 1500 then gives "G630F1500".
                    mCommand[0] = "G630F" + KVelG2G3Norm.ToString("0").Replace(nDecOut, nDecIn);
                    multicommand = 1;
                    Risposta = "$";
                }
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "G") == 1)
            {
                #region G case
                // ret is true by default in the G block, so a case that leaves it alone queues
                // Comando, whether rewritten or unchanged.
                ret = true;
                switch ((int)val)
                {
                    #region ISO
                    // G0 and G1 update lastCmd, so later coordinate-only lines reuse the mode.
                    case 0:
                        // lastCmd is updated before the call, even when G0G1 then queues nothing.
                        lastCmd = (int)val;
                        ret = G0G1(ref Comando, lastCmd);
                        if (!ret) Risposta = "$";
                        break;
                    case 1:
                        lastCmd = (int)val;
                        ret = G0G1(ref Comando, lastCmd);
                        if (!ret) Risposta = "$";
                        break;
                    case 4:
                        // Example: F0.5 gives "G04 F500". F0 is raised to 0.01 and gives F10.
                        if (ip_ConvRigaASCII_NUM(out val, Comando, "F") == 1)
                            if (val == 0) val = 0.01f;
                        // The dwell is sent as the F value times 1000, truncated to int.
                        Comando = "G04 F" + ((int)(val * 1000)).ToString().Replace(nDecOut, nDecIn);
                        break;
                    case 6:
                        // Jog is only allowed outside ISO mode. In ISO mode it is acknowledged and
                        // nothing moves.
                        if (!inISO)
                        {
                            // Example: F2000 gives Jog_vel 2 for X, Y, C, U, V and B. Z and W
                            // multiply back by 1000 and get 2000.
                            if (ip_ConvRigaASCII_NUM(out val, Comando, "F") == 1)
                                Jog_vel = val / 1000.0f;

                            // ret starts false, so a line with no axis word takes the failure path
                            // and stops the jogs.
                            ret = false;

                            // Direction 1 is minus and 0 is plus. Only one direction per axis is
                            // taken, and minus is checked first.
                            if (ip_ConvRigaASCII_NUM(out val, Comando, "X-") != -1) ret = StartJog(h1, ASSEX, 1, Jog_vel, 0, 0, 0);
                            else if (ip_ConvRigaASCII_NUM(out val, Comando, "X+") != -1) ret = StartJog(h1, ASSEX, 0, Jog_vel, 0, 0, 0);
                            // Axes are tested independently, so one line can start jogs on several
                            // axes. ret keeps only the last result.
                            if (ip_ConvRigaASCII_NUM(out val, Comando, "Y-") != -1) ret = StartJog(h1, ASSEY, 1, Jog_vel, 0, 0, 0);
                            else if (ip_ConvRigaASCII_NUM(out val, Comando, "Y+") != -1) ret = StartJog(h1, ASSEY, 0, Jog_vel, 0, 0, 0);
                            if (ip_ConvRigaASCII_NUM(out val, Comando, "Z-") != -1)
                            {
                                // With fTesta 1 the Z keys jog the W head, and only when
                                // checkFresaPark() allows it.
                                if (fTesta == 0) ret = StartJog(h1, ASSEZ, 1, Jog_vel * 1000, 0, 0, 0);
                                else if (fTesta == 1)
                                {
                                    if (checkFresaPark())
                                    {
                                        ret = StartJog(h1, ASSEW, 1, Jog_vel * 1000, 0, 0, 0);
                                    }
                                }
                            }
                            else if (ip_ConvRigaASCII_NUM(out val, Comando, "Z+") != -1)
                            {
                                if (fTesta == 0) ret = StartJog(h1, ASSEZ, 0, Jog_vel * 1000, 0, 0, 0);
                                else if (fTesta == 1)
                                {
                                    if (checkFresaPark())
                                    {
                                        ret = StartJog(h1, ASSEW, 0, Jog_vel * 1000, 0, 0, 0);
                                    }
                                }
                            }
                            // W jogs ignore fTesta and checkFresaPark() and always drive ASSEW.
                            if (ip_ConvRigaASCII_NUM(out val, Comando, "W-") != -1)
                            {
                                ret = StartJog(h1, ASSEW, 1, Jog_vel * 1000, 0, 0, 0);
                            }
                            else if (ip_ConvRigaASCII_NUM(out val, Comando, "W+") != -1)
                            {
                                ret = StartJog(h1, ASSEW, 0, Jog_vel * 1000, 0, 0, 0);
                            }
                            // The T1110 adds only C, on h_exp. U, V and B words are not jogged on
                            // this board.
                            if (board == TBoardType.BOARDTYPE_T1110)
                            {
                                if (fSistema)
                                {
                                    if (ip_ConvRigaASCII_NUM(out val, Comando, "C-") != -1) ret = StartJog(h_exp, ASSEC, 1, Jog_vel, 0, 0, 0);
                                    else if (ip_ConvRigaASCII_NUM(out val, Comando, "C+") != -1) ret = StartJog(h_exp, ASSEC, 0, Jog_vel, 0, 0, 0);
                                }
                                // ret reflects only the last jog started. If it failed, all axes
                                // are stopped so no axis keeps jogging alone.
                                if (ret) Risposta = "$";
                                else
                                {
                                    // StopAll covers h1, so the C axis on h_exp needs its own
                                    // StopJog.
                                    StopAll(h1);
                                    if (fSistema) StopJog(h_exp, ASSEC);
                                }
                            }
                            else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                if (fSistema)
                                {
                                    if (ip_ConvRigaASCII_NUM(out val, Comando, "C-") != -1) ret = StartJog(h1, ASSEC, 1, Jog_vel, 0, 0, 0);
                                    else if (ip_ConvRigaASCII_NUM(out val, Comando, "C+") != -1) ret = StartJog(h1, ASSEC, 0, Jog_vel, 0, 0, 0);
                                }
                                if (fFresa)
                                {
                                    if (ip_ConvRigaASCII_NUM(out val, Comando, "U-") != -1) ret = StartJog(h1, ASSEU, 1, Jog_vel, 0, 0, 0);
                                    else if (ip_ConvRigaASCII_NUM(out val, Comando, "U+") != -1) ret = StartJog(h1, ASSEU, 0, Jog_vel, 0, 0, 0);
                                    if (ip_ConvRigaASCII_NUM(out val, Comando, "V-") != -1)
                                    {
                                        // With fTesta 1, V jogs drive the U axis.
                                        if (fTesta == 0) ret = StartJog(h1, ASSEV, 1, Jog_vel, 0, 0, 0);
                                        else if (fTesta == 1) ret = StartJog(h1, ASSEU, 1, Jog_vel, 0, 0, 0);
                                    }
                                    else if (ip_ConvRigaASCII_NUM(out val, Comando, "V+") != -1)
                                    {
                                        if (fTesta == 0) ret = StartJog(h1, ASSEV, 0, Jog_vel, 0, 0, 0);
                                        else if (fTesta == 1) ret = StartJog(h1, ASSEU, 0, Jog_vel, 0, 0, 0);
                                    }
                                }
                                // B is jogged only on coil machines with the T1100.
                                if (fCoil)
                                {
                                    if (ip_ConvRigaASCII_NUM(out val, Comando, "B-") != -1) ret = StartJog(h1, ASSEB, 1, Jog_vel, 0, 0, 0);
                                    else if (ip_ConvRigaASCII_NUM(out val, Comando, "B+") != -1) ret = StartJog(h1, ASSEB, 0, Jog_vel, 0, 0, 0);
                                }
                                if (ret) Risposta = "$";
                                else
                                {
                                    // On failure, each axis jog the flags allowed is stopped by
                                    // its own call, using the same flags that let it start.
                                    StopJog(h1, ASSEX);
                                    StopJog(h1, ASSEY);
                                    StopJog(h1, ASSEZ);
                                    StopJog(h1, ASSEW);
                                    if (fSistema) StopJog(h1, ASSEC);
                                    if (fFresa)
                                    {
                                        StopJog(h1, ASSEU);
                                        StopJog(h1, ASSEV);
                                    }
                                    if (fCoil) StopJog(h1, ASSEB);
                                }
                            }
                        }
                        else
                        {
                            Risposta = "$";
                        }
                        // Jog is fully handled here and is never queued.
                        ret = false;
                        break;
                    case 50:
                        // G50 becomes G53 with the requested axis letters, with Z mapped to W when
                        // fTesta is 1.
                        if (Comando.Contains("G50"))
                        {
                            // Example: "G50 X Z" with fTesta 1 becomes "G53 X W". Letters are
                            // tested for presence only, so any values are dropped.
                            string tog = "G53";
                            if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "X") != -1) tog += " X";
                            if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "Y") != -1) tog += " Y";
                            if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "Z") != -1)
                            {
                                if (fTesta == 0)
                                {
                                    tog += " Z";
                                }
                                else if (fTesta == 1)
                                {
                                    tog += " W";
                                }
                            }
                            if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "W") != -1) tog += " W";
                            // C is added only on the T1100 with fSistema, and U and V only on the
                            // T1100 with fFresa.
                            if (fSistema)
                            {
                                if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "C") != -1) tog += " C";
                            }
                            if (fFresa)
                            {
                                if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "U") != -1) tog += " U";
                                    if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "V") != -1)
                                        if (fTesta == 0) tog += " V";
                                        else if (fTesta == 1) tog += " U";
                                }
                            }
                            // Comando is replaced only when the text contains "G50". Otherwise the
                            // line is queued unchanged.
                            Comando = tog;
                        }
                        break;
                    case 51:
                        {
                            UInt32 wait = 0;
                            ret = true;
                            // On the T1100 homing is done by the board's calibration, so the
                            // parameters are reset first. wait is 0 for that path and 2 for
                            // queuing a G51 command.
                            if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                // On the T1100 every G51 resets the parameters of all axes the
                                // flags enable, whichever letters the line holds.
                                SetACalibrationParam(h1, ASSEX, 0, 1, -1, 0);
                                SetACalibrationParam(h1, ASSEY, 0, 1, -1, 0);
                                SetACalibrationParam(h1, ASSEZ, 0, 0, -1, 0);
                                SetACalibrationParam(h1, ASSEW, 0, 0, -1, 0);
                                if (fFresa)
                                {
                                    SetACalibrationParam(h1, ASSEU, 0, 0, -1, 0);
                                    SetACalibrationParam(h1, ASSEV, 0, 0, -1, 0);
                                }
                                if (fSistema) SetACalibrationParam(h1, ASSEC, 0, 0, -1, 0);
                                wait = 0;
                            }
                            else
                            {
                                wait = 2;
                            }

                            // wait is 2 on every board except the T1100, so those boards queue a
                            // rebuilt G51.
                            if (wait == 2)
                            {
                                ret = false;
                                Risposta = "$";
                                // Example: "G51 X- Z-" with fTesta 0 becomes "G51XZ". Only letters
                                // followed by '-' count.
                                string tog = "G51";
                                if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "X-") != -1)
                                {
                                    // Homing X or Y also zeroes the tracked position and the last
                                    // rapid position.
                                    last_g0_posX = posX = 0;
                                    tog += "X";
                                    ret = true;
                                }
                                if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "Y-") != -1)
                                {
                                    last_g0_posY = posY = 0;
                                    tog += "Y";
                                    if (fSistema)
                                    {
                                        if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                        {
                                            // On the T1100 with fSistema, homing Y homes C as
                                            // well.
                                            tog += "C";
                                        }
                                    }
                                    ret = true;
                                }
                                if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "Z-") != -1)
                                {
                                    if (fTesta == 0) tog += "Z";
                                    else if (fTesta == 1)
                                    {
                                        // With fTesta 1 and checkFresaPark() false, Z adds no
                                        // letter but still sets ret, so a bare "G51" can be
                                        // queued.
                                        if (checkFresaPark()) tog += "W";
                                    }
                                    ret = true;
                                }
                                if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "C-") != -1)
                                    {
                                        tog += "C";
                                        ret = true;
                                    }
                                    if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "U-") != -1)
                                    {
                                        tog += "U";
                                        ret = true;
                                    }
                                    if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "V-") != -1)
                                    {
                                        if (fTesta == 0) tog += "V";
                                        else if (fTesta == 1) tog += "U";
                                        ret = true;
                                    }
                                }
                                // If no axis letter was present, nothing is queued.
                                if (ret) Comando = tog;
                                else Comando = "";
                            }
                            else
                            {
                                // ret is still true from above, so the first failed calibration
                                // turns the whole result false.
                                if (ip_ConvRigaASCII_NUM(out val, Comando, "X-") != -1)
                                {
                                    last_g0_posX = posX = 0;
                                    // The results are ANDed, so any failure stops all motion and
                                    // sends no reply.
                                    ret &= MySetACalibration(ASSEX, true);
                                }
                                if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "Y-") != -1)
                                {
                                    last_g0_posY = posY = 0;
                                    ret &= MySetACalibration(ASSEY, true);
                                    if (fSistema)
                                    {
                                        if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                        {
                                            // With fSistema, homing Y also calibrates C.
                                            ret &= SetACalibration(h1, ASSEC, true);
                                        }
                                        else if (board == TBoardType.BOARDTYPE_T1110)
                                        {
                                            ret &= SetACalibration(h_exp, ASSEC, true);
                                        }
                                    }
                                }
                                if (ip_ConvRigaASCII_NUM(out val, Comando, "Z-") != -1)
                                {
                                    if (fTesta == 0)
                                    {
                                        ret &= SetACalibration(h1, ASSEZ, true);
                                    }
                                    else if (fTesta == 1)
                                    {
                                        if (checkFresaPark()) ret &= SetACalibration(h1, ASSEW, true);
                                    }
                                }
                                if (ip_ConvRigaASCII_NUM(out val, Comando, "W-") != -1)
                                {
                                    ret &= SetACalibration(h1, ASSEW, true);
                                }
                                if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    // V maps to U when fTesta is 1, the same swap used by jog and
                                    // G50.
                                    if (ip_ConvRigaASCII_NUM(out val, Comando, "C-") != -1) ret &= SetACalibration(h1, ASSEC, true);
                                    if (ip_ConvRigaASCII_NUM(out val, Comando, "U-") != -1) ret &= SetACalibration(h1, ASSEU, true);
                                    if (ip_ConvRigaASCII_NUM(out val, Comando, "V-") != -1)
                                        if (fTesta == 0) ret &= SetACalibration(h1, ASSEV, true);
                                        else if (fTesta == 1) ret &= SetACalibration(h1, ASSEU, true);
                                }
                                else if (board == TBoardType.BOARDTYPE_T1110)
                                {
                                    if (ip_ConvRigaASCII_NUM(out val, Comando, "C-") != -1) ret &= SetACalibration(h_exp, ASSEC, true);
                                }
                                if (ret) Risposta = "$";
                                else StopAll(h1);
                                // ret is forced false because the calibration calls were made here
                                // and nothing is queued.
                                ret = false;
                            }
                        }
                        break;
                    case 52:
                        if (Comando.Contains("G52"))
                        {
                            string temp;
                            bool ret2 = false;
                            // G52 parses numeric values (result 1), unlike G50 and G54, which only
                            // test whether a letter is present.
                            string cmd = "G56";
                            if (ip_ConvRigaASCII_NUM(out val2, Comando, "X") == 1)
                            {
                                // G52 offsets are sent as G56 with the sign inverted. Example: X10
                                // becomes " X-10". With no axis given, nothing is queued.
                                temp = " X" + (-val2).ToString(fDEC).Replace(nDecOut, nDecIn);
                                cmd += temp;
                                ret2 = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out val2, Comando, "Y") == 1)
                            {
                                temp = " Y" + (-val2).ToString(fDEC).Replace(nDecOut, nDecIn);
                                cmd += temp;
                                ret2 = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out val2, Comando, "Z") == 1)
                            {
                                temp = "";
                                // With fTesta 1 the Z value goes to W. Any other fTesta adds an
                                // empty string but still counts as an axis.
                                if (fTesta == 0) temp = " Z" + (-val2).ToString(fDEC).Replace(nDecOut, nDecIn);
                                else if (fTesta == 1) temp = " W" + (-val2).ToString(fDEC).Replace(nDecOut, nDecIn);
                                cmd += temp;
                                ret2 = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out val2, Comando, "W") == 1)
                            {
                                temp = " W" + (-val2).ToString(fDEC).Replace(nDecOut, nDecIn);
                                cmd += temp;
                                ret2 = true;
                            }
                            if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                if (ip_ConvRigaASCII_NUM(out val2, Comando, "C") == 1)
                                {
                                    temp = " C" + (-val2).ToString(fDEC).Replace(nDecOut, nDecIn);
                                    cmd += temp;
                                    ret2 = true;
                                }
                                if (ip_ConvRigaASCII_NUM(out val2, Comando, "U") == 1)
                                {
                                    temp = " U" + (-val2).ToString(fDEC).Replace(nDecOut, nDecIn);
                                    cmd += temp;
                                    ret2 = true;
                                }
                                if (ip_ConvRigaASCII_NUM(out val2, Comando, "V") == 1)
                                {
                                    temp = "";
                                    if (fTesta == 0) temp = " V" + (-val2).ToString(fDEC).Replace(nDecOut, nDecIn);
                                    else if (fTesta == 1) temp = " U" + (-val2).ToString(fDEC).Replace(nDecOut, nDecIn);
                                    cmd += temp;
                                    ret2 = true;
                                }
                            }
                            // With no axis value, ret becomes false while Risposta stays empty, so
                            // nothing is queued and no reply is sent.
                            if (ret2) Comando = cmd;
                            else ret = false;
                        }
                        break;
                    case 54:
                        if (Comando.Contains("G54"))
                        {
                            // G54 becomes G52 with the axis letters only, with Z mapped to W when
                            // fTesta is 1.
                            string tog = "G52";
                            if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "X") != -1) tog += " X";
                            if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "Y") != -1) tog += " Y";
                            if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "Z") != -1)
                            {
                                if (fTesta == 0) tog += " Z";
                                else if (fTesta == 1) tog += " W";
                            }
                            if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "W") != -1) tog += " W";
                            if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "C") != -1) tog += " C";
                                if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "U") != -1) tog += " U";
                                if (ip_ConvRigaASCII_NUM(out valDummy, Comando, "V") != -1)
                                    if (fTesta == 0) tog += " V";
                                    else if (fTesta == 1) tog += " U";
                            }
                            // Like G50, values are dropped and only the axis letters are
                            // forwarded.
                            Comando = tog;
                        }
                        break;
                    case 67:
                    case 267:
                        // O1 is only acknowledged. Otherwise output P is switched directly, and
                        // nothing is queued.
                        if (ip_ConvRigaASCII_NUM(out val, Comando, "O1") != -1)
                        {
                            Risposta = "$";
                            ret = false;
                        }
                        else if (ip_ConvRigaASCII_NUM(out val, Comando, "P") == 1)
                        {
                            // No reply is set on this path, so the output change is not
                            // acknowledged.
                            SetOutput(h1, (ushort)val, false);
                            ret = false;
                            Comando = "";
                        }
                        // A G67 line with neither O1 nor P keeps ret true and is queued unchanged.
                        break;
                    case 68:
                    case 268:
                        // G68 and G268 switch output P on directly. Without P the line is queued
                        // unchanged.
                        if (ip_ConvRigaASCII_NUM(out val, Comando, "P") == 1)
                        {
                            SetOutput(h1, (ushort)val, true);
                            ret = false;
                            Comando = "";
                        }
                        break;
                    case 1267:
                        if (ip_ConvRigaASCII_NUM(out val, Comando, "P") == 1)
                        {
                            // Example: "G1267 P3 L0.25" becomes "G267 F4 L250" from level 3. Below
                            // level 3 it becomes "G67 F4" plus "G04F250".
                            if (ip_ConvRigaASCII_NUM(out val2, Comando, "L") == 1)
                            {
                                if (Livello < 3)
                                {
                                    // The output number is passed plus one and the time in ms.
                                    // Below level 3 it is split into a switch and a separate
                                    // dwell.
                                    Comando = "G67 F" + ((int)(val + 1)).ToString();
                                    mCommand[0] = "G04F" + ((int)(val2 * 1000)).ToString().Replace(nDecOut, nDecIn);
                                    multicommand = 1;
                                }
                                else
                                {
                                    Comando = "G267 F" + ((int)(val + 1)).ToString() + " L" + ((int)(val2 * 1000)).ToString().Replace(nDecOut, nDecIn);
                                }
                            }
                        }
                        break;
                    case 1268:
                        if (ip_ConvRigaASCII_NUM(out val, Comando, "P") == 1)
                        {
                            if (ip_ConvRigaASCII_NUM(out val2, Comando, "L") == 1)
                            {
                                if (Livello < 3)
                                {
                                    // G1268 mirrors G1267, using G68 and G268.
                                    Comando = "G68 F" + ((int)(val + 1)).ToString();
                                    mCommand[0] = "G04F" + ((int)(val2 * 1000)).ToString().Replace(nDecOut, nDecIn);
                                    multicommand = 1;
                                }
                                else
                                {
                                    Comando = "G268 F" + ((int)(val + 1)).ToString() + " L" + ((int)(val2 * 1000)).ToString().Replace(nDecOut, nDecIn);
                                }
                            }
                        }
                        break;
                    case 93:
                        // Tangential mode is toggled only when its state changes. A repeat is
                        // acknowledged and dropped.
                        if (!fTangenzialitaOn)
                        {
                            // fTangenzialitaOn remembers the state, so only a change emits M12 or
                            // M13.
                            Comando = "M12";
                            fTangenzialitaOn = true;
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                        }
                        break;
                    case 94:
                        if (fTangenzialitaOn)
                        {
                            Comando = "M13";
                            fTangenzialitaOn = false;
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                        }
                        break;
                    case 500:
                        if (Comando.Contains("G500"))
                        {
                            if (fFresa)
                            {
                                string temp;
                                temp = "G602";
                                // G500/G501 target V on head 0 and U on head 1, for milling
                                // machines only.
                                if (fTesta == 0) temp += " V";
                                else if (fTesta == 1) temp += " U";
                                Comando = temp;
                            }
                            else
                            {
                                Comando = "";
                                Risposta = "$";
                                ret = false;
                            }
                        }
                        break;
                    case 501:
                        if (Comando.Contains("G501"))
                        {
                            if (fFresa)
                            {
                                string temp = "G602";
                                string comp;
                                if (fTesta == 0) temp += " V";
                                else if (fTesta == 1) temp += " U";
                                if (ip_ConvRigaASCII_NUM(out val2, Comando, "L") == 1)
                                {
                                    // L and K are copied as given, in fDEC format.
                                    comp = " L" + val2.ToString(fDEC).Replace(nDecOut, nDecIn);
                                    temp += comp;
                                }
                                if (ip_ConvRigaASCII_NUM(out val3, Comando, "K") == 1)
                                {
                                    comp = " K" + val3.ToString(fDEC).Replace(nDecOut, nDecIn);
                                    temp += comp;
                                }
                                if (ip_ConvRigaASCII_NUM(out val, Comando, "F") == 1)
                                {
                                    // The feed is divided by 1000, as for jog. Without P, the
                                    // stored mill wait time is sent as T.
                                    comp = " F" + (val / 1000).ToString(fDEC).Replace(nDecOut, nDecIn);
                                    temp += comp;
                                }
                                if (ip_ConvRigaASCII_NUM(out val4, Comando, "P") == 1)
                                {
                                    // P is formatted with no decimals, so 2.6 becomes "3".
                                    comp = " P" + val4.ToString("0").Replace(nDecOut, nDecIn);
                                    temp += comp;
                                }
                                else
                                {
                                    comp = " T" + TempoAttesaFresa.ToString("0").Replace(nDecOut, nDecIn);
                                    temp += comp;
                                }
                                Comando = temp;
                            }
                            else
                            {
                                Comando = "";
                                Risposta = "$";
                                ret = false;
                            }
                        }
                        break;
                    case 502:
                        if (Comando.Contains("G502"))
                        {
                            // G502 needs level 20 or above and becomes a bare G603.
                            if (Livello > 19)
                            {
                                String temp;
                                temp = "G603";
                                Comando = temp;
                            }
                            else
                            {
                                Comando = "";
                                Risposta = "$";
                                ret = false;
                            }
                        }
                        break;
                    case 503:
                        if (Comando.Contains("G503"))
                        {
                            // G503 needs a coil machine at level 20 or above. Otherwise it is
                            // acknowledged and dropped.
                            if (fCoil && Livello > 19)
                            {
                                String temp, comp;
                                temp = "G603";

                                if (ip_ConvRigaASCII_NUM(out val2, Comando, "L") == 1)
                                {
                                    // G503 scales L, K and P by 1000 but sends F unchanged.
                                    comp = " L" + (val2 * 1000).ToString(fDEC).Replace(nDecOut, nDecIn);
                                    temp += comp;
                                }
                                if (ip_ConvRigaASCII_NUM(out val3, Comando, "K") == 1)
                                {
                                    comp = " K" + (val3 * 1000).ToString(fDEC).Replace(nDecOut, nDecIn);
                                    temp += comp;
                                }
                                if (ip_ConvRigaASCII_NUM(out val, Comando, "F") == 1)
                                {
                                    comp = " F" + val.ToString(fDEC).Replace(nDecOut, nDecIn);
                                    temp += comp;
                                }
                                if (ip_ConvRigaASCII_NUM(out val4, Comando, "P") == 1)
                                {
                                    // Example: P0.5 becomes " P500", and L2 becomes " L2000" in
                                    // fDEC format.
                                    comp = " P" + (val4 * 1000).ToString("0").Replace(nDecOut, nDecIn);
                                    temp += comp;
                                }
                                Comando = temp;
                            }
                            else
                            {
                                Comando = "";
                                Risposta = "$";
                                ret = false;
                            }
                        }
                        break;
                    case 650:
                        // From level 18 G650 passes through unchanged. Below that it is dropped.
                        if (Livello > 17)
                        {

                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                        }
                        break;
                    case 800:   // IA ANTIRIFLESSO
                        if (Comando.Contains("G800"))
                        {
                            // irobot counts follow-on lines. G800 fills eleven of them, so
                            // mCommand must hold at least eleven entries.
                            int irobot = 0;
                            float valX, valY, valR, valF;
                            double rx0, ry0, rx, ry;
                            // Each of X, Y, R and F must parse as a number.
                            if (ip_ConvRigaASCII_NUM(out valX, Comando, "X") != 1) {Comando = "";Risposta = "$";ret = false;}
                            if (ip_ConvRigaASCII_NUM(out valY, Comando, "Y") != 1) {Comando = "";Risposta = "$";ret = false;}
                            if (ip_ConvRigaASCII_NUM(out valR, Comando, "R") != 1) {Comando = "";Risposta = "$";ret = false;}
                            if (ip_ConvRigaASCII_NUM(out valF, Comando, "F") != 1) {Comando = "";Risposta = "$";ret = false;}

                            // The sequence opens with M12, M11 and M18, and closes with M13 and
                            // M15 around the circle moves.
                            Comando = "M12";
                            irobot = 0;mCommand[irobot++] = "M11";
                            mCommand[irobot++] = "M18";
                                                        
                            // The circle starts at angle 0, at centre plus R on X.
                            rx0 = valX + valR*Math.Cos(0);
                            ry0 = valY + valR*Math.Sin(0);
                            // Example: X100 Y50 R10 F6000 gives a rapid move to X110 Y50.
                            mCommand[irobot++] = "G0 X" + rx0.ToString() + " Y" + ry0.ToString();
                            // G600 with a fixed 1.333 on X and Y is the same command form that @57
                            // queues.
                            mCommand[irobot++] = "G600 X1.333 Y1.333";   
                            
                            // cos and sin of PI/2 give the point a quarter turn from the start,
                            // X100 Y60 in the example.
                            rx = valX + valR*Math.Cos(Math.PI/2);
                            ry = valY + valR*Math.Sin(Math.PI/2);
                            // The first two arcs form a full circle at feed F/1000. The next two
                            // run at a tenth of that feed, to −5° and then −15° past the start.
                            mCommand[irobot++] = "G2 X" + rx.ToString() + " Y" + ry.ToString() + " R" + valR.ToString() + " F" + (valF/1000).ToString("0.000");
                            //movimenti inutili, ma solo x inzializzare direzione
                            mCommand[irobot++] = "G2 X" + rx0.ToString() + " Y" + ry0.ToString() + " R-" + valR.ToString() + " F" + (valF/1000).ToString("0.000");
                            // Example: F6000 gives F6.000 for the full circle and F0.600 for the
                            // two slow arcs.
                            rx = valX + valR*Math.Cos(-5*Math.PI/180);
                            ry = valY + valR*Math.Sin(-5*Math.PI/180);
                            mCommand[irobot++] = "G2 X" + rx.ToString() + " Y" + ry.ToString() + " R-" + valR.ToString() + " F" + (valF/10000).ToString("0.000");                            
                            rx = valX + valR*Math.Cos(-15*Math.PI/180);
                            ry = valY + valR*Math.Sin(-15*Math.PI/180);
                            mCommand[irobot++] = "G2 X" + rx.ToString() + " Y" + ry.ToString() + " R-" + valR.ToString() + " F" + (valF/10000).ToString("0.000");
                            
                            // The last move returns by rapid to the centre, before M13 and M15.
                            mCommand[irobot++] = "G0 X" + valX.ToString() + " Y" + valY.ToString();
                            mCommand[irobot++] = "M13";mCommand[irobot++] = "M15";                                                            
                            // multicommand takes the final irobot count, 11 here.
                            multicommand = irobot;
                        }
                        break;
                    case 801:   // IA ANTIRIFLESSO OVALE
                        if (Comando.Contains("G801"))
                        {
                            int irobot = 0;
                            float povalX, povalY, povalI, povalJ, povalF;
                            double povalRX0, povalRY0, povalRX, povalRY;
                            if (ip_ConvRigaASCII_NUM(out povalX, Comando, "X") != 1) {Comando = "";Risposta = "$";ret = false;}
                            if (ip_ConvRigaASCII_NUM(out povalY, Comando, "Y") != 1) {Comando = "";Risposta = "$";ret = false;}
                            if (ip_ConvRigaASCII_NUM(out povalI, Comando, "I") != 1) {Comando = "";Risposta = "$";ret = false;}
                            if (ip_ConvRigaASCII_NUM(out povalJ, Comando, "J") != 1) {Comando = "";Risposta = "$";ret = false;}
                            if (ip_ConvRigaASCII_NUM(out povalF, Comando, "F") != 1) {Comando = "";Risposta = "$";ret = false;}
                            Comando = "M12";
                            irobot = 0;mCommand[irobot++] = "M11";
                            mCommand[irobot++] = "M18";
                            
                            // Example: X100 Y50 I20 J10 starts at X120 Y50, and the first G72 goes
                            // to X100 Y60.
                            povalRX0 = povalX + povalI*Math.Cos(0);
                            povalRY0 = povalY + povalJ*Math.Sin(0);
                            mCommand[irobot++] = "G0 X" + povalRX0.ToString() + " Y" + povalRY0.ToString();
                            
                            povalRX = povalX + povalI*Math.Cos(Math.PI/2);
                            povalRY = povalY + povalJ*Math.Sin(Math.PI/2);
                            mCommand[irobot++] = "G72 X" + povalRX.ToString() + " Y" + povalRY.ToString() + " I" + povalI.ToString() + " J" + povalJ.ToString() + " F" + (povalF/1000).ToString("0.000");
                            mCommand[irobot++] = "G72 X" + povalRX0.ToString() + " Y" + povalRY0.ToString() + " I-" + povalI.ToString() + " J-" + povalJ.ToString() + " F" + (povalF/1000).ToString("0.000");
                            mCommand[irobot++] = "M13";mCommand[irobot++] = "M15";                                                            
                            multicommand = irobot;
                        }
                        break;
                    #endregion
                    // Any other G code is acknowledged and dropped.
                    default:
                        Comando = "";
                        Risposta = "$";
                        ret = false;
                        break;
                }
                #endregion
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "S") == 1) //Velocità Fresa
            {
                #region Velocità fresa
                // The S branch sets no reply and leaves ret false. speedM is read when M3 builds
                // the analog command.
                if (_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    // The spindle speed in rpm is mapped to 0–100 % of the Min..Max range.
                    // Example: min 1000, max 11000, S6000 gives 50. Max equal to Min divides by
                    // zero.
                    float ingresso = (val - GiriMinFresa) * 100.0f / (GiriMaxFresa - GiriMinFresa);
                    if (ingresso > (float)100.0) ingresso = (float)100.0;
                    if (ingresso < 0) ingresso = 0;
                    speedM = (int)ingresso;
                }
                // On other sub-boards speedM keeps its previous value.
                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                {
                    // On EI sub-boards the scale is PointMaxFresa, capped at 5000.
                    float ingresso = (val - GiriMinFresa) * PointMaxFresa / (GiriMaxFresa - GiriMinFresa);
                    // Example: min 1000, max 11000, PointMaxFresa 4000 and S6000 give 2000.
                    if (ingresso > 5000.0f) ingresso = 5000.0f;
                    if (ingresso < 0) ingresso = 0;
                    speedM = (int)ingresso;
                }
                #endregion
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "M") == 1)     //ISO - comandi M
            {
                #region M case
                // ret is true by default in the M block, so M10, M11, M17 and M18 are queued as
                // received.
                ret = true;
                switch ((int)val)
                {
                    case 10:
                    case 11:
                    case 17:
                    case 18:
                        break;
                    case 12:
                        // M12 is passed on as M15.
                        Comando = "M15";
                        break;
                    case 13:
                        // M13/M14 drive the mapped output 14. If it is unmapped (≤0) they are
                        // dropped.
                        if (Output2Output(14) > 0) Comando = "G68 F" + Output2Output(14).ToString(); else Comando = "";
                        break;
                    case 14:
                        // M14 switches the output off with G67, where M13 switches it on with G68.
                        if (Output2Output(14) > 0) Comando = "G67 F" + Output2Output(14).ToString(); else Comando = "";
                        break;
                    case 38:
                        {
                            // Comando is cleared first, so on any other board an empty command is
                            // returned with ret true.
                            Comando = "";
                            // M38/M39 select head 0 or 1. The board reorders the axes, with the
                            // active head's axis placed third, and waits around the change.
                            fTesta = 0;
                            if (board == TBoardType.BOARDTYPE_T1110)
                            {

                                // Example on the T1110: M38 queues G103Z, G04F10, G100XYZW and
                                // G04F10.
                                Comando = "G103Z";
                                mCommand[0] = "G04F10";
                                mCommand[1] = "G100XYZW";
                                mCommand[2] = "G04F10";
                                multicommand = 3;
                            }
                            else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                // On the T1100 the G100 axis list depends on the sub-board: eight
                                // letters on EI0800, four on EI0400 and six otherwise.
                                Comando = "M38";
                                mCommand[0] = "G04F10";
                                if (_subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                    mCommand[1] = "G100XYZWVUAB";
                                else if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP)
                                    mCommand[1] = "G100XYZW";
                                else mCommand[1] = "G100XYZWVU";
                                mCommand[2] = "G04F10";
                                if (Livello < 8)
                                {
                                    multicommand = 3;
                                }
                                else
                                {
                                    // From level 8 the blade gains are sent. A gain of zero falls
                                    // back to the common Kpx/Kpy.
                                    mCommand[3] = "G701X" + ((KpxLama == 0) ? Kpx : KpxLama).ToString();
                                    mCommand[4] = "G701Y" + ((KpyLama == 0) ? Kpy : KpyLama).ToString();
                                    multicommand = 5;
                                }
                            }
                        }
                        break;
                    case 39:
                        {
                            Comando = "";
                            fTesta = 1;
                            if (board == TBoardType.BOARDTYPE_T1110)
                            {
                                Comando = "G103W";
                                mCommand[0] = "G04F10";
                                mCommand[1] = "G100XYWZ";
                                mCommand[2] = "G04F10";
                                multicommand = 3;
                            }
                            else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                Comando = "M39";
                                mCommand[0] = "G04F10";
                                if (_subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                    mCommand[1] = "G100XYWZVUAB";
                                else
                                    if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP)
                                    mCommand[1] = "G100XYWZ";
                                else mCommand[1] = "G100XYWZVU";
                                mCommand[2] = "G04F10";
                                if (Livello < 8)
                                {

                                    multicommand = 3;
                                }
                                else
                                {
                                    // With the mill head and input 34 off, the mill gains are
                                    // used. Otherwise the blade gains are used.
                                    if (fFresa && !ReadInput(Input2Input(34)))
                                    {
                                        mCommand[3] = "G701X" + ((KpxFresa == 0) ? Kpx : KpxFresa).ToString();
                                        mCommand[4] = "G701Y" + ((KpyFresa == 0) ? Kpy : KpyFresa).ToString();
                                    }
                                    else
                                    {
                                        mCommand[3] = "G701X" + ((KpxLama == 0) ? Kpx : KpxLama).ToString();
                                        mCommand[4] = "G701Y" + ((KpyLama == 0) ? Kpy : KpyLama).ToString();
                                    }
                                    multicommand = 5;
                                }
                            }
                        }
                        break;
                    case 40:
                        // M40 is queued as M17, followed by M42.
                        Comando = "M17";
                        mCommand[0] = "M42";
                        multicommand = 1;
                        break;
                    case 42:
                    case 43:
                        // Below level 1 the command is emptied, but ret stays true.
                        if (Livello < 1) Comando = "";
                        break;
                    case 44:
                        // fSpeedMode and changeKvel are set even when M44 is dropped on a milling
                        // setup.
                        fSpeedMode = true;
                        changeKvel = true;
                        // M44 is not applied on a milling setup. changeKvel makes ESC restore the
                        // normal factor.
                        if (!CheckIsFresa()) Comando = "G630F" + KVelG2G3.ToString("0").Replace(nDecOut, nDecIn);
                        else { Comando = ""; Risposta = "$"; ret = false; }
                        break;
                    case 45:
                        // M45 clears both flags and queues the normal arc factor. "$" is set even
                        // though the line is queued.
                        fSpeedMode = false;
                        changeKvel = false;
                        Comando = "";
                        Risposta = "$";
                        ret = true;
                        Comando = "G630F" + KVelG2G3Norm.ToString("0").Replace(nDecOut, nDecIn);
                        break;
                    case 46:
                        qualeM = 46;
                        // Example: "M46 0 1" sets both fNoBascula and fExtraScarico. An empty
                        // token, as from two spaces in a row, has no char 0 and throws
                        // IndexOutOfRangeException.
                        string[] tmp = Comando.Split(' ');
                        fExtraScarico = false;
                        fNoBascula = false;
                        if (tmp.Length > 1)
                        {
                            // The first argument "0" disables the tilting unit, and the second "1"
                            // enables the extra unload. Missing arguments leave both off.
                            fNoBascula = (tmp[1].ToCharArray()[0] == '0');
                        }
                        if (tmp.Length > 2)
                        {
                            fExtraScarico = (tmp[2].ToCharArray()[0] == '1') ? true : false;
                        }
                        // Starting the loader at state 10 arms the '|' poll through qualeM 46.
                        fCarico = 10;   //with out xml
                        Comando = "";
                        Risposta = "$";
                        ret = false;
                        break;
                    case 47:
                        fExtraScarico = true;
                        // M47 starts only the unloader, with the extra unload forced on.
                        fScarico = 10;
                        Comando = "";
                        Risposta = "$";
                        ret = false;
                        break;
                    case 48:
                        // Any non-zero state, negative values included, is set to 99, unlike ESC
                        // and reset, which test for > 0.
                        if (fCarico != 0) fCarico = 99;
                        if (fScarico != 0) fScarico = 99;
                        if (fM200 > 0)
                        {
                            // fM200KO is set only when an M200 sequence was running.
                            fM200 = 0;
                            fM200KO = true;
                        }

                        // Waits 1.2 s after an abort, before replying.
                        Thread.Sleep(1200);

                        Comando = "";
                        Risposta = "$";
                        ret = false;
                        break;
                    case 49:
                        // fM108 is set to 1, and the line is acknowledged and dropped.
                        fM108 = 1;
                        Comando = "";
                        Risposta = "$";
                        ret = false;
                        break;
                    case 50:
                        // A probe is started only when none is running. The value 0, or no
                        // argument, selects qualeM 150, which the '|' poll reports as "-100$".
                        if (inTastatura == 0)
                        {
                            // Example: "M50 5" selects qualeM 50. "M50 0" or a bare "M50" selects
                            // 150.
                            int sp = Comando.IndexOfAny(" ".ToCharArray());
                            if (sp >= 0)
                            {
                                short param;
                                if (!short.TryParse(Comando.Substring(sp + 1), out param)) param = 0;
                                if (param == 0) qualeM = 150;
                                else qualeM = 50;
                            }
                            else
                            {
                                qualeM = 150;
                            }
                            // fTesta 0 probes along V and fTesta 1 along U.
                            if (fTesta == 0)
                            {
                                // Probing steps 1.5 back, probes, then returns to 0 on the axis of
                                // the active head.
                                Comando = "G0V-1.5";
                                mCommand[0] = "G101VF0L0";
                                mCommand[1] = "G0V0";
                                multicommand = 2;
                            }
                            else if (fTesta == 1)
                            {
                                Comando = "G0U-1.5";
                                mCommand[0] = "G101UF0L0";
                                mCommand[1] = "G0U0";
                                multicommand = 2;
                            }
                            else Comando = "";
                            Risposta = "$";
                            ret = true;
                            // inTastatura 1 blocks another M50 until ESC, the T1100 reset or a
                            // completed '|' poll brings it back to 0.
                            inTastatura = 1;
                        }
                        else
                        {
                            // A second M50 while a probe is pending is acknowledged and dropped.
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                        }
                        break;
                    case 51:
                        {
                            int sp = Comando.IndexOfAny(" ".ToCharArray());
                            if (sp >= 0)
                            {
                                float offset;
                                // An offset that does not parse becomes 0. No offset argument uses
                                // the value from XML.
                                if (!float.TryParse(Comando.Substring(sp + 1), out offset)) offset = 0;
                                // Example: "M51 12.5" sets OffsetParkTappeto to 12.5. This parse
                                // uses the local separator, without the nDecIn swap.
                                OffsetParkTappeto = offset;
                            }
                            else OffsetParkTappeto = OffsetParkTappetoXML;
                        }
                        // M51 sets fCarico to 5, where M46 sets it to 10.
                        fCarico = 5;
                        Comando = "";
                        Risposta = "$";
                        ret = false;
                        break;
                    case 52:
                        // Without fSistema, M52 only replies.
                        if (fSistema)
                        {
                            qualeM = 52;
                            fConveyorLenght = 10;
                        }
                        Comando = "";
                        Risposta = "$";
                        ret = false;
                        break;
                    case 53:
                        // Moves the probe axis to the probe amount plus the air gap.
                        if (fTesta == 0) { Comando = "G0V" + (QtaTastatura + QtaAria).ToString(fDEC).Replace(nDecOut, nDecIn); }
                        // Example: QtaTastatura 2.5 and QtaAria 1 with fTesta 1 queue "G0U3.5".
                        if (fTesta == 1) { Comando = "G0U" + (QtaTastatura + QtaAria).ToString(fDEC).Replace(nDecOut, nDecIn); }
                        Risposta = "$";
                        ret = true;
                        break;
                    case 54:
                        // M54 and M55 pass through from level 5 and are emptied below it, with ret
                        // still true.
                        if (Livello < 5) Comando = "";
                        break;
                    case 55:
                        if (Livello < 5) Comando = "";
                        break;
                    case 56:
                        // M56 needs level 9. Below it the line is acknowledged and dropped.
                        if (Livello < 9)
                        {
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                        }
                        else
                        {
                            fSpeedModeAP = true;
                            if (!CheckIsFresa())
                            {
                                // The M56 arc factor comes first and the zero speed second, the
                                // reverse of the M57 and (ZEROVELNORM) order.
                                Comando = "G630F" + KVelG2G3M56.ToString("0").Replace(nDecOut, nDecIn);
                                mCommand[0] = "G615 F" + (ZeroVelM56 * 1000).ToString("0").Replace(nDecOut, nDecIn) + Environment.NewLine;
                                multicommand = 1;
                            }
                            else { Comando = ""; Risposta = "$"; ret = false; }
                        }
                        break;
                    case 57:
                        if (Livello < 9)
                        {
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                        }
                        else
                        {
                            fSpeedModeAP = false;
                            // M57 restores the normal zero speed and arc factor, the same pair as
                            // (ZEROVELNORM). Clearing fSpeedModeAP stops ESC from restoring them
                            // again.
                            Comando = "G615 F" + (ZeroVelNorm * 1000).ToString("0").Replace(nDecOut, nDecIn) + Environment.NewLine;
                            mCommand[0] = "G630F" + KVelG2G3Norm.ToString("0").Replace(nDecOut, nDecIn);
                            multicommand = 1;
                        }
                        break;
                    case 58:
                        {
                            // Milling machines, and base V-series machines, just switch outputs
                            // off. Other machines pulse the output on for 100 then switch it off.
                            if (fFresa || (!fFresa & !fSistema & !fGeminus & fVseries))
                            {
                                // f2ndPompa 1 adds a second output, mapped from 46, which is
                                // switched off after the first.
                                if (f2ndPompa == 1)
                                {
                                    Comando = "G67 F" + Output2Output(beldenoISOClass.statOutputMax).ToString();
                                    mCommand[0] = "G67 F" + Output2Output(46).ToString();
                                    multicommand = 1;
                                }
                                else
                                {
                                    Comando = "G67 F" + Output2Output(beldenoISOClass.statOutputMax).ToString();
                                    multicommand = 0;
                                }
                            }
                            else
                            {
                                // The pulse waits G04 F100 between the G68 that switches on and
                                // the G67 that switches off.
                                Comando = "G68 F" + Output2Output(beldenoISOClass.statOutputMax).ToString();
                                mCommand[0] = "G04 F100";
                                mCommand[1] = "G67 F" + Output2Output(beldenoISOClass.statOutputMax).ToString();
                                multicommand = 2;
                            }
                        }
                        break;
                    case 60:
                    case 61:
                        // From level 19, M60 and M61 pass through unchanged.
                        if (Livello < 19)
                        {
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                        }
                        break;
                    case 70:
                        // M70 arms the '|' poll only from level 20. Below that the command is
                        // emptied with ret true.
                        if (Livello < 20) Comando = "";
                        else
                        {
                            qualeM = 70;
                        }
                        break;
                    case 3:
                        if (fFresa)
                        {
                            // Example: speedM 50 on the old board gives L5.000. speedM 2500 on an
                            // EI sub-board gives L2.500.
                            if (_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                            {
                                // The analog value is sent as speedM/10 (0–10.000) on the old
                                // board and speedM/1000 (0–5.000) on EI sub-boards.
                                if (speedM > 0)
                                    Comando = "G69F" + NumAnalog.ToString() + "L" + (speedM / 10d).ToString("0.000").Replace(nDecOut, nDecIn);
                                else Comando = "G69F" + NumAnalog.ToString() + "L0";
                            }
                            if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP || _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                            {
                                if (speedM > 0)
                                    Comando = "G69F" + NumAnalog.ToString() + "L" + (speedM / 1000d).ToString("0.000").Replace(nDecOut, nDecIn);
                                else Comando = "G69F" + NumAnalog.ToString() + "L0";
                            }
                            // The spindle start switches outputs 36, 35 and 33 on, sets the
                            // cooling bit, then waits up to 5000 on input 26.
                            mCommand[0] = "G68F" + Output2Output(36).ToString();
                            mCommand[1] = "G68F" + Output2Output(35).ToString();
                            mCommand[2] = "G68F" + Output2Output(33).ToString();
                            mCommand[3] = "G168F" + Bit2Bit(beldenoISOClass.plcBit.B_TIME_COOL_SP_OFF).ToString();
                            mCommand[4] = "G66F" + Input2Input(26).ToString() + "L5000";
                            multicommand = 5;
                            Risposta = "$";
                            ret = true;
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                        }
                        break;
                    case 5:
                        if (fFresa)
                        {
                            // M5 first sets the analog value to 0, then switches outputs 33 and 36
                            // off, the reverse order of M3.
                            Comando = "G69F" + NumAnalog.ToString() + "L0";
                            mCommand[0] = "G67F" + Output2Output(33).ToString();
                            mCommand[1] = "G67F" + Output2Output(36).ToString();
                            // The spindle stop loads the cooling time into the PLC, then dwells
                            // for the spindle-off time.
                            mCommand[2] = "G503F" + Mem2Mem(beldenoISOClass.plcMem.M_TIME_SPINDLE).ToString() + "L" + TempoRaffreddamentoOFF.ToString() + "K" + Bit2Bit(beldenoISOClass.plcBit.B_TIME_COOL_SP_ON).ToString();
                            // TempoFresaOff is sent as stored, with no scaling.
                            mCommand[3] = "G04F" + TempoFresaOff.ToString();
                            multicommand = 4;
                            Risposta = "$";
                            ret = true;
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                        }
                        break;
                    case 200:
                        // M200 loads TCP data and builds the M46 data from the XML corrections. It
                        // then sets fM200 to 1, which M48 can abort.
                        LoadDataTCP();
                        CreaDatiM46(LoadCorrezioniXml());
                        fM200 = 1;
                        Comando = "";
                        Risposta = "$";
                        ret = false;
                        break;
                    default:
                        // Codes above 200 load M<n>.mac from the MACRO folder. The first line
                        // replaces the command and the others fill mCommand. If the file is
                        // missing, the command passes unchanged.
                        if (val > 200)
                        {
                            // Example: M250 looks for MACRO\M250.mac under APPLICATIONDIR.
                            if (File.Exists(APPLICATIONDIR + "\\MACRO\\M" + val.ToString() + ".mac"))
                            {
                                // An empty macro file has no line 0 to read.
                                string[] righe = System.IO.File.ReadAllLines(APPLICATIONDIR + "\\MACRO\\M" + val.ToString() + ".mac");
                                Comando = righe[0];
                                for (int i = 1; i < righe.Length; i++)
                                {
                                    mCommand[i - 1] = righe[i];
                                }
                                multicommand = righe.Length - 1;
                                Risposta = "$";
                                ret = true;
                            }

                        }
                        else
                        {
                            // M codes up to 200 without a case of their own are acknowledged and
                            // dropped.
                            Comando = "";
                            Risposta = "$";
                            ret = false;
                        }
                        break;
                }
                #endregion
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "@") == 1) // ISO - comandi speciali
            {
                #region @ case
                // In the @ block ret stays false from the top, so only cases that set it true
                // queue anything.
                switch ((int)val)
                {
                    case 51:
                        {
                            ret = false;
                            // @51 sets the X/Y (and C/U/V) pairs only outside ISO mode. It is
                            // always acknowledged.
                            if (!inISO)
                            {
                                if (board == TBoardType.BOARDTYPE_T1110)
                                {
                                    float uno, due;
                                    int ip;
                                    // ip_ConvRigaASCII_NUM2 yields two numbers per letter. The
                                    // first is converted with FloatToLong, and the second is
                                    // stored as a truncated int.
                                    if (ip_ConvRigaASCII_NUM2(out uno, out due, Comando, "X") == 1)
                                    {
                                        ip = FloatToLong(h1, uno);
                                        ip = ReverseBytes(ip);
                                        // On the T1110, the X pair goes to 0x2717 and 0x2719 and
                                        // the Y pair to 0x2718 and 0x271A, the addresses %51 reads
                                        // back.
                                        SetDataUser(h1, &ip, 0x2717, 4);
                                        ip = (int)due;
                                        ip = ReverseBytes(ip);
                                        SetDataUser(h1, &ip, 0x2719, 4);
                                    }
                                    if (ip_ConvRigaASCII_NUM2(out uno, out due, Comando, "Y") == 1)
                                    {
                                        ip = FloatToLong(h1, uno);
                                        ip = ReverseBytes(ip);
                                        SetDataUser(h1, &ip, 0x2718, 4);
                                        ip = (int)due;
                                        ip = ReverseBytes(ip);
                                        SetDataUser(h1, &ip, 0x271A, 4);
                                    }
                                }
                                else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    // On the T1100 the work state is cleared while the pairs are
                                    // written, and set again at the end.
                                    SetWork(h1, false);
                                    float uno, due;
                                    int ip;
                                    if (ip_ConvRigaASCII_NUM2(out uno, out due, Comando, "X") == 1)
                                    {
                                        ip = FloatToLong(h1, uno);
                                        SetDataUser(h1, &ip, 0x10640000, 4);
                                        ip = (int)due;
                                        SetDataUser(h1, &ip, 0x10660000, 4);
                                    }
                                    if (ip_ConvRigaASCII_NUM2(out uno, out due, Comando, "Y") == 1)
                                    {
                                        ip = FloatToLong(h1, uno);
                                        SetDataUser(h1, &ip, 0x10650000, 4);
                                        ip = (int)due;
                                        SetDataUser(h1, &ip, 0x10670000, 4);
                                    }
                                    if (ip_ConvRigaASCII_NUM2(out uno, out due, Comando, "C") == 1)
                                    {
                                        // C needs level 6. V and U need level 9 and a matching
                                        // sub-board.
                                        if (Livello > 5)
                                        {
                                            ip = FloatToLong(h1, uno);
                                            SetDataUser(h1, &ip, 0x10860000, 4);
                                            ip = (int)due;
                                            SetDataUser(h1, &ip, 0x10870000, 4);
                                        }
                                    }
                                    if (ip_ConvRigaASCII_NUM2(out uno, out due, Comando, "V") == 1)
                                    {
                                        if (Livello > 8)
                                        {
                                            if (_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                                            {
                                                ip = FloatToLong(h1, uno);
                                                SetDataUser(h1, &ip, 0x10880000, 4);
                                                ip = (int)due;
                                                SetDataUser(h1, &ip, 0x10890000, 4);
                                            }
                                            if (_subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                            {
                                                ip = FloatToLong(h1, uno);
                                                SetDataUser(h1, &ip, 0x10920000, 4);
                                                ip = (int)due;
                                                SetDataUser(h1, &ip, 0x10930000, 4);
                                            }
                                        }
                                    }
                                    if (ip_ConvRigaASCII_NUM2(out uno, out due, Comando, "U") == 1)
                                    {
                                        if (Livello > 8)
                                        {
                                            if (_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                                            {
                                                ip = FloatToLong(h1, uno);
                                                SetDataUser(h1, &ip, 0x10920000, 4);
                                                ip = (int)due;
                                                SetDataUser(h1, &ip, 0x10930000, 4);
                                            }
                                            if (_subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                            {
                                                ip = FloatToLong(h1, uno);
                                                SetDataUser(h1, &ip, 0x10940000, 4);
                                                ip = (int)due;
                                                SetDataUser(h1, &ip, 0x10950000, 4);
                                            }
                                        }
                                    }
                                    SetWork(h1, true);
                                }
                            }
                            // The reply is "$" both in and out of ISO mode, whatever the writes
                            // returned.
                            Risposta = "$";
                        }
                        break;
                    case 57:
                        {
                            ret = false;
                            if (ip_ConvRigaASCII_NUM(out val, Comando, "X") == 1)  //Acc.
                            {
                                // lastAcc keeps the X value even when it is zero or negative, in
                                // which case nothing else changes.
                                lastAcc[ASSEX] = val;
                                if (lastAcc[ASSEX] > 0)
                                {
                                    // Accel is derived from the ratio and the acceleration time.
                                    // Example: ratio 1, acc 10 gives 1000/600 ≈ 1.67. A value of
                                    // zero or less is ignored.
                                    val = 1000 * (float)m_dRapp / (60 * lastAcc[ASSEX]);
                                    // Axes 0 and 1 get the same accel value, each with
                                    // m_divBiarcAcc.
                                    beldenoISOClass.InterIso.BIARC_SetAccel(val, 0, m_divBiarcAcc);
                                    beldenoISOClass.InterIso.BIARC_SetAccel(val, 1, m_divBiarcAcc);
                                    // Z uses the X value times m_mulBiarcAccZ, only when that
                                    // factor is positive.
                                    if (m_mulBiarcAccZ > 0) beldenoISOClass.InterIso.BIARC_SetAccel(val * m_mulBiarcAccZ, 2, 1);
                                    // Example: an accel of 1.67 queues "G600 X1.67 Y1.67" with a
                                    // trailing newline.
                                    Comando = "G600 X" + val.ToString("0.00").Replace(nDecOut, nDecIn) + " Y" + val.ToString("0.00").Replace(nDecOut, nDecIn) + Environment.NewLine;
                                    ret = true;
                                    lastAccSet = (float)val;
                                }
                            }
                            // Without a positive X value, @57 only replies.
                            Risposta = "$";
                            break;
                        }
                    case 94:
                        float angle;
                        int Rapp;
                        string[] splitted = new string[5];
                        splitted = Comando.Split(',');
                        // A missing angle defaults to 30. An angle above 20 uses the normal G1
                        // threshold, above 8 the box threshold, and anything smaller falls back to
                        // 30 with the normal threshold.
                        if (splitted.Length < 2 || !float.TryParse(splitted[1].Replace(nDecIn, nDecOut), out angle)) angle = 30;
                        Risposta = "$";
                        // Example: "@94,25" keeps the normal threshold and sets m_Angolo to 25.
                        // "@94,15" selects m_dSogliaG1Box and sets m_Angolo to 15.
                        if (angle > 20)
                        {
                            m_dSogliaG1 = m_dSogliaG1Norm;
                            m_Angolo = angle;
                        }
                        else if (angle > 8)
                        {
                            m_dSogliaG1 = m_dSogliaG1Box;
                            m_Angolo = angle;
                        }
                        else
                        {
                            m_dSogliaG1 = m_dSogliaG1Norm;
                            m_Angolo = 30;
                        }
                        if (inISO)
                        {
                            Risposta = "$";
                            // In ISO mode the angle is queued in thousandths. Otherwise it is
                            // written straight to user memory, along with the optional second
                            // value.
                            Comando = "G610F" + (angle * 1000).ToString("0").Replace(nDecOut, nDecIn);
                            // Example: angle 15 queues "G610F15000".
                            ret = true;
                        }
                        else
                        {

                            if (board == TBoardType.BOARDTYPE_T1110)
                            {
                                {
                                    // An optional second value after another ',' goes to the next
                                    // address. Without it, the first write alone earns the reply.
                                    Rapp = FloatToLong(h1, angle);
                                    Rapp = ReverseBytes(Rapp);
                                    if (SetDataUser(h1, &Rapp, 0x2EE1, 4))
                                    {
                                        if (splitted.Length > 2 && splitted[2].Length > 0)
                                        {
                                            if (!float.TryParse(splitted[2].Replace(nDecIn, nDecOut), out angle)) angle = 0;
                                            Rapp = FloatToLong(h1, angle);
                                            Rapp = ReverseBytes(Rapp);
                                            if (SetDataUser(h1, &Rapp, 0x2EE2, 4)) Risposta = "$";
                                        }
                                        else Risposta = "$";
                                    }
                                }
                            }
                            else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                {
                                    // On the T1100, addresses 0x10820000 and 0x10830000 take the
                                    // two values without byte reversal.
                                    Rapp = FloatToLong(h1, angle);
                                    if (SetDataUser(h1, &Rapp, 0x10820000, 4))
                                    {
                                        if (splitted.Length > 2 && splitted[2].Length > 0)
                                        {
                                            if (!float.TryParse(splitted[2].Replace(nDecIn, nDecOut), out angle)) angle = 0;
                                            Rapp = FloatToLong(h1, angle);
                                            if (SetDataUser(h1, &Rapp, 0x10830000, 4)) Risposta = "$";
                                        }
                                        else Risposta = "$";
                                    }
                                }
                            }
                        }
                        break;
                    case 95:
                        splitted = Comando.Split(',');
                        // A missing or unreadable angle becomes 0, which passes the test below
                        // only if m_AngoloMin is negative.
                        if (splitted.Length < 2 || !float.TryParse(splitted[1].Replace(nDecIn, nDecOut), out angle)) angle = 0;
                        Risposta = "$";
                        // The biarc angle changes only above m_AngoloMin.
                        if (angle > m_AngoloMin)
                        {
                            // BIARC_SetAngle changes InterIso directly, and nothing is queued.
                            beldenoISOClass.InterIso.BIARC_SetAngle(angle);
                        }
                        break;
                    case 201:
                        splitted = Comando.Split(',');
                        // OffsetT and OffsetL are fields, so after this call they hold the parsed
                        // values, or 0.
                        if (splitted.Length < 2 || !float.TryParse(splitted[1].Replace(nDecIn, nDecOut), out OffsetT)) OffsetT = 0;
                        if (splitted.Length < 3 || !float.TryParse(splitted[2].Replace(nDecIn, nDecOut), out OffsetL)) OffsetL = 0;
                        Risposta = "$";
                        // The dynamic L offset is queued only from level 18 and within the limit.
                        // It is always acknowledged.
                        if (Livello > 17 && Math.Abs(OffsetL) < Math.Abs(fLimiteOffsetLdinamico))
                        {
                            // Example: OffsetL 0.5 with a limit of 1 queues "G650L0.500".
                            Comando = "G650L" + OffsetL.ToString("0.000").Replace(nDecOut, nDecIn);
                            ret = true;
                        }
                        break;
                    case 202:
                        // Below level 2 Comando is emptied, while ret stays false and no reply is
                        // set.
                        if (Livello < 2)
                        {
                            Comando = "";
                        }
                        else
                        {
                            splitted = Comando.Split(',');
                            // lastVelRot keeps the parsed speed even outside ISO mode, where
                            // nothing else happens and no reply is sent.
                            if (splitted.Length < 2 || !Double.TryParse(splitted[1].Replace(nDecIn, nDecOut), out lastVelRot)) lastVelRot = 0;
                            if (inISO)
                            {
                                if (lastVelRot > 0)
                                {
                                    // A positive speed is doubled and scaled to thousandths. Zero
                                    // or less restores the head's maximum speed.
                                    lastVelRot = lastVelRot * 1000 * 2;
                                    Risposta = "$";
                                    // Example: "@202,1.5" with fTesta 0 queues "G620F3000L0" and a
                                    // G04F10 wait.
                                    Comando = "G620F" + lastVelRot.ToString("0").Replace(nDecOut, nDecIn) + "L" + fTesta.ToString("0");
                                    mCommand[0] = "G04F10";
                                    multicommand = 1;
                                    ret = true;
                                }
                                else
                                {
                                    {
                                        if (fTesta == 0)
                                        {
                                            // Example: a Vmax of 2 for Z queues "G620F2000L0".
                                            Comando = "G620F" + (Vmax[ASSEZ] * 1000).ToString("0").Replace(nDecOut, nDecIn) + "L" + fTesta.ToString("0");
                                            mCommand[0] = "G04F10";
                                            multicommand = 1;
                                            ret = true;

                                        }
                                        else if (fTesta == 1)
                                        {
                                            Comando = "G620F" + (Vmax[ASSEW] * 1000).ToString("0").Replace(nDecOut, nDecIn) + "L" + fTesta.ToString("0");
                                            mCommand[0] = "G04F10";
                                            multicommand = 1;
                                            ret = true;

                                        }
                                    }
                                }
                            }
                        }
                        break;
                    default:
                        // Unknown @ codes are acknowledged and dropped.
                        Comando = "";
                        Risposta = "$";
                        ret = false;
                        break;
                }
                #endregion
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "T") == 1)     // ISO - tastatura
            {
                #region T case
                // T codes are acknowledged and otherwise ignored.
                Risposta = "$";
                #endregion
            }
            else if (ip_ConvRigaASCII_NUM(out val, Comando, "X") == 1 ||
               ip_ConvRigaASCII_NUM(out val, Comando, "Y") == 1 ||
               ip_ConvRigaASCII_NUM(out val, Comando, "Z") == 1 ||
               ip_ConvRigaASCII_NUM(out val, Comando, "W") == 1 ||
               ip_ConvRigaASCII_NUM(out val, Comando, "C") == 1 ||
               ip_ConvRigaASCII_NUM(out val, Comando, "U") == 1 ||
               ip_ConvRigaASCII_NUM(out val, Comando, "V") == 1 ||
               ip_ConvRigaASCII_NUM(out val, Comando, "F") == 1
            )
            {
                // Coordinate-only lines reuse the last G0/G1 mode.
                ret = G0G1(ref Comando, lastCmd);
                // This is the same G0G1 call as the figure shortcut. It is reached when fFigura is
                // off or the line starts with a letter other than X or Y.
                if (!ret) Risposta = "$";
            }
            else Risposta = "$";
            #endregion

            // Lines that match nothing got "$" in the final else and return false.
            return (ret);
        }
        #endregion
    }
}
