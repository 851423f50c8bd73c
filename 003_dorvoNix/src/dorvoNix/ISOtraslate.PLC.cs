/*
 * Runs a fixed-period control loop on the calling thread and ends only when chiudi is set. It
 * first opens the board connection chosen by beldenoISOClass.board. Each pass then reads axis and
 * I/O data into shared static fields of beldenoISOClass, acts on probe results, writes a motion
 * trace and adds up travel statistics. It then steps a set of integer-coded state machines and
 * waits out the rest of PLCTime. The state machines talk only through beldenoISOClass fields: one
 * writes 1 or a start value into another's counter, and later waits for that counter to return to
 * 0. Inside the fSistema block the timed counters fM100 to fM111 and fM200 are stepped before the
 * fCarico and fScarico switches, so a request made by a switch takes effect in the next cycle, and
 * its completion is seen one cycle after it happens.
 */
using System;
using System.Threading;
using System.Windows.Forms;

namespace dorvoNix
{
    public partial class ISOtraslate
    {
        /// <summary>
        /// Must be unsafe because it pins the InfoAxis arrays with fixed and passes the addresses
        /// of locals such as Vel, fMeasure and bTemp to readers that write through pointers. The
        /// call does not return until chiudi is set, so the caller gives up its thread for the life
        /// of the loop. The MessageBox.Show calls inside the loop also block this same thread.
        /// </summary>
        public static unsafe void PLC()
        {
            // The lamp blink counters live for the whole thread and are kept between cycles.
            bool checkState = false;
            int fScambioSinistraM = 0;
            int fScambioDesraM = 0;
            // ConnectionStarted is raised before the board-specific setup and ConnectionCompleted
            // only after it returns, so the pair brackets the connection step. The loop itself
            // never reads either flag.
            beldenoISOClass.ConnectionStarted = true;
            // Only BOARDTYPE_T1110 gets SetConnectionT1110. Every other board value, including
            // T1100_6_EXT_IP, goes through SetConnectionEI400. The rest of the method keeps
            // branching on the same board field, so the connection chosen here and the per-cycle
            // reads below follow the same choice.
            if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                beldenoISOClass.SetConnectionT1110();
            else
                beldenoISOClass.SetConnectionEI400();
            beldenoISOClass.ConnectionCompleted = true;
            beldenoISOClass.ReportCmd("OpenCNC...Completed in PLC thread", true);
            // The loop runs until chiudi is set, then resets outputs 16 and 31.
            while (!beldenoISOClass.chiudi)
            {
                // SampleTime times only this cycle's own work. It is restarted before anything
                // else, so the pacing loop at the bottom waits PLCTime minus the work time. tPLC,
                // by contrast, spans from one restart to the next and so includes that wait.
                beldenoISOClass.SampleTime.Reset();
                beldenoISOClass.SampleTime.Start();
                // dTimePLC holds the full length of the previous cycle, including the pacing wait
                // at the end. tPLC is restarted right after, so the first pass reports whatever
                // tPLC held before the loop.
                beldenoISOClass.dTimePLC = beldenoISOClass.tPLC.ElapsedMilliseconds;
                beldenoISOClass.tPLC.Reset();
                beldenoISOClass.tPLC.Start();
                // Vel is a stack local, so its address can be taken without a fixed block. The
                // same local is handed to both extended reads.
                double Vel;
                bool ret;
                // fixed pins InfoAxis so the native reader can write through the pointer. The
                // pointer is valid only inside this block.
                fixed (beldenoISOClass.TInfoAxisDataType* _infoAxis = &beldenoISOClass.InfoAxis[0])
                {
                    // Refreshes InfoAxis for the main board handle h1 through the pinned pointer,
                    // together with the inp, outp and dacext buffers. The trace, travel
                    // statistics, HIWIN homing and every load-cycle position check below read
                    // InfoAxis as filled here. This read therefore has to come before them in the
                    // cycle.
                    ret = beldenoISOClass.ReadInfoExtended(beldenoISOClass.h1, &Vel, _infoAxis, beldenoISOClass.inp, beldenoISOClass.outp, beldenoISOClass.dacext);
                }
                bool retEx;
                bool retIOEx;
                // On T1110 the conveyor axis C is reached through the expansion handle h_exp. That
                // is why, for this board, the load and unload states read InfoAxisExp and call
                // StartA, PresetA and GetAInTol with h_exp. For T1100_6_EXT_IP they use h1 and
                // InfoAxis instead.
                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                {
                    if (beldenoISOClass.fSistema)
                    {
                        // The expansion axes and the IO board are read only on T1110 with
                        // fSistema. InfoAxisExp is otherwise left as last read.
                        fixed (beldenoISOClass.TInfoAxisDataType* _infoAxisExp = &beldenoISOClass.InfoAxisExp[0])
                        {
                            retIOEx = beldenoISOClass.ReadInfoExtended(beldenoISOClass.h_exp, &Vel, _infoAxisExp, beldenoISOClass.inpexp, beldenoISOClass.outpexp, beldenoISOClass.dacextexp);
                        }
                        // ReadInfo gets null for the axis pointer, so the handle h_expIO1 supplies
                        // only its input and output buffers.
                        retEx = beldenoISOClass.ReadInfo(beldenoISOClass.h_expIO1, null, beldenoISOClass.inpexpIO1, beldenoISOClass.outpexpIO1);
                    }
                }
                // While isoSink is 101, SinkReset is called once per cycle until it reports true,
                // and only then does isoSink go back to 0. Any other value is left alone here.
                if (beldenoISOClass.isoSink == 101)
                {
                    if (SinkReset())
                        beldenoISOClass.isoSink = 0;
                }
                if (beldenoISOClass.board != beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                {
                    // Probe results are read only on boards other than T1110. qualeM picks the
                    // kind of measurement, and the ones handled here return qualeM to 0 when done.
                    if (beldenoISOClass.GetProbeZeroSync(beldenoISOClass.h1))
                    {
                        // qualeM 52 is handled here only while fConveyorLenght sits in its holding
                        // state 29. With any other fConveyorLenght, a probe event under qualeM 52
                        // falls through to the last else, which reads and discards the values and
                        // leaves both fields as they are. The branches are tested in order, so
                        // each event matches exactly one of them.
                        if (beldenoISOClass.qualeM == 52 && beldenoISOClass.fConveyorLenght == 29)
                        {
                            float fMeasure;
                            // Tastatura_GetPos writes the probed position of axis ASSEC into the
                            // local through its pointer. ASSEC is narrowed to short for this call.
                            beldenoISOClass.Tastatura_GetPos(beldenoISOClass.h1, (short)beldenoISOClass.ASSEC, &fMeasure);
                            // A length of 0 or less is logged as an error. Either way the
                            // conveyor-length sequence and qualeM are cleared.
                            if (fMeasure > 0)
                            {
                                // LunghTappeto is the length that load states 48, 53 and 59 and
                                // unload states 15 and 32 halve for conveyor moves, so an accepted
                                // measurement changes all those targets. SaveDataGenXml runs
                                // before the message box opens, so the value is stored while the
                                // box is still waiting to be dismissed.
                                beldenoISOClass.LunghTappeto = fMeasure;
                                beldenoISOClass.ReportCmd("***** Lunghezza Tappeto: " + beldenoISOClass.LunghTappeto.ToString(), true);
                                beldenoISOClass.SaveDataGenXml(false);
                                beldenoISOClass.fConveyorLenght = 0;
                                beldenoISOClass.qualeM = 0;
                                // MessageBox.Show is modal on this thread, so no control cycles
                                // run until it is dismissed.
                                System.Windows.Forms.MessageBox.Show(" Lunghezza Tappeto: " + beldenoISOClass.LunghTappeto.ToString());
                            }
                            else
                            {
                                // The rejected value is still put into both the log line and the
                                // message, so a zero or negative reading is shown as it was
                                // measured.
                                beldenoISOClass.ReportCmd("***** Lunghezza Tappeto: ERRORE" + fMeasure.ToString(), true);
                                beldenoISOClass.fConveyorLenght = 0;
                                beldenoISOClass.qualeM = 0;
                                System.Windows.Forms.MessageBox.Show(" Lunghezza Tappeto: ERRORE" + fMeasure.ToString());
                            }
                        }
                        else if (beldenoISOClass.qualeM == 50)
                        {
                            float fMeasure;
                            // GetProbeZero writes its probe value into fMeasure through the
                            // pointer. It is stored into QtaTastatura as is, with no range check.
                            beldenoISOClass.GetProbeZero(beldenoISOClass.h1, &fMeasure);
                            beldenoISOClass.QtaTastatura = fMeasure;
                            // qualeM stays 50 here, with inTastatura = 2. It is qualeM 150 that
                            // clears both.
                            beldenoISOClass.inTastatura = 2;
                            beldenoISOClass.ReportCmd("***** Tastatura utensile con risposta: " + beldenoISOClass.QtaTastatura.ToString(), true);
                        }
                        else if (beldenoISOClass.qualeM == 150)
                        {
                            // qualeM 150 reads the same probe value as 50 but closes the
                            // measurement. inTastatura and qualeM both go back to 0, which is the
                            // state the 50 branch leaves for this one to clear.
                            float fMeasure;
                            beldenoISOClass.GetProbeZero(beldenoISOClass.h1, &fMeasure);
                            beldenoISOClass.QtaTastatura = fMeasure;
                            beldenoISOClass.inTastatura = 0;
                            beldenoISOClass.qualeM = 0;
                            beldenoISOClass.ReportCmd("***** Tastatura utensile: " + beldenoISOClass.QtaTastatura.ToString(), true);
                        }
                        else if (beldenoISOClass.qualeM == 70 || beldenoISOClass.qualeM == 80)
                        {
                            // GetTastaturaCoil returns the value directly instead of through a
                            // pointer, so the initial 0 is overwritten at once.
                            float fMeasure = 0;
                            fMeasure = beldenoISOClass.GetTastaturaCoil();
                            beldenoISOClass.QtaTastatura = fMeasure;
                            beldenoISOClass.inTastatura = 0;
                            // Only mode 70 writes the measurement to the PLC, as an int, which
                            // truncates the fraction. Mode 80 only stores it.
                            if (beldenoISOClass.qualeM == 70)
                                beldenoISOClass.PLCSetMem(beldenoISOClass.h1, beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_TASTATURA_COIL), (int)beldenoISOClass.QtaTastatura);
                            // qualeM is cleared after the PLC write, so modes 70 and 80 each
                            // handle a single probe event.
                            beldenoISOClass.qualeM = 0;
                            beldenoISOClass.ReportCmd("***** Tastatura Coil: " + beldenoISOClass.QtaTastatura.ToString(), true);
                        }
                        else
                        {
                            // Any probe event that no branch above claims ends here, including one
                            // that arrives with qualeM 0. Both reads write into the same local, so
                            // the second overwrites the first, and the value is then dropped.
                            // qualeM and inTastatura are left unchanged.
                            float fMeasure;
                            beldenoISOClass.Tastatura_GetPos(beldenoISOClass.h1, (short)beldenoISOClass.ASSEC, &fMeasure);
                            beldenoISOClass.GetProbeZero(beldenoISOClass.h1, &fMeasure);
                            beldenoISOClass.ReportCmd("***** Tastatura a vuoto ", true);
                        }
                    }
                }
                // Outputs 16 and 31 are reasserted every cycle and reset after the loop ends.
                beldenoISOClass.SetOut(beldenoISOClass.Output2Output(16));
                beldenoISOClass.SetOut(beldenoISOClass.Output2Output(31));
                // An exception from the trace step is caught and ignored, so the statistics and
                // state machines below still run in this cycle.
                try
                {
                    // A trace line is written only while X or Y moves faster than 0.05. Field 13
                    // is true when output 1, 2 or 5 is on.
                    if (Math.Abs(beldenoISOClass.InfoAxis[ASSEX].vel) > 0.05 || Math.Abs(beldenoISOClass.InfoAxis[ASSEY].vel) > 0.05)
                    {
                        if (beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(1)) ||
                            beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(2)) ||
                            beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(5)))
                        {
                            checkState = true;
                        }
                        else
                        {
                            checkState = false;
                        }
                        // The timestamp is built by hand as hours:minutes:seconds.milliseconds
                        // with zero padding. It is followed by 13 semicolon-separated fields: the
                        // positions of axes 0 to 3, their err values, their outp values and
                        // checkState. Each record ends with CRLF, so ReportTrace receives one
                        // whole line per cycle in which X or Y moves.
                        DateTime adesso = DateTime.Now;
                        string appo = adesso.Hour.ToString("00") + ":" + adesso.Minute.ToString("00") + ":" + adesso.Second.ToString("00") + "." + adesso.Millisecond.ToString("000") + "; " +
                                                   string.Format("{0};{1};{2};{3};{4};{5};{6};{7};{8};{9};{10};{11};{12}\r\n", beldenoISOClass.InfoAxis[0].pos, beldenoISOClass.InfoAxis[1].pos, beldenoISOClass.InfoAxis[2].pos, beldenoISOClass.InfoAxis[3].pos,
                                                   beldenoISOClass.InfoAxis[0].err, beldenoISOClass.InfoAxis[1].err, beldenoISOClass.InfoAxis[2].err, beldenoISOClass.InfoAxis[3].err,
                                                   beldenoISOClass.InfoAxis[0].outp, beldenoISOClass.InfoAxis[1].outp, beldenoISOClass.InfoAxis[2].outp, beldenoISOClass.InfoAxis[3].outp,
                                                   checkState);
                        beldenoISOClass.ReportTrace(appo);
                    }
                }
                catch { }
                // An exception in this block is shown in a message box. The previous-position
                // updates come after the totals, so a throw partway through leaves xOld and the
                // others at last cycle's values. The next cycle's deltas then span two cycles.
                try
                {
                    // Travel is the difference from the previous cycle's position, so the first
                    // cycle measures from the initial xOld/yOld. The XY path counts only while
                    // outputs 1/3 or 2/4 are on. Example: dx 3, dy 4 adds 5.
                    double deltaX = Math.Abs(beldenoISOClass.InfoAxis[ASSEX].pos - beldenoISOClass.xOld);
                    double deltaY = Math.Abs(beldenoISOClass.InfoAxis[ASSEY].pos - beldenoISOClass.yOld);
                    if (beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(1)) ||
                          beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(3)))
                    {
                        beldenoISOClass.xyTot_T1 += Math.Sqrt(deltaX * deltaX + deltaY * deltaY);
                    }
                    if (beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(2)) ||
                        beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(4)))
                    {
                        // The same XY segment is added to both totals when one of outputs 1 or 3
                        // and one of outputs 2 or 4 are on together, because the two ifs are
                        // independent.
                        beldenoISOClass.xyTot_T2 += Math.Sqrt(deltaX * deltaX + deltaY * deltaY);
                    }
                    // A per-axis total grows only while GetACalibration reports true for that
                    // axis.
                    if (beldenoISOClass.GetACalibration(beldenoISOClass.h1, ASSEX))
                        beldenoISOClass.xTot += deltaX;
                    if (beldenoISOClass.GetACalibration(beldenoISOClass.h1, ASSEY))
                        beldenoISOClass.yTot += deltaY;
                    // Z and W have no delta local, so their travel is computed inline from zOld
                    // and wOld. Like X and Y, every total adds an absolute difference and so can
                    // only grow.
                    if (beldenoISOClass.GetACalibration(beldenoISOClass.h1, ASSEZ))
                        beldenoISOClass.zTot += Math.Abs(beldenoISOClass.InfoAxis[ASSEZ].pos - beldenoISOClass.zOld);
                    if (beldenoISOClass.GetACalibration(beldenoISOClass.h1, ASSEW))
                        beldenoISOClass.wTot += Math.Abs(beldenoISOClass.InfoAxis[ASSEW].pos - beldenoISOClass.wOld);
                    // U and V travel is counted only when fFresa is set and the board is
                    // T1100_6_EXT_IP. Every other combination adds 0.0, leaving the totals as they
                    // were.
                    if (beldenoISOClass.fFresa)
                    {
                        if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                        {
                            if (beldenoISOClass.GetACalibration(beldenoISOClass.h1, ASSEU))
                                beldenoISOClass.uTot += Math.Abs(beldenoISOClass.InfoAxis[ASSEU].pos - beldenoISOClass.uOld);
                            if (beldenoISOClass.GetACalibration(beldenoISOClass.h1, ASSEV))
                                beldenoISOClass.vTot += Math.Abs(beldenoISOClass.InfoAxis[ASSEV].pos - beldenoISOClass.vOld);
                        }
                        else
                        {
                            beldenoISOClass.uTot += 0.0;
                            beldenoISOClass.vTot += 0.0;
                        }
                    }
                    else
                    {
                        beldenoISOClass.uTot += 0.0;
                        beldenoISOClass.vTot += 0.0;
                    }
                    // C travel is counted only under fSistema on T1100_6_EXT_IP. The X to W, U and
                    // V indexes come from ISOtraslate itself, while C uses beldenoISOClass.ASSEC,
                    // and all of them index the same InfoAxis array.
                    if (beldenoISOClass.fSistema)
                    {
                        if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                        {
                            if (beldenoISOClass.GetACalibration(beldenoISOClass.h1, beldenoISOClass.ASSEC))
                                beldenoISOClass.cTot += Math.Abs(beldenoISOClass.InfoAxis[beldenoISOClass.ASSEC].pos - beldenoISOClass.cOld);
                        }
                        else
                            beldenoISOClass.cTot += 0.0;
                    }
                    else
                    {
                        beldenoISOClass.cTot += 0.0;
                    }
                    // The previous positions are stored only after every total above has used
                    // them. Moving these lines earlier would turn each delta into zero.
                    beldenoISOClass.xOld = beldenoISOClass.InfoAxis[ASSEX].pos;
                    beldenoISOClass.yOld = beldenoISOClass.InfoAxis[ASSEY].pos;
                    beldenoISOClass.zOld = beldenoISOClass.InfoAxis[ASSEZ].pos;
                    beldenoISOClass.wOld = beldenoISOClass.InfoAxis[ASSEW].pos;
                    // U, V and C previous positions are kept only on T1100_6_EXT_IP. Other boards
                    // zero them.
                    if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                    {
                        beldenoISOClass.uOld = beldenoISOClass.InfoAxis[ASSEU].pos;
                        beldenoISOClass.vOld = beldenoISOClass.InfoAxis[ASSEV].pos;
                        beldenoISOClass.cOld = beldenoISOClass.InfoAxis[beldenoISOClass.ASSEC].pos;
                    }
                    else
                    {
                        // On these boards the U, V and C totals only add 0.0, so these zeroed
                        // previous positions are never subtracted from.
                        beldenoISOClass.uOld = 0.0;
                        beldenoISOClass.vOld = 0.0;
                        beldenoISOClass.cOld = 0.0;
                    }
                    // Outputs 1 to 32 map to counter indexes 0 to 31, and each counts one
                    // switch-on per rising pulse.
                    for (int io = 1; io < 33; io++)
                    {
                        // ReadOutputPulseOn gets the raw number io, not a value mapped through
                        // Output2Output as elsewhere in this method. Counter index io - 1
                        // therefore follows that raw numbering.
                        if (beldenoISOClass.ReadOutputPulseOn((byte)io))
                        {
                            // statistiche and statisticheSingle are both bumped for each rising
                            // pulse. Their counter arrays need at least 32 entries; an index error
                            // would end in the catch below and show a message box.
                            beldenoISOClass.statistiche.outputOnOffCounter[io - 1]++;
                            beldenoISOClass.statisticheSingle.outputOnOffCounter[io - 1]++;
                        }
                        if (beldenoISOClass.ReadOutputPulseOff((byte)io))
                        {
                        }
                    }
                }
                catch(System.Exception e)
                {
                    // Any error in the statistics block is shown modally, which halts cycling
                    // until dismissed.
                    System.Windows.Forms.MessageBox.Show(e.Message);
                }
                // Everything from here to the end of the fScarico switch runs only with fSistema.
                // On other machines the HIWIN homing, the conveyor-length sequence, the load
                // cycle, the magazine sequence and the timed counters keep their current values.
                // The one exception is fM108, which the fFresa block steps instead.
                if (beldenoISOClass.fSistema)
                {
                    // ZERO SISTEMA 2000 HIWIN
                    if (beldenoISOClass.fSistemaHiwin)
                    {
                        // HIWIN homing for X: 0 waits for output 44, and 5 sets it itself. The
                        // axis is marked uncalibrated, then 10 and 20 wait for input 47 to drop
                        // and come back. 30 presets to Qzero and marks the axis calibrated. Y
                        // below does the same with output 45 and input 48.
                        switch (beldenoISOClass._zeroHiwinX)
                        {
                            // Case 0 is idle but armed. Whenever output 44 is seen on in this
                            // state, X is marked uncalibrated and the homing wait starts at state
                            // 10.
                            case 0:
                                if (beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(44)))
                                {
                                    beldenoISOClass.DEBUG_SetCalibrationState(beldenoISOClass.h1, beldenoISOClass.ASSEX, false);
                                    beldenoISOClass._zeroHiwinX = 10;
                                }
                                break;
                            case 5:
                                beldenoISOClass.SetOut(beldenoISOClass.Output2Output(44));
                                beldenoISOClass.DEBUG_SetCalibrationState(beldenoISOClass.h1, beldenoISOClass.ASSEX, false);
                                beldenoISOClass._zeroHiwinX = 10;
                                break;
                            case 10:
                                // Input 47 must first be seen off and only then on again. A signal
                                // that is already on at entry does not count, so the preset waits
                                // for a full off-then-on transition.
                                if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(47)))
                                    beldenoISOClass._zeroHiwinX = 20;
                                break;
                            case 20:
                                if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(47)))
                                    beldenoISOClass._zeroHiwinX = 30;
                                break;
                            case 30:
                                // Output 44 is reset before the state returns to 0; otherwise
                                // state 0 would see it still on and restart the homing at once.
                                // PresetA then sets X to Qzero[ASSEX] narrowed to float, and the
                                // axis is marked calibrated only after the preset.
                                beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(44));
                                beldenoISOClass.PresetA(beldenoISOClass.h1, beldenoISOClass.ASSEX, (float)beldenoISOClass.Qzero[ASSEX]);
                                beldenoISOClass.DEBUG_SetCalibrationState(beldenoISOClass.h1, beldenoISOClass.ASSEX, true);                                
                                beldenoISOClass._zeroHiwinX = 0;
                                break;
                        }
                        // Same steps as X, using output 45 and input 48. The two switches are
                        // independent, so both axes can home during the same cycles.
                        switch (beldenoISOClass._zeroHiwinY)
                        {
                            case 0:
                                if (beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(45)))
                                {
                                    beldenoISOClass.DEBUG_SetCalibrationState(beldenoISOClass.h1, beldenoISOClass.ASSEY, false);
                                    beldenoISOClass._zeroHiwinY = 10;
                                }
                                break;
                            case 5:
                                beldenoISOClass.SetOut(beldenoISOClass.Output2Output(45));
                                beldenoISOClass.DEBUG_SetCalibrationState(beldenoISOClass.h1, beldenoISOClass.ASSEY, false);
                                beldenoISOClass._zeroHiwinY = 10;
                                break;
                            case 10:
                                if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(48)))
                                    beldenoISOClass._zeroHiwinY = 20;
                                break;
                            case 20:
                                if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(48)))
                                    beldenoISOClass._zeroHiwinY = 30;
                                break;
                            case 30:
                                beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(45));
                                beldenoISOClass.PresetA(beldenoISOClass.h1, beldenoISOClass.ASSEY, (float)beldenoISOClass.Qzero[ASSEY]);
                                beldenoISOClass.DEBUG_SetCalibrationState(beldenoISOClass.h1, beldenoISOClass.ASSEY, true);
                                beldenoISOClass._zeroHiwinY = 0;
                                break;
                        }
                    }
                    // With no load cycle and no magazine sequence running, outputs 17 and 18
                    // follow the inputs directly. They are held off under emergency, or when input
                    // 17 is off. The T1110 rule for output 17 needs input 20. The other boards
                    // also accept input 23 being off in place of input 20.
                    if (beldenoISOClass.fCarico == 0 && beldenoISOClass.fM200 == 0)
                    {
                        if (!beldenoISOClass.emergency && beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(17)))
                        {
                            // fM200KO set here makes state 11 of the load cycle restart the
                            // magazine sequence with fM200 = 1.
                            beldenoISOClass.fM200KO = true;
                            // On every board, output 18 needs inputs 22 and 19. Both outputs are
                            // written on every cycle in this branch, so they simply follow the
                            // inputs and no latch is kept.
                            if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                            {
                                if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(21)) &&
                                    beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(18)) &&
                                    beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(20)))
                                    beldenoISOClass.SetOut(beldenoISOClass.Output2Output(17));
                                else
                                    beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(17));
                                if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(22)) &&
                                    beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(19)))
                                    beldenoISOClass.SetOut(beldenoISOClass.Output2Output(18));
                                else
                                    beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                            }
                            else
                            {
                                if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(21)) &&
                                    beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(18)) &&
                                    (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(20)) || !beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(23))))
                                    beldenoISOClass.SetOut(beldenoISOClass.Output2Output(17));
                                else
                                    beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(17));
                                if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(22)) &&
                                    beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(19)))
                                    beldenoISOClass.SetOut(beldenoISOClass.Output2Output(18));
                                else
                                    beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                            }
                        }
                        else
                        {
                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(17));
                        }
                        // This sequence is stepped only while fCarico and fM200 are both 0.
                        // Starting a load cycle or a magazine sequence therefore freezes it at its
                        // current value until both are idle again.
                        switch (beldenoISOClass.fConveyorLenght)
                        {
                            case 0:
                                {
                                }
                                break;
                            // Because the default branch counts any unlisted value upward, a value
                            // from 1 to 9 also reaches this state after that many cycles.
                            case 10:
                                {
                                    if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    {
                                        // The conveyor calibration is started only on
                                        // T1100_6_EXT_IP. On other boards state 10 holds.
                                        beldenoISOClass.SetACalibrationParam(beldenoISOClass.h1, beldenoISOClass.ASSEC, 0, 0, -1, 0);
                                        beldenoISOClass.SetACalibration(beldenoISOClass.h1, beldenoISOClass.ASSEC, true);
                                        beldenoISOClass.fConveyorLenght = 11;
                                    }
                                }
                                break;
                            case 15:
                                {
                                    // State 15 has no timeout. It advances only once
                                    // GetACalibrationRunning reports false, so a calibration that
                                    // keeps running holds the sequence here.
                                    if (!beldenoISOClass.GetACalibrationRunning(beldenoISOClass.h1, beldenoISOClass.ASSEC))
                                    {
                                        beldenoISOClass.fConveyorLenght = 16;
                                    }
                                }
                                break;
                            case 20:
                                {
                                    // Tastatura_Set arms the probe on ASSEC, after which the count
                                    // runs through 21 to 28 into 29. The probe branch near the top
                                    // of the cycle completes the measurement only when qualeM is
                                    // 52, a value this method itself never writes.
                                    beldenoISOClass.Tastatura_Set(beldenoISOClass.h1, (short)beldenoISOClass.ASSEC, true, 1);
                                    beldenoISOClass.fConveyorLenght = 21;
                                }
                                break;
                            case 29:
                                {
                                }
                                break;
                            default:
                                // Values without a case count up one per cycle. 11 to 14 wait for
                                // calibration to start before 15 polls it. 16 to 19 lead into 20.
                                // 21 to 28 run up to 29, which holds until the probe branch above
                                // resets the value to 0.
                                beldenoISOClass.fConveyorLenght++;
                                break;
                        }
                    }
                    // Magazine reset: 1 stops the load cycle and moves to 10. From 10 the count
                    // goes up by one per cycle until inputs 6 and 5 are both on, which gives 0.
                    // Past 1000 it becomes -1, so the timeout comes after about 991 cycles. State
                    // 11 reads 0 as ready and -1 as a failure.
                    if (beldenoISOClass.fResetMag == 1)
                    {
                        // StopCicloCarico(false) runs once per reset request, because the value
                        // moves to 10 in the same step. Load state 10 sets fResetMag to 1, and
                        // state 11 then waits for the 0 or -1 outcome. This block runs before the
                        // fCarico switch, so a request made in state 10 is served on the next
                        // cycle.
                        StopCicloCarico(false);
                        beldenoISOClass.fResetMag = 10;
                    }
                    else if (beldenoISOClass.fResetMag > 9)
                    {
                        // Inputs 6 and 5 must both be on in the same cycle. They are also the
                        // inputs that confirm fM100 and fM102.
                        if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(6)) &&
                            beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(5)))
                        {
                            // Reaching 0 is the ready signal for load state 11. The counter then
                            // stays idle, because neither branch handles 0.
                            beldenoISOClass.fResetMag = 0;
                        }
                        else
                        {
                            if (beldenoISOClass.fResetMag > 1000)
                                beldenoISOClass.fResetMag = -1;
                            else
                                beldenoISOClass.fResetMag++;
                        }
                    }
                    if (beldenoISOClass.fM200 == 0)
                    {
                        // Input 24 edges are tracked only while the magazine sequence is idle.
                        if (beldenoISOClass.ReadInputPulseOn(beldenoISOClass.Input2Input(24)))
                            beldenoISOClass.fRiservaFogli = true;
                        if (beldenoISOClass.ReadInputPulseOff(beldenoISOClass.Input2Input(24)))
                            beldenoISOClass.fRiservaFogli = false;
                    }
                    // Each fMxxx counter below follows one pattern. A value of 1 is a request,
                    // handled once with an output action and a jump to 2. From 2 the count rises
                    // by one per cycle until it equals its time divided by PLCTime, where it waits
                    // for a confirming input before returning to 0. Example: tM100 500 and PLCTime
                    // 10 give 50, so the count climbs from 2 to 50 and then holds until input 6 is
                    // on. The comparison uses ==, so the quotient must be a whole number of at
                    // least 2 for the wait to end.
                    if (beldenoISOClass.fM100 == 1)
                    {
                        beldenoISOClass.fM100 = 2;
                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(7));
                    }
                    else if (beldenoISOClass.fM100 == beldenoISOClass.tM100 / beldenoISOClass.PLCTime)
                    {
                        // If input 6 never comes on, the count waits at its threshold with no
                        // limit of its own. While a load cycle is between states 12 and 90, the
                        // cycle timeout is what eventually moves it to 93.
                        if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(6)))
                            beldenoISOClass.fM100 = 0;
                    }
                    else if (beldenoISOClass.fM100 > 1)
                    {
                        beldenoISOClass.fM100++;
                    }
                    // fM101 is the opposite action on the same output 7: it raises the output and
                    // waits for input 7 instead of input 6. The load cycle uses fM101 in state 20
                    // and fM100 in state 24.
                    if (beldenoISOClass.fM101 == 1)
                    {
                        beldenoISOClass.fM101 = 2;
                        beldenoISOClass.SetOut(beldenoISOClass.Output2Output(7));
                    }
                    else if (beldenoISOClass.fM101 == beldenoISOClass.tM101 / beldenoISOClass.PLCTime)
                    {
                        if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(7)))
                            beldenoISOClass.fM101 = 0;
                    }
                    else if (beldenoISOClass.fM101 > 1)
                    {
                        beldenoISOClass.fM101++;
                    }
                    // fM102 and fM103 switch output 8 off and on, confirmed by inputs 5 and 4.
                    // With fNoBascula set, a request ends at once with no output change, so load
                    // states 24 and 42 pass through after a single cycle.
                    if (beldenoISOClass.fM102 == 1)
                    {
                        if (beldenoISOClass.fNoBascula)
                            beldenoISOClass.fM102 = 0;
                        else
                        {
                            beldenoISOClass.fM102 = 2;
                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(8));
                        }
                    }
                    else if (beldenoISOClass.fM102 == beldenoISOClass.tM102 / beldenoISOClass.PLCTime)
                    {
                        if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(5)))
                            beldenoISOClass.fM102 = 0;
                    }
                    else if (beldenoISOClass.fM102 > 1)
                    {
                        beldenoISOClass.fM102++;
                    }
                    if (beldenoISOClass.fM103 == 1)
                    {
                        if (beldenoISOClass.fNoBascula)
                            beldenoISOClass.fM103 = 0;
                        else
                        {
                            beldenoISOClass.fM103 = 2;
                            beldenoISOClass.SetOut(beldenoISOClass.Output2Output(8));
                        }
                    }
                    else if (beldenoISOClass.fM103 == beldenoISOClass.tM103 / beldenoISOClass.PLCTime)
                    {
                        if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(4)))
                            beldenoISOClass.fM103 = 0;
                    }
                    else if (beldenoISOClass.fM103 > 1)
                    {
                        beldenoISOClass.fM103++;
                    }
                    // fM104 and fM105 work output 9. fM104 drops it and waits for input 14 to go
                    // off. fM105 raises it, waits for input 14 to come on, and then adds its
                    // tM105b run-on.
                    if (beldenoISOClass.fM104 == 1)
                    {
                        beldenoISOClass.fM104 = 2;
                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(9));
                    }
                    else if (beldenoISOClass.fM104 == beldenoISOClass.tM104 / beldenoISOClass.PLCTime)
                    {
                        if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(14)))
                            beldenoISOClass.fM104 = 0;
                    }
                    else if (beldenoISOClass.fM104 > 1)
                    {
                        beldenoISOClass.fM104++;
                    }
                    if (beldenoISOClass.fM105 == 1)
                    {
                        beldenoISOClass.fM105 = 2;
                        beldenoISOClass.SetOut(beldenoISOClass.Output2Output(9));
                    }
                    else if (beldenoISOClass.fM105 == beldenoISOClass.tM105 / beldenoISOClass.PLCTime)
                    {
                        // Two-stage finish. At the tM105 threshold the count waits for input 14,
                        // then runs on for a further tM105b/PLCTime cycles. Example: tM105 = 300,
                        // tM105b = 200, PLCTime = 10. The count waits at 30 for the input and
                        // returns to 0 at 50.
                        if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(14)))
                            beldenoISOClass.fM105++;
                    }
                    else if (beldenoISOClass.fM105 == beldenoISOClass.tM105 / beldenoISOClass.PLCTime + beldenoISOClass.tM105b / beldenoISOClass.PLCTime)
                        beldenoISOClass.fM105 = 0;
                    else if (beldenoISOClass.fM105 > 1)
                    {
                        beldenoISOClass.fM105++;
                    }
                    // fM106 and fM107 drive output 10 with no confirming input. They simply return
                    // to 0 when the count reaches tM106/PLCTime or tM107/PLCTime.
                    if (beldenoISOClass.fM106 == 1)
                    {
                        beldenoISOClass.fM106 = 2;
                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(10));
                    }
                    else if (beldenoISOClass.fM106 == beldenoISOClass.tM106 / beldenoISOClass.PLCTime)
                    {
                        beldenoISOClass.fM106 = 0;
                    }
                    else if (beldenoISOClass.fM106 > 1)
                    {
                        beldenoISOClass.fM106++;
                    }
                    if (beldenoISOClass.fM107 == 1)
                    {
                        beldenoISOClass.fM107 = 2;
                        beldenoISOClass.SetOut(beldenoISOClass.Output2Output(10));
                    }
                    else if (beldenoISOClass.fM107 == beldenoISOClass.tM107 / beldenoISOClass.PLCTime)
                    {
                        beldenoISOClass.fM107 = 0;
                    }
                    else if (beldenoISOClass.fM107 > 1)
                    {
                        beldenoISOClass.fM107++;
                    }
                    // fM108 and fM109 drive output 6 on the TempoVuotoOff and TempoVuotoOn times,
                    // again with no confirming input. fM108 is requested by unload state 10, and
                    // fM109 by load state 60.
                    if (beldenoISOClass.fM108 == 1)
                    {
                        beldenoISOClass.fM108 = 2;
                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(6));
                    }
                    else if (beldenoISOClass.fM108 == beldenoISOClass.TempoVuotoOff / beldenoISOClass.PLCTime)
                    {
                        beldenoISOClass.fM108 = 0;
                    }
                    else if (beldenoISOClass.fM108 > 1)
                    {
                        beldenoISOClass.fM108++;
                    }
                    if (beldenoISOClass.fM109 == 1)
                    {
                        beldenoISOClass.fM109 = 2;
                        beldenoISOClass.SetOut(beldenoISOClass.Output2Output(6));
                    }
                    else if (beldenoISOClass.fM109 == beldenoISOClass.TempoVuotoOn / beldenoISOClass.PLCTime)
                    {
                        beldenoISOClass.fM109 = 0;
                    }
                    else if (beldenoISOClass.fM109 > 1)
                    {
                        beldenoISOClass.fM109++;
                    }
                    // fM110 takes no action when it starts. Its only job is to drop output 11 when
                    // its count ends, and it is started by fM111 in the same cycle that output 11
                    // goes on.
                    if (beldenoISOClass.fM110 == 1)
                    {
                        beldenoISOClass.fM110 = 2;
                    }
                    else if (beldenoISOClass.fM110 == beldenoISOClass.tM110 / beldenoISOClass.PLCTime)
                    {
                        beldenoISOClass.fM110 = 0;
                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(11));
                    }
                    else if (beldenoISOClass.fM110 > 1)
                    {
                        beldenoISOClass.fM110++;
                    }
                    if (beldenoISOClass.fM111 == 1)
                    {
                        beldenoISOClass.fM111 = 2;
                        // Starting fM111 also starts fM110, and fM110 is what turns output 11 off
                        // after tM110/PLCTime cycles. fM111 then finishes on its own tM111 count.
                        // The load cycle waits on fM111 alone.
                        beldenoISOClass.fM110 = 1;
                        beldenoISOClass.SetOut(beldenoISOClass.Output2Output(11));
                    }
                    else if (beldenoISOClass.fM111 == beldenoISOClass.tM111 / beldenoISOClass.PLCTime)
                    {
                        beldenoISOClass.fM111 = 0;
                    }
                    else if (beldenoISOClass.fM111 > 1)
                    {
                        beldenoISOClass.fM111++;
                    }
                    // The magazine sequence runs only while input 17 is off and input 23 is on.
                    // Losing input 23 drops outputs 17 and 18 and clears fM200. Input 17 coming on
                    // also forces fCarico 96.
                    if (beldenoISOClass.fM200 > 0)
                    {
                        if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(17)))
                        {
                            if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(23)))
                            {
                                // fM200 is both a counter and a state. 1 starts the sequence. The
                                // range from 2 up to 2 + TempoDiscesa/PLCTime counts the lowering
                                // time, 4990 holds while the sensor stays covered, 5001 to 5019
                                // are fixed steps, 5020 onward is the optional extra wait, 15100
                                // is the reversal and 15300 onward its run-on. Each value is
                                // checked in branch order, and a value with no matching branch
                                // reaches the final else and counts up by one.
                                if (beldenoISOClass.fM200 == 1)
                                {
                                    beldenoISOClass.ReportCmd("***** Fase M200 " + beldenoISOClass.fM200.ToString() + " - Inizio smazzettamento magazzino", true);
                                    // fM200KO is raised at the start and cleared only where the
                                    // sequence ends normally, either in 15100 or at the end of the
                                    // 15300 count. Every abort leaves it true, and load state 11
                                    // then restarts the sequence.
                                    beldenoISOClass.fM200KO = true;
                                    beldenoISOClass.SetOut(beldenoISOClass.Output2Output(18));
                                    beldenoISOClass.fM200 = 2;
                                }
                                else if (beldenoISOClass.fM200 == 2 + beldenoISOClass.TempoDiscesa / beldenoISOClass.PLCTime)
                                {
                                    beldenoISOClass.ReportCmd("***** Fase M200 " + beldenoISOClass.fM200.ToString() + " - Fine tempo discesa", true);
                                    if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(20)))
                                    {
                                        beldenoISOClass.fM200 = 4990;
                                    }
                                    else
                                    {
                                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                                        beldenoISOClass.fM200 = 5001;
                                    }
                                    beldenoISOClass.ReportCmd("***** Fase M200 " + beldenoISOClass.fM200.ToString() + " - Sensore libero stop discesa", true);
                                }
                                else if (beldenoISOClass.fM200 == 4990)
                                {
                                    beldenoISOClass.ReportCmd("***** Fase M200 " + beldenoISOClass.fM200.ToString() + " - Fine tempo discesa sensore ancora impegnato", true);
                                    if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(20)))
                                    {
                                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                                        beldenoISOClass.fM200 = 5001;
                                        beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - Sensore libero stop discesa", true);
                                    }
                                    else
                                    {
                                        if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(22)))
                                        {
                                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                                            if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(20)))
                                            {
                                                beldenoISOClass.fM200 = 0;
                                                // fM200 is zeroed in the same step as fCarico is set
                                                // to 97, so the error group later in this cycle sees
                                                // no running sequence and only calls
                                                // StopCicloCarico.
                                                beldenoISOClass.fCarico = 97;
                                                beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - errore fotocellula foglio alto", true);
                                            }
                                            else
                                            {
                                                beldenoISOClass.fM200 = 5001;
                                                beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - Sensore libero stop discesa", true);
                                            }
                                        }
                                        else if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(21)))
                                        {
                                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                                            beldenoISOClass.fM200 = 0;
                                            beldenoISOClass.fCarico = 98;
                                            beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - errore FC alto senza vedere fotocellula", true);
                                        }
                                    }
                                }
                                else if (beldenoISOClass.fM200 == 5019)
                                {
                                    beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - Inversione fine tempo standard inizio extra tempo", true);
                                    // With fM200Wait set, the count restarts at 5020 and climbs
                                    // through the final else until it reaches 5020 +
                                    // tM200Inv/PLCTime. That adds that many cycles before the
                                    // reversal. Without the flag it jumps straight to the reversal
                                    // value. Example: tM200Inv = 400, PLCTime = 10 means 40 extra
                                    // cycles when waiting.
                                    if (beldenoISOClass.fM200Wait)
                                    {
                                        beldenoISOClass.fM200 = 5020;
                                    }
                                    else
                                    {
                                        // fM200 is a short here, so 5020 + tM200Inv/PLCTime must
                                        // stay within 32767.
                                        beldenoISOClass.fM200 = (short)(5020 + beldenoISOClass.tM200Inv / beldenoISOClass.PLCTime);
                                    }
                                }
                                else if (beldenoISOClass.fM200 == 5020 + beldenoISOClass.tM200Inv / beldenoISOClass.PLCTime)
                                {
                                    // The reversal raises output 17, resets fM200Spia and moves to
                                    // 15100, where the sequence stays until a finishing or
                                    // aborting condition is seen.
                                    beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - inizio inversione", true);
                                    beldenoISOClass.SetOut(beldenoISOClass.Output2Output(17));
                                    beldenoISOClass.fM200 = 15100;
                                    beldenoISOClass.fM200Spia = 0;
                                    // The memory value is written before the bit is set, so the
                                    // PLC side sees the time already loaded when B_M46 goes on.
                                    beldenoISOClass.PLCSetMem(beldenoISOClass.h1, beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_TIME_M46), beldenoISOClass.InibitTime);
                                    beldenoISOClass.PLCSetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_M46));
                                    beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - inizio inversione attivata uscita", true);
                                }
                                else if (beldenoISOClass.fM200 == 15100)
                                {
                                    // fM200Spia counts the cycles spent in 15100, starting from
                                    // the 0 set on entry.
                                    beldenoISOClass.fM200Spia++;
                                    // On EI0400/EI0800 sub-boards above level 10, the end of the
                                    // reversal is taken from PLC bit B_M46 clearing. That bit was
                                    // armed with InibitTime in the step before. Other boards
                                    // instead watch input 20 and then run their own InibitTime
                                    // count from 15300.
                                    if (beldenoISOClass.Livello > 10 && (beldenoISOClass._subBoard == beldenoISOClass.TBoardType.BOARDTYPE_EI0400_EXT_IP ||
                                        beldenoISOClass._subBoard == beldenoISOClass.TBoardType.BOARDTYPE_EI0800_EXT_IP))
                                    {
                                        // bTemp starts true. If PLCGetBit leaves it unwritten, the
                                        // bit reads as still set and the sequence keeps waiting.
                                        bool bTemp = true;
                                        beldenoISOClass.PLCGetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_M46), &bTemp);
                                        if (!bTemp)
                                        {
                                            beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - trovata fotocellula - fine Inibit time", true);
                                            // This path ends the sequence directly from 15100 and
                                            // skips the 15300 count.
                                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(17));
                                            beldenoISOClass.fM200 = 0;
                                            beldenoISOClass.fM200KO = false;
                                        }
                                    }
                                    else
                                    {
                                        // Input 20 going off starts the 15300 count, and the
                                        // finish comes InibitTime/PLCTime cycles later.
                                        if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(20)))
                                        {
                                            beldenoISOClass.fM200 = 15300;
                                            beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - Attivazione fotocellula", true);
                                        }
                                    }
                                    // Input 21 off aborts the reversal at any time, whichever
                                    // board path is active.
                                    if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(21)))
                                    {
                                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(17));
                                        beldenoISOClass.fCarico = 98;
                                        beldenoISOClass.fM200 = 0;
                                    }
                                }
                                else if (beldenoISOClass.fM200 == 15300 + beldenoISOClass.InibitTime / beldenoISOClass.PLCTime)
                                {
                                    beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - Stop magazzino dopo fotocellula", true);
                                    beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                                    beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(17));
                                    beldenoISOClass.fM200 = 0;
                                    beldenoISOClass.fM200KO = false;
                                }
                                else if (beldenoISOClass.fM200 > 1 && beldenoISOClass.fM200 < 2 + beldenoISOClass.TempoDiscesa / beldenoISOClass.PLCTime)
                                {
                                    if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(22)))
                                    {
                                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                                        if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(20)))
                                        {
                                            beldenoISOClass.fM200 = 0;
                                            beldenoISOClass.fCarico = 97;
                                            beldenoISOClass.ReportCmd("***** Fase M200" + beldenoISOClass.fM200.ToString() + " - intervento FC basso", true);
                                        }
                                        else
                                            beldenoISOClass.fM200 = 5001;
                                    }
                                    else if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(21)))
                                    {
                                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                                        beldenoISOClass.fM200 = 0;
                                        beldenoISOClass.fCarico = 98;
                                    }
                                    else
                                        beldenoISOClass.fM200++;
                                }
                                else if (beldenoISOClass.fM200 > 15299)
                                {
                                    if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(21)))
                                    {
                                        if (beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(17)))
                                        {
                                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(17));
                                            beldenoISOClass.fM200 = 0;
                                            beldenoISOClass.fCarico = 98;
                                        }
                                    }
                                    else
                                        beldenoISOClass.fM200++;
                                }
                                else
                                    beldenoISOClass.fM200++;
                            }
                            else
                            {
                                // Input 23 off while the sequence runs cancels it and marks it as
                                // not completed. fCarico is not touched, so a load cycle that is
                                // waiting on fM200 then finds it at 0.
                                beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                                beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(17));
                                beldenoISOClass.fM200 = 0;
                                beldenoISOClass.fM200KO = true;
                            }
                        }
                        else
                        {
                            // Input 17 on cancels the sequence in the same way, and the fCarico 96
                            // it sets is then serviced by the error group on every cycle.
                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(18));
                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(17));
                            beldenoISOClass.fM200 = 0;
                            beldenoISOClass.fM200KO = true;
                            beldenoISOClass.fCarico = 96;
                        }
                    }
                    // Lamp 12 shows the sheet-reserve flag only while a load cycle is active.
                    if (beldenoISOClass.fCarico > 0)
                        beldenoISOClass.SetTorretta(12, beldenoISOClass.fRiservaFogli);
                    else
                        beldenoISOClass.SetTorretta(12, false);
                    // fCarico is the load and unload cycle: numbered cases act, and every other
                    // number counts up one per cycle. The main path is 10, 11, 12 to 15, 20, 21,
                    // 22, 70, 72, 23, 24, 30, 32 to 35, 40, 42, 44, 46, 48, 50 to 53, then 54 to
                    // 59 on T1100_6_EXT_IP, 60, 62, 90 and back to 0. States 5 to 8 form a
                    // separate conveyor park sequence, and 91 and above are error or holding
                    // states.
                    switch (beldenoISOClass.fCarico)
                    {
                        case 0:
                            {
                            }
                            break;
                        case 5:
                            {
                                // Parking applies only to TipoTappeto 1; any other type ends at
                                // once with fCarico 0. The target ParkTappeto + OffsetParkTappeto
                                // is kept in QtaStartTappeto for state 6 to compare against.
                                if (beldenoISOClass.TipoTappeto == 1)
                                {
                                    if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                    {
                                        beldenoISOClass.QtaStartTappeto = beldenoISOClass.ParkTappeto + beldenoISOClass.OffsetParkTappeto;
                                        beldenoISOClass.StartA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, beldenoISOClass.QtaStartTappeto, beldenoISOClass.VelCaricoC, 0, 0, 0);
                                    }
                                    else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    {
                                        beldenoISOClass.QtaStartTappeto = beldenoISOClass.ParkTappeto + beldenoISOClass.OffsetParkTappeto;
                                        beldenoISOClass.StartA(beldenoISOClass.h1, beldenoISOClass.ASSEC, beldenoISOClass.QtaStartTappeto, beldenoISOClass.VelCaricoC, 0, 0, 0);                                        
                                    }
                                    beldenoISOClass.fCarico = 6;
                                }
                                else
                                {
                                    beldenoISOClass.fCarico = 0;
                                }
                            }
                            break;
                        case 6:
                            {
                                // Only T1110 and T1100_6_EXT_IP drive the conveyor. On other
                                // boards state 6 never advances.
                                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                {
                                    if (beldenoISOClass.GetAInTolEx((float)beldenoISOClass.InfoAxisExp[beldenoISOClass.ASSEC].pos, beldenoISOClass.QtaStartTappeto, 0.1f))
                                    {
                                        // Re-zeroes C so that the parked position becomes the
                                        // leftover error from the target (within 0.1).
                                        float fTemp = (float)beldenoISOClass.InfoAxisExp[beldenoISOClass.ASSEC].pos - beldenoISOClass.QtaStartTappeto;
                                        beldenoISOClass.PresetA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, fTemp);
                                        beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Parcheggio tappeto", true);
                                        // PlcDalay is restarted at the moment C is found at its
                                        // target, so state 7 measures its settle time from there.
                                        beldenoISOClass.PlcDalay.Reset();
                                        beldenoISOClass.PlcDalay.Start();
                                        beldenoISOClass.fCarico = 7;
                                    }
                                }
                                else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    if (beldenoISOClass.GetAInTolEx((float)beldenoISOClass.InfoAxis[beldenoISOClass.ASSEC].pos, beldenoISOClass.QtaStartTappeto, 0.1f))
                                    {
                                        float fTemp = (float)beldenoISOClass.InfoAxis[beldenoISOClass.ASSEC].pos - beldenoISOClass.QtaStartTappeto;
                                        beldenoISOClass.PresetA(beldenoISOClass.h1, beldenoISOClass.ASSEC, fTemp);
                                        beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Parcheggio tappeto", true);
                                        beldenoISOClass.PlcDalay.Reset();
                                        beldenoISOClass.PlcDalay.Start();
                                        beldenoISOClass.fCarico = 7;
                                    }
                                }
                            }
                            break;
                        case 7:
                            {
                                // PlcDalay gives about 300 ms settling time before the park
                                // sequence ends.
                                if (beldenoISOClass.PlcDalay.ElapsedMilliseconds > 300)
                                {
                                    beldenoISOClass.PlcDalay.Stop();
                                    beldenoISOClass.fCarico = 8;
                                }
                            }
                            break;
                        case 8:
                            {
                                // State 8 returns to idle with no further action, so the settle
                                // time in state 7 is the last step of the park.
                                beldenoISOClass.fCarico = 0;
                            }
                            break;
                        case 10:
                            {
                                // This break leaves the switch, so state 10 is retried each cycle
                                // until the magazine sequence is idle.
                                if (beldenoISOClass.fM200 != 0)
                                    break;
                                // The lamp, LoadDataTCP and CreaDatiM46 fed with the result of
                                // LoadCorrezioniXml all run before the start checks. They
                                // therefore run even when a check below fails and fCarico ends on
                                // an error code.
                                beldenoISOClass.SetTorretta(17, true);
                                beldenoISOClass.LoadDataTCP();
                                beldenoISOClass.CreaDatiM46(beldenoISOClass.LoadCorrezioniXml());
                                beldenoISOClass.ReportCmd("***** tempi M46: ", true);
                                // Each timing line prints its setting divided by PLCTime, which is
                                // the cycle count its counter compares against. The two speeds at
                                // the end are printed as stored.
                                beldenoISOClass.ReportCmd("********* Tempo Discesa: " + (beldenoISOClass.TempoDiscesa / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Inerzia Sensore: " + (beldenoISOClass.InibitTime / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo prelievo alto: " + (beldenoISOClass.tM100 / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo prelievo basso: " + (beldenoISOClass.tM101 / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo basculante riposo: " + (beldenoISOClass.tM102 / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo basculante lavoro: " + (beldenoISOClass.tM103 / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo off venturi vuoto: " + (beldenoISOClass.tM104 / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo on venturi vuoto: " + (beldenoISOClass.tM105 / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo attesa dopo on venturi vuoto: " + (beldenoISOClass.tM105b / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo off venturi soffio: " + (beldenoISOClass.tM106 / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo on venturi soffio: " + (beldenoISOClass.tM107 / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo Vuoto Off: " + (beldenoISOClass.TempoVuotoOff / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo Vuoto On: " + (beldenoISOClass.TempoVuotoOn / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo off soffio: " + (beldenoISOClass.tM110 / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Tempo on soffio: " + (beldenoISOClass.tM111 / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* ExtraTempo Inversione: " + (beldenoISOClass.tM200Inv / beldenoISOClass.PLCTime).ToString(), true);
                                beldenoISOClass.ReportCmd("********* Velocita tappeto Carico: " + beldenoISOClass.VelCaricoC.ToString(), true);
                                beldenoISOClass.ReportCmd("********* Velocita tappeto Scarico: " + beldenoISOClass.VelScaricoC.ToString(), true);                                
                                // Start checks in priority order. Each failure parks fCarico on an
                                // error code, and StopCicloCarico is then repeated every cycle
                                // until something outside this loop changes fCarico.
                                if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(23)))
                                    beldenoISOClass.fCarico = 91;
                                else if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(22)) &&
                                    !beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(20)))
                                {
                                    beldenoISOClass.fCarico = 92;
                                }
                                else if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(17)))
                                    beldenoISOClass.fCarico = 96;
                                else if (beldenoISOClass.fPompaOn == 1 && !beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(44)))
                                    beldenoISOClass.fCarico = 120;
                                else
                                {
                                    // All checks passed: the magazine reset is requested and state
                                    // 11 waits for its outcome. Example: input 23 on, input 22 on,
                                    // input 17 off and fPompaOn other than 1 reach this branch
                                    // whatever input 20 shows.
                                    beldenoISOClass.fResetMag = 1;
                                    beldenoISOClass.fCarico = 11;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " -Reset UScite Magazzino", true);
                                }
                            }
                            break;
                        case 11:
                            {
                                if (beldenoISOClass.fResetMag == 0)
                                {
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " -Inizio Carico / Scarico, avvio asse X in quota carico", true);
                                    beldenoISOClass.timeOutCicloCount = 1;
                                    // A magazine sequence that did not finish last time (fM200KO)
                                    // is restarted without the extra reversal wait. The cycle
                                    // still moves on, and state 15 later waits for that sequence
                                    // to end.
                                    if (beldenoISOClass.fM200KO)
                                    {
                                        beldenoISOClass.fM200Wait = false;
                                        beldenoISOClass.fM200 = 1;
                                    }
                                    // Loading position is QtaCarico measured from Qmin of X,
                                    // clamped to 1 below Qmax. Example: QtaCarico 1200, Qmin 5,
                                    // Qmax 1000 gives 1205, which is clamped to 999.
                                    beldenoISOClass.QtaCaricoTmp = (float)(beldenoISOClass.QtaCarico + beldenoISOClass.Qmin[ASSEX]);
                                    if (beldenoISOClass.QtaCaricoTmp > beldenoISOClass.Qmax[ASSEX])
                                        beldenoISOClass.QtaCaricoTmp = (float)beldenoISOClass.Qmax[ASSEX] - 1;
                                    // X goes to the loading position and Y to its Qmin, both at
                                    // VelCaricoX. State 15 needs both within 0.1 before the pick
                                    // starts.
                                    beldenoISOClass.StartA(beldenoISOClass.h1, ASSEX, beldenoISOClass.QtaCaricoTmp, beldenoISOClass.VelCaricoX, 0, 0, 0);
                                    beldenoISOClass.StartA(beldenoISOClass.h1, ASSEY, (float)beldenoISOClass.Qmin[ASSEY], beldenoISOClass.VelCaricoX, 0, 0, 0);
                                    beldenoISOClass.fCarico = 12;
                                    // Unloading starts here in parallel with the X move. State 30
                                    // waits for fScarico to come back to 0 before releasing the
                                    // sheet.
                                    beldenoISOClass.fScarico = 10;
                                }
                                else if (beldenoISOClass.fResetMag == -1)
                                {
                                    // A timed-out magazine reset parks the cycle in 110. That
                                    // state holds with no stop call and lies outside the cycle
                                    // timeout window.
                                    beldenoISOClass.fCarico = 110;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " -TimeOut Attesa sistema a riposo per partenza", true);
                                }
                            }
                            break;
                        case 13:
                            {
                                // Leaves state 13 once X is either already at the target or has
                                // left tolerance, meaning the move has started. This keeps a move
                                // to the current position from waiting forever.
                                if (beldenoISOClass.GetAInTolEx((float)beldenoISOClass.InfoAxis[ASSEX].pos, beldenoISOClass.QtaCaricoTmp, 0.1f) ||
                                    !beldenoISOClass.GetAInTol(beldenoISOClass.h1, ASSEX))
                                {
                                    beldenoISOClass.fCarico = 14;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - controllo asse X in movimento", true);
                                }
                            }
                            break;
                        case 15:
                            {
                                // State 15 also waits for the magazine sequence (fM200) to finish
                                // before picking up.
                                if (beldenoISOClass.GetAInTolEx((float)beldenoISOClass.InfoAxis[ASSEX].pos, beldenoISOClass.QtaCaricoTmp, 0.1f) &&
                                    beldenoISOClass.fM200 == 0)
                                {
                                    // Y is checked only after X and the magazine are ready,
                                    // against the same fixed tolerance of 0.1.
                                    if (beldenoISOClass.GetAInTolEx((float)beldenoISOClass.InfoAxis[ASSEY].pos, (float)beldenoISOClass.Qmin[ASSEY], 0.1f))
                                    {
                                        beldenoISOClass.fCarico = 20;
                                        beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Asse X in posizione", true);
                                    }
                                }
                            }
                            break;
                        case 20:
                            {
                                // State 20 starts the pick. fM101 raises output 7 and waits for
                                // input 7, fM105 then raises output 9 with its run-on, and fM111
                                // pulses output 11 through fM110. Each state starts one counter,
                                // and the next state waits for it to return to 0.
                                beldenoISOClass.fM101 = 1;
                                beldenoISOClass.fCarico = 21;
                                beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - M101 - Prelievo basso", true);
                            }
                            break;
                        case 21:
                            {
                                // States 21, 22, 24, 30, 42, 44, 46 and 62 each wait on one
                                // counter returning to 0, with no timeout of their own. A counter
                                // stuck at its threshold leaves the load cycle waiting until the
                                // cycle timeout moves it to 93.
                                if (beldenoISOClass.fM101 == 0)
                                {
                                    beldenoISOClass.fM105 = 1;
                                    beldenoISOClass.fCarico = 22;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - M105 - Venturi Vuoto ON", true);
                                }
                            }
                            break;
                        case 22:
                            {
                                if (beldenoISOClass.fM105 == 0)
                                {
                                    beldenoISOClass.fM111 = 1;
                                    beldenoISOClass.fCarico = 70;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - M111 - Soffio ON", true);
                                }
                            }
                            break;
                        case 70:
                            {
                                if (beldenoISOClass.fM111 == 0)
                                {
                                    // Second X target adds DeltaQtaCarico and uses the same Qmax -
                                    // 1 clamp as state 11.
                                    beldenoISOClass.QtaCaricoTmp = (float)(beldenoISOClass.QtaCarico + beldenoISOClass.Qmin[ASSEX] + beldenoISOClass.DeltaQtaCarico);
                                    if (beldenoISOClass.QtaCaricoTmp > beldenoISOClass.Qmax[ASSEX])
                                        beldenoISOClass.QtaCaricoTmp = (float)beldenoISOClass.Qmax[ASSEX] - 1;
                                    beldenoISOClass.StartA(beldenoISOClass.h1, ASSEX, beldenoISOClass.QtaCaricoTmp, beldenoISOClass.VelCaricoX, 0, 0, 0);
                                    beldenoISOClass.fCarico = 72;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " -M110 (soffio OFF) e avvio asseX in quota delta foglio (controllato fine scarico)", true);
                                }
                            }
                            break;
                        case 72:
                            {
                                if (beldenoISOClass.GetAInTolEx((float)beldenoISOClass.InfoAxis[ASSEX].pos, beldenoISOClass.QtaCaricoTmp, 0.1f))
                                {
                                    beldenoISOClass.fCarico = 23;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Asse X in posizione", true);
                                }
                            }
                            break;
                        case 23:
                            {
                                // fM111 is already 0 when this state is reached, since state 70
                                // required it, so the test passes on entry.
                                if (beldenoISOClass.fM111 == 0)
                                {
                                    // fM200Wait = true makes the new magazine sequence include the
                                    // extra reversal time (see 5019).
                                    beldenoISOClass.fM200Wait = true;
                                    beldenoISOClass.fM200 = 1;
                                    // The magazine sequence is restarted here with the extra
                                    // reversal wait, in parallel with fM103 raising output 8.
                                    // State 24 waits only for fM103, while state 15 of the next
                                    // load cycle waits for the magazine.
                                    beldenoISOClass.fM103 = 1;
                                    beldenoISOClass.fCarico = 24;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - M103 - Bascula Alto", true);
                                }
                            }
                            break;
                        case 24:
                            {
                                if (beldenoISOClass.fM103 == 0)
                                {
                                    beldenoISOClass.fM100 = 1;
                                    beldenoISOClass.fCarico = 30;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - M100 - Prelievo alto", true);
                                }
                            }
                            break;
                        case 30:
                            {
                                // Both the pick (fM100) and the unload started in state 11 must be
                                // finished before X moves to the release position.
                                if (beldenoISOClass.fM100 == 0 &&
                                    beldenoISOClass.fScarico == 0)
                                {
                                    // Release position is QtaCarico - QtaScarico from Qmin of X,
                                    // clamped up to Qmin. Example: 800 - 900 + 5 = -95, which is
                                    // raised to 5.
                                    beldenoISOClass.QtaScaricoTmp = (float)(beldenoISOClass.QtaCarico - beldenoISOClass.QtaScarico + beldenoISOClass.Qmin[ASSEX]);
                                    if (beldenoISOClass.QtaScaricoTmp < beldenoISOClass.Qmin[ASSEX])
                                        beldenoISOClass.QtaScaricoTmp = (float)beldenoISOClass.Qmin[ASSEX];
                                    // X moves to the release point at VelCaricoX, the same speed
                                    // used for loading.
                                    beldenoISOClass.StartA(beldenoISOClass.h1, ASSEX, beldenoISOClass.QtaScaricoTmp, beldenoISOClass.VelCaricoX, 0, 0, 0);
                                    beldenoISOClass.fCarico = 32;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " -M110 (soffio OFF) e avvio asseX in quota rilascio foglio (controllato fine scarico)", true);
                                }
                            }
                            break;
                        case 33:
                            {
                                // State 33 advances only once GetAInTol reports X out of
                                // tolerance, that is once the move started in state 30 is under
                                // way. Reaching the position is checked in state 35.
                                if (beldenoISOClass.GetAInTol(beldenoISOClass.h1, ASSEX) == false)
                                {
                                    beldenoISOClass.fCarico = 34;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Asse X in movimento", true);
                                }
                            }
                            break;
                        case 35:
                            {
                                if (beldenoISOClass.GetAInTolEx((float)beldenoISOClass.InfoAxis[ASSEX].pos, beldenoISOClass.QtaScaricoTmp, 0.1f))
                                {
                                    if (beldenoISOClass.TipoTappeto == 0)
                                    {
                                        // Conveyor type 0 zeroes C here, so the later QtaDeltaC
                                        // move in state 48 starts from 0.
                                        if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                            beldenoISOClass.PresetA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, 0);
                                        else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                            beldenoISOClass.PresetA(beldenoISOClass.h1, beldenoISOClass.ASSEC, 0);
                                    }
                                    else
                                    {
                                    }
                                    beldenoISOClass.fCarico = 40;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Asse X in qota rilascio", true);
                                }
                                // Input 14 dropping during the move stops X and parks the cycle in
                                // 94/95. This check runs even in a cycle where the position test
                                // above has just moved to 40, and in that case it overrides it.
                                if (!beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(14)))
                                {
                                    beldenoISOClass.StopA(beldenoISOClass.h1, ASSEX);
                                    beldenoISOClass.fCarico = 94;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Asse X in qota rilascio", true);
                                }
                            }
                            break;
                        case 40:
                            {
                                // From 40 the release runs fM102 (output 8 off, input 5), fM104
                                // (output 9 off, input 14 off), fM107 (output 10 on) and fM106
                                // (output 10 off), one counter per state.
                                beldenoISOClass.fM102 = 1;
                                beldenoISOClass.fCarico = 42;
                                beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - M102 - Bascula Basso", true);
                            }
                            break;
                        case 42:
                            {
                                if (beldenoISOClass.fM102 == 0)
                                {
                                    beldenoISOClass.fM104 = 1;
                                    beldenoISOClass.fCarico = 44;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - M104 - Venturi Vuoto OFF", true);
                                }
                            }
                            break;
                        case 44:
                            {
                                if (beldenoISOClass.fM104 == 0)
                                {
                                    beldenoISOClass.fM107 = 1;
                                    beldenoISOClass.fCarico = 46;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - M107 - Venturi Soffio ON", true);
                                }
                            }
                            break;
                        case 46:
                            {
                                if (beldenoISOClass.fM107 == 0)
                                {
                                    beldenoISOClass.fM106 = 1;
                                    beldenoISOClass.fCarico = 48;
                                    beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - M106 - Venturi Soffio OFF", true);
                                }
                            }
                            break;
                        case 48:
                            {
                                if (beldenoISOClass.fM106 == 0)
                                {
                                    // Output 6 is dropped directly here, besides the fM108 and
                                    // fM109 counters that also drive it. TipoTappeto 0 advances C
                                    // by QtaDeltaC from the zero set in state 35, while other
                                    // types move C to half of LunghTappeto. Example: LunghTappeto
                                    // 3000 gives a target of 1500.
                                    beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(6));
                                    if (beldenoISOClass.TipoTappeto == 0)
                                    {
                                        if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                            beldenoISOClass.StartA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, beldenoISOClass.QtaDeltaC, beldenoISOClass.VelCaricoC, 0, 0, 0);
                                        else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                            beldenoISOClass.StartA(beldenoISOClass.h1, beldenoISOClass.ASSEC, beldenoISOClass.QtaDeltaC, beldenoISOClass.VelCaricoC, 0, 0, 0);
                                        beldenoISOClass.fCarico = 50;
                                        beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Vuoto OFF, avanzamento tappeto", true);
                                    }
                                    else
                                    {
                                        if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                        {
                                            beldenoISOClass.StartA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, beldenoISOClass.LunghTappeto / 2, beldenoISOClass.VelCaricoC, 0, 0, 0);
                                            beldenoISOClass.fCarico = 50;
                                            beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Vuoto OFF, avanzamento tappeto", true);
                                        }
                                        else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                        {
                                            beldenoISOClass.StartA(beldenoISOClass.h1, beldenoISOClass.ASSEC, beldenoISOClass.LunghTappeto / 2, beldenoISOClass.VelCaricoC, 0, 0, 0);
                                            beldenoISOClass.fCarico = 50;
                                            beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Vuoto OFF, avanzamento tappeto", true);
                                        }
                                    }
                                }
                            }
                            break;
                        case 51:
                            {
                                // State 51 waits for C to leave tolerance, that is for the
                                // conveyor move to begin, asking GetAInTol on the handle that owns
                                // C for this board.
                                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                {
                                    if (beldenoISOClass.GetAInTol(beldenoISOClass.h_exp, beldenoISOClass.ASSEC) == false)
                                    {
                                        beldenoISOClass.fCarico = 52;
                                        beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - tappeto avviato", true);
                                    }
                                }
                                else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    if (beldenoISOClass.GetAInTol(beldenoISOClass.h1, beldenoISOClass.ASSEC) == false)
                                    {
                                        beldenoISOClass.fCarico = 52;
                                        beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - tappeto avviato", true);
                                    }
                                }
                            }
                            break;
                        case 53:
                            {
                                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                {
                                    if (beldenoISOClass.GetAInTol(beldenoISOClass.h_exp, beldenoISOClass.ASSEC))
                                    {
                                        // T1110 re-zeroes the expansion axis at once and goes to
                                        // 60. T1100_6_EXT_IP first needs C within 0.1 of
                                        // LunghTappeto/2, then passes through 54 to 58 before the
                                        // preset in 59. Example: position 1500.05 with
                                        // LunghTappeto 3000 presets C to 0.05.
                                        float fTemp = (float)beldenoISOClass.InfoAxisExp[beldenoISOClass.ASSEC].pos - beldenoISOClass.LunghTappeto / 2;
                                        beldenoISOClass.PresetA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, fTemp);
                                        beldenoISOClass.fCarico = 60;
                                        beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - tappeto in quota", true);
                                    }
                                }
                                else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    if (beldenoISOClass.GetAInTol(beldenoISOClass.h1, beldenoISOClass.ASSEC))
                                    {
                                        if (beldenoISOClass.GetAInTolEx((float)beldenoISOClass.InfoAxis[beldenoISOClass.ASSEC].pos, beldenoISOClass.LunghTappeto / 2, 0.1f))
                                        {
                                            beldenoISOClass.fCarico = 54;
                                            beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - tappeto in quota", true);
                                        }
                                    }
                                }
                            }
                            break;
                        case 59:
                            {
                                // Reads InfoAxis and h1, so this preset belongs to the
                                // T1100_6_EXT_IP path only.
                                float fTemp = (float)beldenoISOClass.InfoAxis[beldenoISOClass.ASSEC].pos - beldenoISOClass.LunghTappeto / 2;
                                beldenoISOClass.PresetA(beldenoISOClass.h1, beldenoISOClass.ASSEC, fTemp);
                                beldenoISOClass.fCarico = 60;
                            }
                            break;
                        case 60:
                            {
                                // fM109 raises output 6 again for TempoVuotoOn/PLCTime cycles.
                                // State 62 waits for it and then ends the cycle through 90.
                                beldenoISOClass.fM109 = 1;
                                beldenoISOClass.fCarico = 62;
                                beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - M109 - Vuoto ON", true);
                            }
                            break;
                        case 62:
                            {
                                if (beldenoISOClass.fM109 == 0)
                                    beldenoISOClass.fCarico = 90;
                            }
                            break;
                        case 90:
                            {
                                // Returning to 0 in this same cycle means the timeout check after
                                // the switch already sees the cycle as finished.
                                beldenoISOClass.ReportCmd("***** Fase " + beldenoISOClass.fCarico.ToString() + " - Fine Carico/Scarico", true);
                                beldenoISOClass.fCarico = 0;
                            }
                            break;
                        // 91, 92, 96 and 120 come from the start checks in state 10. 96 is also
                        // set when input 17 comes on during the magazine sequence, and 97 when the
                        // magazine lowering finds input 22 off with input 20 off.
                        case 91:
                        case 92:
                        case 96:
                        case 97:
                        case 120:
                            {
                                // These error states stay set. StopCicloCarico runs again every
                                // cycle and any running magazine sequence is cancelled with
                                // fM200KO set, so the next start restarts it.
                                StopCicloCarico(false);
                                if (beldenoISOClass.fM200 > 0)
                                {
                                    beldenoISOClass.fM200 = 0;
                                    beldenoISOClass.fM200KO = true;
                                }
                            }
                            break;
                        // 93 is set by the cycle timeout and 98 by the magazine sequence when
                        // input 21 goes off. They are serviced exactly like the group above, with
                        // StopCicloCarico(false) on every cycle.
                        case 93:
                        case 98:
                            {
                                StopCicloCarico(false);
                                if (beldenoISOClass.fM200 > 0)
                                {
                                    beldenoISOClass.fM200 = 0;
                                    beldenoISOClass.fM200KO = true;
                                }
                            }
                            break;
                        case 94:
                            {
                                // 94, 100, 102 and 103 stop once and then move to a holding state
                                // (95, 101, 104, 105) that does nothing.
                                StopCicloCarico(true);
                                beldenoISOClass.fCarico = 95;
                                if (beldenoISOClass.fM200 > 0)
                                {
                                    beldenoISOClass.fM200 = 0;
                                    beldenoISOClass.fM200KO = true;
                                }
                            }
                            break;
                        case 95:
                            {
                            }
                            break;
                        // Like 94, 100, 102 and 103, this state passes true to StopCicloCarico,
                        // whereas the repeating error states pass false.
                        case 99:
                            {
                                StopCicloCarico(true);
                                // 99 stops and returns straight to idle.
                                beldenoISOClass.fCarico = 0;
                                if (beldenoISOClass.fM200 > 0)
                                {
                                    beldenoISOClass.fM200 = 0;
                                    beldenoISOClass.fM200KO = true;
                                }
                            }
                            break;
                        case 100:
                            {
                                StopCicloCarico(true);
                                beldenoISOClass.fCarico = 101;
                                if (beldenoISOClass.fM200 > 0)
                                {
                                    beldenoISOClass.fM200 = 0;
                                    beldenoISOClass.fM200KO = true;
                                }
                            }
                            break;
                        case 101:
                            {
                            }
                            break;
                        case 102:
                            {
                                StopCicloCarico(true);
                                beldenoISOClass.fCarico = 104;
                                if (beldenoISOClass.fM200 > 0)
                                {
                                    beldenoISOClass.fM200 = 0;
                                    beldenoISOClass.fM200KO = true;
                                }
                            }
                            break;
                        case 104:
                            {
                            }
                            break;
                        case 103:
                            {
                                StopCicloCarico(true);
                                beldenoISOClass.fCarico = 105;
                                if (beldenoISOClass.fM200 > 0)
                                {
                                    beldenoISOClass.fM200 = 0;
                                    beldenoISOClass.fM200KO = true;
                                }
                            }
                            break;
                        case 105:
                            {
                            }
                            break;
                        // 110 comes from a timed-out magazine reset in state 11. It holds with no
                        // stop call and no change to fM200, and it lies above the timeout window.
                        // It stays until something other than this switch changes fCarico.
                        case 110:
                            {
                            }
                            break;
                        default:
                            // Every fCarico value without its own case is a pass-through step that
                            // moves up by one per cycle. Examples: 12 becomes 13, 14 becomes 15,
                            // 32 becomes 33, 50 becomes 51, and 54 to 58 count up to 59. Each gap
                            // between numbered cases is a fixed delay of that many cycles.
                            // Renumbering a case changes the delay, or sends the cycle into a
                            // different branch.
                            beldenoISOClass.fCarico++;
                            break;
                    }
                    // Cycle timeout. timeOutCicloCount is set to 1 in state 11 and grows by
                    // PLCTime milliseconds per cycle while fCarico is between 12 and 90. Once it
                    // passes timeOutCiclo, the cycle goes to 93. Example: PLCTime = 10 and
                    // timeOutCiclo = 60000 allow about 6000 cycles. A count of 0 never grows, so
                    // the timeout does not fire.
                    if (beldenoISOClass.fCarico > 11 && beldenoISOClass.fCarico < 91)
                    {
                        // The count is in milliseconds rather than cycles, because PLCTime is
                        // added on each pass. Real time can run longer than the count when cycles
                        // overrun PLCTime.
                        if (beldenoISOClass.timeOutCicloCount > 0)
                            beldenoISOClass.timeOutCicloCount += beldenoISOClass.PLCTime;
                        if (beldenoISOClass.timeOutCicloCount > beldenoISOClass.timeOutCiclo)
                            beldenoISOClass.fCarico = 93;
                    }
                    // fScarico is the unload sequence started by load state 11; like fCarico,
                    // unlisted values count up one per cycle. Its path is 10, 12, 15, 20 to 22 and
                    // 23. From there T1110 goes to 90, while T1100_6_EXT_IP goes through 30, plus
                    // 32 and 34 with fExtraScarico, and then to 90 and back to 0.
                    switch (beldenoISOClass.fScarico)
                    {
                        case 0:
                            {
                            }
                            break;
                        case 10:
                            {
                                // fM108 drops output 6 for TempoVuotoOff/PLCTime cycles, and the
                                // unload waits for it in state 12 before moving the conveyor.
                                beldenoISOClass.fM108 = 1;
                                beldenoISOClass.fScarico = 12;
                                beldenoISOClass.ReportCmd("***** Fase Scarico" + beldenoISOClass.fScarico.ToString() + " - Attivazione M108 (Vuoto OFF)", true);
                            }
                            break;
                        case 12:
                            {
                                if (beldenoISOClass.fM108 == 0)
                                    beldenoISOClass.fScarico = 15;
                            }
                            break;
                        case 15:
                            {
                                beldenoISOClass.ReportCmd("***** Fase Scarico" + beldenoISOClass.fScarico.ToString() + " - Fine M108 inizia a muovere il tappeto", true);
                                // TipoTappeto 0 presets C to 0 before the move, so the move covers
                                // the whole target distance. Other types move from the current C
                                // position without a preset.
                                beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(6));
                                if (beldenoISOClass.TipoTappeto == 0)
                                {
                                    if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                    {
                                        beldenoISOClass.PresetA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, 0);
                                        // The conveyor moves half its length less QtaDeltaC, the
                                        // amount already advanced in load state 48. Example:
                                        // LunghTappeto 3000, QtaDeltaC 200 gives a target of 1300.
                                        beldenoISOClass.StartA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, beldenoISOClass.LunghTappeto / 2 - beldenoISOClass.QtaDeltaC, beldenoISOClass.VelScaricoC, 0, 0, 0);
                                    }
                                    else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    {
                                        beldenoISOClass.PresetA(beldenoISOClass.h1, beldenoISOClass.ASSEC, 0);
                                        beldenoISOClass.StartA(beldenoISOClass.h1, beldenoISOClass.ASSEC, beldenoISOClass.LunghTappeto / 2 - beldenoISOClass.QtaDeltaC, beldenoISOClass.VelScaricoC, 0, 0, 0);
                                    }
                                }
                                else
                                {
                                    if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                    {
                                        beldenoISOClass.StartA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, beldenoISOClass.LunghTappeto / 2 - beldenoISOClass.QtaDeltaC, beldenoISOClass.VelScaricoC, 0, 0, 0);
                                    }
                                    else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    {
                                        // With fExtraScarico the conveyor overshoots by
                                        // ExtraScarico. States 30 to 34 then wait
                                        // TempoInvExtraScarico ms and move back to the normal
                                        // target. State 90 clears the flag, so the extra applies
                                        // to one unload only.
                                        if (beldenoISOClass.fExtraScarico)
                                            beldenoISOClass.StartA(beldenoISOClass.h1, beldenoISOClass.ASSEC, beldenoISOClass.LunghTappeto / 2 + beldenoISOClass.ExtraScarico - beldenoISOClass.QtaDeltaC, beldenoISOClass.VelScaricoC, 0, 0, 0);
                                        else
                                            beldenoISOClass.StartA(beldenoISOClass.h1, beldenoISOClass.ASSEC, beldenoISOClass.LunghTappeto / 2  - beldenoISOClass.QtaDeltaC, beldenoISOClass.VelScaricoC, 0, 0, 0);
                                    }
                                }
                                beldenoISOClass.fScarico = 20;
                            }
                            break;
                        case 23:
                            {
                                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                {
                                    if (beldenoISOClass.GetAInTol(beldenoISOClass.h_exp, beldenoISOClass.ASSEC))
                                    {
                                        // On T1110 the unload ends as soon as C is back in
                                        // tolerance. fExtraScarico is not used on this board, and
                                        // state 90 only clears it.
                                        beldenoISOClass.fScarico = 90;
                                        beldenoISOClass.ReportCmd("***** Fase Scarico" + beldenoISOClass.fScarico.ToString() + " - Fine Scarico", true);
                                    }
                                }
                                else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    // Only T1100_6_EXT_IP goes through the extra-unload states 30
                                    // to 34. T1110 ends directly at 90.
                                    if (beldenoISOClass.GetAInTol(beldenoISOClass.h1, beldenoISOClass.ASSEC))
                                    {
                                        beldenoISOClass.fScarico = 30;
                                        beldenoISOClass.ReportCmd("***** Fase Scarico" + beldenoISOClass.fScarico.ToString() + " - Fine Scarico + Extra", true);
                                    }
                                }
                            }
                            break;
                        case 30:
                            {
                                // Without fExtraScarico, state 30 ends at once. With it,
                                // tInvExtraScarico is restarted so that state 32 measures
                                // TempoInvExtraScarico from the end of the overshoot move.
                                if (!beldenoISOClass.fExtraScarico)
                                    beldenoISOClass.fScarico = 90;
                                else
                                {
                                    beldenoISOClass.tInvExtraScarico.Reset();
                                    beldenoISOClass.tInvExtraScarico.Start();
                                    beldenoISOClass.fScarico = 32;
                                    beldenoISOClass.ReportCmd("***** Fase Scarico" + beldenoISOClass.fScarico.ToString() + " - Scarico Extra inizio tempo inversione", true);
                                }
                            }
                            break;
                        case 32:
                            {
                                if (beldenoISOClass.tInvExtraScarico.ElapsedMilliseconds > beldenoISOClass.TempoInvExtraScarico)
                                {
                                    beldenoISOClass.ReportCmd("***** Fase Scarico" + beldenoISOClass.fScarico.ToString() + " - Fine Tempo inversione", true);
                                    // The return move uses the normal target without ExtraScarico,
                                    // so C comes back by exactly ExtraScarico. Example:
                                    // LunghTappeto 3000, QtaDeltaC 200 and ExtraScarico 50 go to
                                    // 1350 and then back to 1300.
                                    beldenoISOClass.StartA(beldenoISOClass.h1, beldenoISOClass.ASSEC, beldenoISOClass.LunghTappeto / 2 - beldenoISOClass.QtaDeltaC, beldenoISOClass.VelScaricoC, 0, 0, 0);
                                    beldenoISOClass.fScarico = 34;
                                }
                            }
                            break;
                        case 34:
                            {
                                if (beldenoISOClass.GetAInTol(beldenoISOClass.h1, beldenoISOClass.ASSEC))
                                {
                                    beldenoISOClass.fScarico = 90;
                                    beldenoISOClass.ReportCmd("***** Fase Scarico" + beldenoISOClass.fScarico.ToString() + " - Fine Scarico", true);
                                }
                            }
                            break;
                        case 90:
                            {
                                // Returning to 0 releases load state 30, which waits for fScarico
                                // 0 before moving X to the release position.
                                beldenoISOClass.fExtraScarico = false;
                                beldenoISOClass.fScarico = 0;
                            }
                            break;
                        case 99:
                            {
                                // 99 stops C and goes idle, while 100 stops it and holds at 101.
                                // The handle follows the board, as for the moves, and no stop is
                                // sent on other boards.
                                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                    beldenoISOClass.StopA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC);
                                else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    beldenoISOClass.StopA(beldenoISOClass.h1, beldenoISOClass.ASSEC);
                                beldenoISOClass.fScarico = 0;
                            }
                            break;
                        case 100:
                            {
                                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                    beldenoISOClass.StopA(beldenoISOClass.h_exp, beldenoISOClass.ASSEC);
                                else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    beldenoISOClass.StopA(beldenoISOClass.h1, beldenoISOClass.ASSEC);
                                beldenoISOClass.fScarico = 101;
                            }
                            break;
                        case 101:
                            {
                            }
                            break;
                        default:
                            // As for fCarico, any fScarico value without a case moves up by one
                            // per cycle. The 20, 21, 22 steps before 23 give the conveyor move
                            // three cycles to start before 23 checks whether it is in position.
                            beldenoISOClass.fScarico++;
                            break;
                    }
                }
                // FRESA
                if (beldenoISOClass.fFresa)
                {
                    bool bTemp = false;
                    // Pause edge: outputs are saved and reset only on the first cycle
                    // B_STATUS_PAUSA_VUOTO is seen, because VuotoOff latches until the bit clears.
                    // Saving on every cycle would overwrite the saved head states with the already
                    // reset outputs.
                    beldenoISOClass.PLCGetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_STATUS_PAUSA_VUOTO), &bTemp);
                    if (bTemp)
                    {
                        if (!beldenoISOClass.VuotoOff)
                        {
                            // The saved values are what fFresaOn uses on resume: fM3 from output
                            // 33, head 1 from output 1 and head 2 from output 2. They are read
                            // before the resets on the next lines, and state 10 later turns output
                            // 33 back on when fM3 is set.
                            beldenoISOClass.fM3 = beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(33));
                            beldenoISOClass.fM3StatoTesta1 = beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(1));
                            beldenoISOClass.fM3StatoTesta2 = beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(2));
                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(1));
                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(2));
                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(33));
                            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(36));
                            // As in the M46 step, the time is written to PLC memory before the bit
                            // is set. TempoRaffreddamentoOFF is cast to int, dropping any
                            // fraction.
                            beldenoISOClass.PLCSetMem(beldenoISOClass.h1, beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_TIME_SPINDLE), (int)beldenoISOClass.TempoRaffreddamentoOFF);
                            beldenoISOClass.PLCSetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_TIME_COOL_SP_ON));
                        }
                        // VuotoOff follows the pause bit on every cycle, set while the bit is on
                        // and cleared as soon as it is off. The next pause is then treated as a
                        // new edge.
                        beldenoISOClass.VuotoOff = true;
                    }
                    else
                        beldenoISOClass.VuotoOff = false;
                    // fFresaOn is the resume sequence after such a pause. It starts from state 5,
                    // which this method never writes, and a new pause only updates the saved
                    // values without touching fFresaOn.
                    switch (beldenoISOClass.fFresaOn)
                    {
                        case 0:
                            {
                            }
                            break;
                        case 5:
                            {
                                // Resume needs fVseries or input 36. The spindle is restarted
                                // (state 10) only if it was on at pause time. Otherwise the code
                                // goes straight to lowering the saved head (state 25).
                                if (beldenoISOClass.fVseries || beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(36)))
                                {
                                    if (beldenoISOClass.fM3)
                                        beldenoISOClass.fFresaOn = 10;
                                    else
                                        beldenoISOClass.fFresaOn = 25;
                                }
                                else
                                    beldenoISOClass.fFresaOn = 0;
                            }
                            break;
                        case 10:
                            {
                                // Outputs 36, 35 and 33 come on together and the PLC bit
                                // B_TIME_COOL_SP_OFF is set. State 20 then waits for input 26
                                // before any head is lowered.
                                beldenoISOClass.SetOut(beldenoISOClass.Output2Output(36));
                                beldenoISOClass.SetOut(beldenoISOClass.Output2Output(35));
                                beldenoISOClass.SetOut(beldenoISOClass.Output2Output(33));
                                beldenoISOClass.PLCSetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_TIME_COOL_SP_OFF));
                                beldenoISOClass.fFresaOn = 20;
                            }
                            break;
                        case 20:
                            {
                                // Waits for input 26 after the spindle restart before lowering a
                                // head. Only the first head saved as on is restored.
                                if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(26)))
                                {
                                    if (beldenoISOClass.fM3StatoTesta1)
                                    {
                                        beldenoISOClass.SetOut(beldenoISOClass.Output2Output(1));
                                        beldenoISOClass.fFresaOn = 30;
                                        beldenoISOClass.tAbbassaTesta.Reset();
                                        beldenoISOClass.tAbbassaTesta.Start();
                                    }
                                    else if (beldenoISOClass.fM3StatoTesta2)
                                    {
                                        beldenoISOClass.SetOut(beldenoISOClass.Output2Output(2));
                                        beldenoISOClass.fFresaOn = 30;
                                        beldenoISOClass.tAbbassaTesta.Reset();
                                        beldenoISOClass.tAbbassaTesta.Start();
                                    }
                                    else
                                    {
                                        // No head was on at pause time, so the override is resumed
                                        // at once, without the one-second lowering delay.
                                        beldenoISOClass.ResumeOverride(beldenoISOClass.h1);
                                        beldenoISOClass.fFresaOn = 0;
                                    }
                                }
                            }
                            break;
                        case 25:
                            {
                                // State 25 skips the input 26 wait because the spindle was not
                                // restarted. Otherwise it makes the same head choice as state 20,
                                // with head 1 taking priority.
                                if (beldenoISOClass.fM3StatoTesta1)
                                {
                                    beldenoISOClass.SetOut(beldenoISOClass.Output2Output(1));
                                    beldenoISOClass.fFresaOn = 30;
                                    beldenoISOClass.tAbbassaTesta.Reset();
                                    beldenoISOClass.tAbbassaTesta.Start();
                                }
                                else if (beldenoISOClass.fM3StatoTesta2)
                                {
                                    beldenoISOClass.SetOut(beldenoISOClass.Output2Output(2));
                                    beldenoISOClass.fFresaOn = 30;
                                    beldenoISOClass.tAbbassaTesta.Reset();
                                    beldenoISOClass.tAbbassaTesta.Start();
                                }
                                else
                                {
                                    beldenoISOClass.fFresaOn = 0;
                                    beldenoISOClass.ResumeOverride(beldenoISOClass.h1);
                                }
                            }
                            break;
                        case 30:
                            {
                                // The override is resumed about 1 s after the head output is set,
                                // giving the head time to lower.
                                if (beldenoISOClass.tAbbassaTesta.ElapsedMilliseconds > 1000)
                                {
                                    beldenoISOClass.ResumeOverride(beldenoISOClass.h1);
                                    beldenoISOClass.fFresaOn = 0;
                                }
                            }
                            break;
                    }
                    
                    // This is the same fM108 timer that runs in the fSistema block. When fSistema
                    // is set that block already steps it, so it is stepped here only otherwise.
                    if (!beldenoISOClass.fSistema)
                    if (beldenoISOClass.fM108 == 1)
                    {
                        beldenoISOClass.fM108 = 2;
                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(6));
                    }
                    else if (beldenoISOClass.fM108 == beldenoISOClass.TempoVuotoOff / beldenoISOClass.PLCTime)
                    {
                        beldenoISOClass.fM108 = 0;

                    }
                    else if (beldenoISOClass.fM108 > 1)
                    {
                        beldenoISOClass.fM108++;
                    }
                    // With f2ndPompa = 1, output 46 is dropped whenever output 32 is off.
                    if (beldenoISOClass.f2ndPompa == 1)
                    {
                        // This rule only ever switches output 46 off; nothing here turns it on.
                        if (beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(46)))
                        {
                            if (!beldenoISOClass.ReadOutput(beldenoISOClass.Output2Output(32)))
                                beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(46));
                        }
                    }
                }
                // GEMINUS
                if (beldenoISOClass.fGeminus)
                {
                    // PRENOTAZIONE LATO SX
                    if (beldenoISOClass.fEnablePrenotazione)
                    {
                        // The booking and resume buttons are read only with fEnablePrenotazione,
                        // but the lamp logic further down runs whenever fGeminus is set. The lamps
                        // therefore keep following fPrenotaSX, fPrenotaDX and the pause bit even
                        // with booking disabled.
                        if (beldenoISOClass.ReadInputDW(beldenoISOClass.Input2Input(39)))
                        {
                            if (beldenoISOClass.inWorkSX)
                            {
                                bool bTemp = false;
                                beldenoISOClass.PLCGetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_BARRIERE), &bTemp);
                                // Resume is allowed when B_BARRIERE is off or input 38 is on. The
                                // order of tests picks the single resume action: clear the
                                // interpolator hold, else clear the end-of-piece pause bits, else
                                // resume the override.
                                if (!bTemp || beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(38)))
                                {
                                    beldenoISOClass.ReportCmd("***** Resume SX ", true);
                                    if (beldenoISOClass.GetInterpHold(beldenoISOClass.h1))
                                    {
                                        beldenoISOClass.ResetHold(beldenoISOClass.h1);
                                    }
                                    else if (beldenoISOClass.fHold)
                                    {
                                        beldenoISOClass.fHold = false;
                                        beldenoISOClass.PLCResetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_RIC_PAUSA_FINE_PEZZO));
                                        beldenoISOClass.PLCResetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_PAUSA_FINE_PEZZO));
                                    }
                                    else
                                    {
                                        beldenoISOClass.ResumeOverride(beldenoISOClass.h1);
                                        // B_STATUS_PAUSA is cleared only when the barrier bit is
                                        // off. A resume granted through input 38 leaves it set, so
                                        // the pause lamp keeps blinking.
                                        if (!bTemp)
                                            beldenoISOClass.PLCResetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_STATUS_PAUSA));                                        
                                    }
                                }
                            }
                            else
                            {
                                // Booking toggles on each press while the side is not working.
                                // With fFoglioMaxi the left booking also drives output 40, the
                                // right-side lamp output, and right-side booking is then ignored
                                // (see 1660).
                                if (!beldenoISOClass.fPrenotaSX)
                                {
                                    // Output 13 follows the left booking flag, while lamp 42 below
                                    // blinks from fPrenotaSX itself.
                                    beldenoISOClass.SetOut(beldenoISOClass.Output2Output(13));
                                    beldenoISOClass.ReportCmd("***** Prenotazione SX ON", true);
                                    if (beldenoISOClass.fFoglioMaxi)
                                        beldenoISOClass.SetOut(beldenoISOClass.Output2Output(40));
                                    beldenoISOClass.fPrenotaSX = true;
                                }
                                else
                                {
                                    beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(13));
                                    beldenoISOClass.ReportCmd("***** Prenotazione SX OFF", true);
                                    if (beldenoISOClass.fFoglioMaxi)
                                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(40));
                                    beldenoISOClass.fPrenotaSX = false;
                                }
                            }
                        }
                        // Input 41 is read as a level, so while it stays on and the side is
                        // working, PauseOverride and the B_STATUS_PAUSA set repeat on every cycle.
                        if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(41)))
                        {
                            if (beldenoISOClass.inWorkSX)
                            {
                                beldenoISOClass.PauseOverride(beldenoISOClass.h1);
                                beldenoISOClass.PLCSetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_STATUS_PAUSA));
                                beldenoISOClass.ReportCmd("***** Pause SX ", true);
                            }
                        }
                        // PRENOTAZIONE LATO DX
                        if (beldenoISOClass.ReadInputDW(beldenoISOClass.Input2Input(40)))
                        {
                            // The right side repeats the left-side rules with inputs 40 and 42,
                            // the flag inWorkDX and booking output 40.
                            if (beldenoISOClass.inWorkDX)
                            {
                                bool bTemp = false;
                                beldenoISOClass.PLCGetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_BARRIERE), &bTemp);
                                if (!bTemp || beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(38)))
                                {
                                    beldenoISOClass.ReportCmd("***** Resume DX ", true);
                                    if (beldenoISOClass.GetInterpHold(beldenoISOClass.h1))
                                    {
                                        beldenoISOClass.ResetHold(beldenoISOClass.h1);
                                    }
                                    else if (beldenoISOClass.fHold)
                                    {
                                        beldenoISOClass.fHold = false;
                                        beldenoISOClass.PLCResetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_RIC_PAUSA_FINE_PEZZO));
                                        beldenoISOClass.PLCResetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_PAUSA_FINE_PEZZO));
                                    }
                                    else
                                    {
                                        beldenoISOClass.ResumeOverride(beldenoISOClass.h1);
                                        if (!bTemp)
                                            beldenoISOClass.PLCResetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_STATUS_PAUSA));
                                    }
                                }
                            }
                            else
                            {
                                if (!beldenoISOClass.fFoglioMaxi)
                                {
                                    if (!beldenoISOClass.fPrenotaDX)
                                    {
                                        beldenoISOClass.SetOut(beldenoISOClass.Output2Output(40));
                                        beldenoISOClass.ReportCmd("***** Prenotazione DX ON", true);
                                        beldenoISOClass.fPrenotaDX = true;
                                    }
                                    else
                                    {
                                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(40));
                                        beldenoISOClass.ReportCmd("***** Prenotazione DX OFF", true);
                                        beldenoISOClass.fPrenotaDX = false;
                                    }
                                }
                            }
                        }
                        if (beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(42)))
                        {
                            if (beldenoISOClass.inWorkDX)
                            {
                                beldenoISOClass.PauseOverride(beldenoISOClass.h1);
                                beldenoISOClass.PLCSetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_STATUS_PAUSA));
                                beldenoISOClass.ReportCmd("***** Pause DX ", true);
                            }
                        }

                    }
                    // LAMPADE PRENOTAZIONE SX 
                    if (beldenoISOClass.fPrenotaSX)
                    {
                        // fScambioSinistraM is local to PLC() and counts cycles. Booking toggles
                        // the lamp when the count passes 80, which is about every 82 cycles.
                        // Example: PLCTime 10 gives a toggle about every 0.82 s.
                        if (fScambioSinistraM > 80)
                        {
                            // TogleOut inverts output 42, so the lamp's on and off phases are each
                            // about 82 cycles long.
                            beldenoISOClass.TogleOut(beldenoISOClass.Output2Output(42));
                            fScambioSinistraM = 0;
                        }
                        else
                            fScambioSinistraM += 1;
                    }
                    else if (beldenoISOClass.inWorkSX)
                    {
                        // A side that is working and not booked shows the pause bit on its lamp.
                        // When paused the lamp blinks. When not paused it stays on, and the
                        // counter is reset so the next blink starts with its on phase.
                        bool bTemp = false;
                        beldenoISOClass.PLCGetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_STATUS_PAUSA), &bTemp);
                        if (bTemp)
                        {
                            // Pause blink with the same counter: lamp on for counts 0 to 19 and
                            // off for 20 to 78. 79 and 80 change nothing, and 81 wraps to 0 then
                            // 1. That gives about an 82-cycle period with the lamp on roughly a
                            // quarter of the time.
                            if (fScambioSinistraM < 20)
                            {
                                beldenoISOClass.SetOut(beldenoISOClass.Output2Output(42));
                            }
                            else if (fScambioSinistraM < 79)
                            {
                                beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(42));
                            }
                            else if (fScambioSinistraM > 80)
                            {
                                fScambioSinistraM = 0;
                            }
                            fScambioSinistraM++;
                        }
                        else
                        {
                            beldenoISOClass.SetOut(beldenoISOClass.Output2Output(42));
                            fScambioSinistraM = 0;
                        }
                    }
                    else
                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(42));
                    // LAMPADE PRENOTAZIONE DX 
                    if (beldenoISOClass.fPrenotaDX)
                    {
                        // Same blink timing as the left side, using its own counter.
                        if (fScambioDesraM > 80)
                        {
                            beldenoISOClass.TogleOut(beldenoISOClass.Output2Output(43));
                            fScambioDesraM = 0;
                        }
                        else
                            fScambioDesraM += 1;
                    }
                    else if (beldenoISOClass.inWorkDX)
                    {
                        bool bTemp = false;
                        beldenoISOClass.PLCGetBit(beldenoISOClass.h1, beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_STATUS_PAUSA), &bTemp);
                        if (bTemp)
                        {
                            if (fScambioDesraM < 20)
                            {
                                beldenoISOClass.SetOut(beldenoISOClass.Output2Output(43));
                            }
                            else if (fScambioDesraM < 79)
                            {
                                beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(43));
                            }
                            else if (fScambioDesraM > 80)
                            {
                                fScambioDesraM = 0;
                            }
                            fScambioDesraM++;
                        }
                        else
                        {
                            beldenoISOClass.SetOut(beldenoISOClass.Output2Output(43));
                            fScambioDesraM = 0;
                        }
                    }
                    else
                        beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(43));

                }
                // Pacing wait: the cycle is held until SampleTime reaches PLCTime milliseconds. A
                // cycle that already ran longer than PLCTime gets no wait at all, and the next one
                // starts at once. Application.DoEvents keeps pumping window messages while this
                // thread waits.
                while (beldenoISOClass.SampleTime.ElapsedMilliseconds < beldenoISOClass.PLCTime)
                {
                    // Thread.Sleep(1) sleeps at least a millisecond and can take longer depending
                    // on the system timer resolution, so a cycle can end a few milliseconds after
                    // PLCTime.
                    Thread.Sleep(1);
                    Application.DoEvents();
                }
            }
            // These resets run only after the loop has ended through chiudi.
            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(16));
            beldenoISOClass.ResetOut(beldenoISOClass.Output2Output(31));
        }
    }
}
