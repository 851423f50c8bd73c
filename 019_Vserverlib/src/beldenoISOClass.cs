/*
 * Bridges a host that sends short text commands to a motion board driven through the native inDLL
 * and PlugIn_ISO libraries, keeping all state in static fields. inOpenCnc must run first: it opens
 * the link into h1, reads tuning values from the INI readers, initialises the InterIso biarc
 * fitter and opens the report files; inCloseCnc undoes this. Each host command goes through
 * inTxCnc, where ParseCmd either answers it at once or rewrites it into an ISO line. X/Y work
 * moves are fed to the fitter. Lines to be sent wait in ListCmd until ListRemove finds buffer
 * room, and it adjusts feed, acceleration and tool offsets on the way.
 */
using System;
using System.Reflection;
using System.Text;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.IO;
using V_serverlib;

namespace V_serverlib
{
    /// <summary>
    /// Descrizione di riepilogo per beldenoISOClass
    /// </summary>
    /// 
    public class beldenoISOClass
    {
        /// <summary>
        /// Axis-1 acceleration read from the "PARAM A1" "Acc" key at connect. ListRemove uses it as
        /// the ceiling for the G600 accelerations it computes, and as the value itself for G00
        /// lines without F and for G01 lines whose A angle reaches m_G1Limit.
        /// </summary>
        public static float XYacc;
        private static float mmZ;
        /// <summary>
        /// Folder where DataReceve keeps the working .CFG and .DAT copies, which inCloseCnc deletes
        /// again, and where inOpenCnc looks for the OVRHW.TXT marker that switches the hardware
        /// override on.
        /// </summary>
        public static string APPLICATIONDIR;
        /// <summary>
        /// Report folder. inOpenCnc copies it to the same path plus "_bak", replacing an older
        /// backup, before reopening the report files. G0G1 and ReportAddISO append to
        /// inPrfPoint.csv and inPrfOut.iso inside it.
        /// </summary>
        public static string REPORTDIR;
        /// <summary>
        /// File that InterIso_inserisciComando fills with lines the board did not take directly;
        /// InterIso_spedisciLista hands the whole file to the board with SetIsoList.
        /// </summary>
        public static string ISOFILE;
        /// <summary>
        /// Paths of the four report streams: commands, input lines, output lines and debug lines.
        /// They are opened with overwrite at connect and reopened in append mode when the host
        /// sends 0x18.
        /// </summary>
        public static string CMDFILE;
        public static string INPFILE;
        public static string OUTFILE;
        public static string DBGFILE;
        public static string OUTFILEISO;
        public static string OUTFILERUN;
        /// <summary>
        /// Setup and parameter files that DataForm creates from the board when missing and passes
        /// to FormSetupParam; DataSend also saves to them through SaveSetupFile and SaveParamFile.
        /// </summary>
        public static string cfgFile;
        public static string parFile;
        public static string biarcFile;
        /// <summary>
        /// Report writers. ReportAdd returns false for a null writer, and a write to a closed one
        /// throws inside its try, so a line logged before ReportOpen* or after ReportClose* is
        /// dropped rather than raised.
        /// </summary>
        private static StreamWriter fpCmd;
        private static StreamWriter fpInp;
        private static StreamWriter fpOut;
        private static StreamWriter fpDbg;
        private static StreamWriter fpOutISO;
        /// <summary>
        /// Created on first need by InterIso_inserisciComando, truncating ISOFILE.
        /// </summary>
        public static StreamWriter fpQueue;
        /// <summary>
        /// Offset-correction state that ListRemove carries from one line to the next. Xini and Yini
        /// are the uncorrected end of the previous move and Zini its heading in radians; XCorreIni
        /// and YCorreIni start each line as the previous corrected end.
        /// </summary>
        public static float Xini;
        public static float Yini;
        public static float Zini;
        /// <summary>
        /// Zfine, Xfine and Yfine hold the end point and heading of the line being corrected, and
        /// are copied into the *ini fields once the line is rebuilt. For a G00 the heading arrives
        /// in degrees from the Z or W word and is stored in radians.
        /// </summary>
        public static float Zfine;
        public static float Xfine;
        public static float Yfine;
        /// <summary>
        /// F word parsed from the line being corrected; it is used only to rebuild that line.
        /// </summary>
        public static float feed;
        public static float XCorreIni;
        /// <summary>
        /// Corrected end of the last corrected line. A G01 or arc whose corrected start differs
        /// from it gets a repositioning G00 first.
        /// </summary>
        public static float XCorreFine;
        public static float YCorreIni;
        public static float YCorreFine;
        /// <summary>
        /// INI readers for parameters, configuration and biarc tuning; they must be assigned before
        /// DataForm or inOpenCnc runs. VMax and the override ADC keys are read with Parse, so a
        /// non-numeric value throws out of those methods.
        /// </summary>
        public static ManagementINI pINI_PARAM;
        public static ManagementINI pINI_CONFIG;
        public static ManagementINI pINI_BIARC;
        /// <summary>
        /// Version summary built at connect; GetVer returns it.
        /// </summary>
        private static string Versioni;
        private static string FirmWareVer;
        /// <summary>
        /// Board handler filled by AddComHandler in inOpenCnc and passed to the native calls.
        /// GetVer, DataForm, DataSend, DataReceve, SetOptions and inTxCnc compare it against
        /// IntPtr.Zero first.
        /// </summary>
        public static IntPtr h1;
        /// <summary>
        /// Report categories enabled, as a sum of the DEF_REPORT_* bits chosen by SetDebug;
        /// inOpenCnc sets all four.
        /// </summary>
        private static UInt32 fReportMask;
        /// <summary>
        /// Last command that was logged. inTxCnc writes the TX line only for a command that differs
        /// from it, so a host repeating the same text does not fill the log.
        /// </summary>
        private static string OldComando;
        /// <summary>
        /// True from connect until the 0x10 reset command. While it is set, inTxCnc logs every new
        /// command and skips the emergency and ISO error checks, so CodeErrorStr stays "0".
        /// </summary>
        private static bool fStartUp;
        /// <summary>
        /// Cleared at the top of inTxCnc and set when an error is detected, so that the RX and
        /// STATUS lines of that call are written.
        /// </summary>
        private static bool fForceWrite;
        /// <summary>
        /// Set by G0G1 when an X or Y word is queued in work mode, and cleared by Z, W and G00.
        /// inTxCnc reads and clears it to route the move through the biarc fitter instead of the
        /// queue.
        /// </summary>
        private static bool fG01;
        /// <summary>
        /// Tells InterIso_gestioneAggiuntaPunto to seed an empty fitter with the last G0 point
        /// before the current one. It is set after the fitter flushes in inTxCnc and G0G1, after F
        /// changes and after G00 lines.
        /// </summary>
        private static bool fAddPoint;
        /// <summary>
        /// Tangential mode, toggled by G93 and G94. With it on and speed mode off, ListRemove
        /// floors or reduces feeds instead of replacing them with lastVel.
        /// </summary>
        private static bool fTangenzialitaOn;
        /// <summary>
        /// Last programmed X, Y, Z and W, rounded by TOPRECISION in G0G1; posX and posY are the
        /// points fed to the fitter.
        /// </summary>
        private static double posX;
        /// <summary>
        /// Previous fitter point or last G00 end. Its distance to the new point decides whether
        /// inTxCnc flushes the fitter and whether G0G1 gives a G00 an F word.
        /// </summary>
        private static double last_g0_posX;
        private static double posY;
        private static double last_g0_posY;
        private static double posZ;
        private static double posW;
        /// <summary>
        /// Modal G code (0 or 1) stored by G00 and G01 lines; lines with only axis or F words reuse
        /// it.
        /// </summary>
        private static Int64 lastCmd;
        /// <summary>
        /// Feed after G0G1's conversion (F / 1000, doubled, clamped). It drives the fitter
        /// velocity, the F words G0G1 writes and direct StartA moves. When ListRemove neither
        /// floors nor reduces a feed, it writes this value as the line's F.
        /// </summary>
        private static double lastVel;
        /// <summary>
        /// Override last sent by the &amp;30 command, in board ADC units; the next &amp;30 steps
        /// from this value.
        /// </summary>
        private static float lastOvr;
        private static float ovr;
        /// <summary>
        /// fTrajRun and tTrajRun time a job. '\n' stores the start tick; G67 O1 turns tTrajRun into
        /// the elapsed milliseconds and sets fTrajRunPrint, so the next STATUS line shows the time.
        /// </summary>
        public static bool fTrajRun;
        public static UInt32 tTrajRun;
        private static bool fTrajRunPrint;
        /// <summary>
        /// fWaitEnd marks a job waiting for the board to go idle after G67 O1. tWaitEnd holds the
        /// tick the wait (re)started and, once polling finds everything idle, the elapsed
        /// milliseconds. inOpenCnc also uses tWaitEnd as the start of its link wait.
        /// </summary>
        public static bool fWaitEnd;
        public static int tWaitEnd;
        private static bool fWaitEndPrint;
        /// <summary>
        /// Milliseconds a pending end wait lets pass before a poll starts checking buffers. G0G1
        /// and G67 O1 (after a started run) set it to tWaitCompareDato, and a finished wait resets
        /// it to 0.
        /// </summary>
        private static UInt32 tWaitCompare;
        /// <summary>
        /// When true, ParseCmd treats lines starting with X or Y as moves before any other check.
        /// Reset, G67 O1 and detected errors clear it.
        /// </summary>
        public static bool fFigura;
        /// <summary>
        /// Counter behind the N numbers in the debug report.
        /// </summary>
        private static int isoLineCnt;
        private static string dbgStr;
        private static bool fFirstSuspend;
        /// <summary>
        /// fInterpSuspended and countInterpSuspended track the interpreter held at job start. Lines
        /// passed on while it is held are counted, and it is released when the count reaches
        /// MAX_BUF_START.
        /// </summary>
        private static bool fInterpSuspended;
        private static int countInterpSuspended;

        #region classe manutentive
        /// <summary>
        /// Native calls into the board library. Apart from the global ones (GetVerDLL, ForceCom,
        /// AddComHandler, DelComHandler, ForceDevInterface), they take the handler from h1 as their
        /// first argument. Where an index names an axis, this code passes ASSEX to ASSEW. Memory
        /// offsets and sizes go through unchanged.
        /// </summary>
        [DllImport("inDLL.dll")]
        public static extern IntPtr GetVerDLL();
        [DllImport("inDLL.dll")]
        public static extern void ForceCom(Int16 com);
        /// <summary>
        /// The handler comes back through the out parameter; inOpenCnc receives h1 this way.
        /// </summary>
        [DllImport("inDLL.dll")]
        public static extern bool AddComHandler(TBoardType t, String idKey, out IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool DelComHandler(out IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool CheckComHandler(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool ChangeComHandler(IntPtr handler, Int16 com);
        [DllImport("inDLL.dll")]
        public static extern bool AddCallBackFunction(IntPtr handler, IntPtr funct);
        [DllImport("inDLL.dll")]
        public static extern bool DelCallBackFunction(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetDecimals(IntPtr handler, UInt16 decimals);
		[DllImport("inDLL.dll")]
		public static extern bool SetBlockedCmd(IntPtr handler, bool on);
		[DllImport("inDLL.dll")]
		public static extern bool GetBlockedCmd(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern IntPtr GetVerSoft(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern IntPtr GetVerKernel(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern IntPtr GetVerSysLib(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern IntPtr GetVerMotLib(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern IntPtr GetSerialNumber(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern IntPtr GetLinkParam(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern int GetLastErrorCode(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern void ResetLastErrorCode(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetStats(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetStats(IntPtr handler, out UInt32 cntTX, out UInt32 cntRX, out UInt32 cntTO, out UInt32 cntCRC);
        [DllImport("inDLL.dll")]
        public static extern bool GetEmergency(IntPtr handler);
        /// <summary>
        /// Returns one emergency bitmap and writes a second word through extended. inTxCnc logs
        /// both in hex and tests bit 31 of the returned word.
        /// </summary>
        [DllImport("inDLL.dll")]
        public static extern unsafe UInt32 GetEmergencyList(IntPtr handler, UInt32* extended);
        [DllImport("inDLL.dll")]
        public static extern bool SetBoardBooting(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetBoardVersion(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetBoardSerial(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetBoardLinked(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetBoardLinked(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetUtilityTest(IntPtr handler, Int16 op);
        [DllImport("inDLL.dll")]
        public static extern bool SetTest(IntPtr handler, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool GetTest(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetWork(IntPtr handler, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool GetWork(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetPVT(IntPtr handler, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool GetPVT(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetHwOverride(IntPtr handler, UInt16 i, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool GetHwOverride(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool SetOverrideValue(IntPtr handler, UInt16 i, UInt16 ovr);
        [DllImport("inDLL.dll")]
        public static extern UInt16 GetOverrideValue(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool PauseOverride(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool ResumeOverride(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool ResetTimersInterrupt(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 GetCurrentTimerInterrupt(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 GetMinTimerInterrupt(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 GetMaxTimerInterrupt(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetAEnableSignal(IntPtr handler, UInt16 i, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool GetAEnableSignal(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool SetADirectionSignal(IntPtr handler, UInt16 i, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool GetADirectionSignal(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool SetOutput(IntPtr handler, UInt16 n, bool st);
        [DllImport("inDLL.dll")]
        public static extern bool GetOutput(IntPtr handler, UInt16 n);
        [DllImport("inDLL.dll")]
        public static extern byte GetOutputByte(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool SetOutputMask(IntPtr handler, UInt16 i, bool nc);
        [DllImport("inDLL.dll")]
        public static extern bool GetOutputMask(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool GetInput(IntPtr handler, UInt16 n);
        [DllImport("inDLL.dll")]
        public static extern byte GetInputByte(IntPtr handler, UInt16 n);
        [DllImport("inDLL.dll")]
        public static extern bool SetInputMask(IntPtr handler, UInt16 i, bool nc);
        [DllImport("inDLL.dll")]
        public static extern bool GetInputMask(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool SetAFaultTrigger(IntPtr handler, UInt16 i, UInt16 type);
        [DllImport("inDLL.dll")]
        public static extern Int16 GetAFaultTrigger(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool GetAFault(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool ResetAFaultCounter(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern UInt16 GetAFaultCounter(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool SetATaccaTrigger(IntPtr handler, UInt16 i, UInt16 type);
        [DllImport("inDLL.dll")]
        public static extern Int16 GetATaccaTrigger(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool GetATacca(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool ResetATaccaCounter(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern UInt16 GetATaccaCounter(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool SetAuxDac(IntPtr handler, UInt16 i, int val);
        [DllImport("inDLL.dll")]
        public static extern bool SetAuxMod(IntPtr handler, IntPtr tab);
        [DllImport("inDLL.dll")]
        public static extern bool ResetAError(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool SetAEnable(IntPtr handler, UInt16 i, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool GetAEnable(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool PresetA(IntPtr handler, UInt16 i, float pos);
        [DllImport("inDLL.dll")]
        public static extern bool SetALink(IntPtr handler, UInt16 i, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool GetALink(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool SetACalibration(IntPtr handler, UInt16 i, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool GetACalibration(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool GetACalibrationRunning(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern Int16 GetACalibrationError(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool SetACalibrationParam(IntPtr handler, UInt16 i, short inp, short imsk, short tac, short tmsk);
        [DllImport("inDLL.dll")]
        public static extern bool StartJog(IntPtr handler, UInt16 i, UInt16 dir, float vel, float acc, float dec, float jerk);
        [DllImport("inDLL.dll")]
        public static extern bool StopJog(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool GetJog(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool StartA(IntPtr handler, UInt16 i, float pos, float vel, float acc, float dec, float jerk);
        [DllImport("inDLL.dll")]
        public static extern bool StopA(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool StopAE(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool StopAll(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SuspendInterp(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool ResumeInterp(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool ResetExecuted(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool ResetHold(IntPtr handler);
        /// <summary>
        /// Sends ISO text with its length in chars. ListRemove passes a command, possibly preceded
        /// by a G600 or G04 line, or a repositioning G00 on its own.
        /// </summary>
        [DllImport("inDLL.dll")]
        public static extern bool SetIso(IntPtr handler, String line, Int32 size);
        [DllImport("inDLL.dll")]
        public static extern bool SetIsoList(IntPtr handler, String filename);
        [DllImport("inDLL.dll")]
        public static extern bool ResetIsoList(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetIsoLoading(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern UInt32 GetIsoProgress(IntPtr handler);
        /// <summary>
        /// Queues one line in the board's ISO list; on failure without an error code,
        /// InterIso_inserisciComando falls back to the ISOFILE queue.
        /// </summary>
        [DllImport("inDLL.dll")]
        public static extern bool AddItemIsoList(IntPtr handler, String line, Int32 size);
        [DllImport("inDLL.dll")]
        public static extern bool SetTraj(IntPtr handler, IntPtr frame, Int32 size);
        [DllImport("inDLL.dll")]
        public static extern bool SetFrameList(IntPtr handler, IntPtr frame, Int32 nframes);
        [DllImport("inDLL.dll")]
        public static extern bool ResetFrameList(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetFrameLoading(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern UInt32 GetFrameProgress(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetSetup(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetSetup(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetSetupItem(IntPtr handler, Int32 offset, Int32 size);
        [DllImport("inDLL.dll")]
        public static extern bool GetSetupItem(IntPtr handler, Int32 offset, Int32 size);
        [DllImport("inDLL.dll")]
        public static extern bool SetParam(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetParam(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetParamItem(IntPtr handler, Int32 offset, Int32 size);
        [DllImport("inDLL.dll")]
        public static extern bool GetParamItem(IntPtr handler, Int32 offset, Int32 size);
        /// <summary>
        /// Data-memory access through a raw pointer: size bytes are moved at the given offset. The
        /// callers here use 4-byte ints or floats, or 40 bytes for a 20-char text.
        /// </summary>
        [DllImport("inDLL.dll")]
        public static extern unsafe bool SetDataMem(IntPtr handler, void *data, Int32 offset, Int32 size);
        [DllImport("inDLL.dll")]
        public static extern unsafe bool GetDataMem(IntPtr handler, void *data, Int32 offset, Int32 size);
        /// <summary>
        /// User-memory counterpart. ParseCmd byte-swaps ints with ReverseBytes before writing here
        /// and after reading.
        /// </summary>
        [DllImport("inDLL.dll")]
        public static extern unsafe bool SetDataUser(IntPtr handler, void *data, Int32 offset, Int32 size);
        [DllImport("inDLL.dll")]
        public static extern unsafe bool GetDataUser(IntPtr handler, void *data, Int32 offset, Int32 size);
        [DllImport("inDLL.dll")]
        public static extern bool GetARunning(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool GetAInPos(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool GetAInTol(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern float GetAPos(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern float GetAVel(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern float GetAAcc(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern float GetAErr(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern Int32 GetAOut(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern UInt16 GetAdc(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern Int32 GetAuxAdc(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern Int32 GetAuxDac(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern Int16 IsoBufferCount(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 IsoBufferMax(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 IsoBufferFree(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 ProgBufferCount(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 ProgBufferMax(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 ProgBufferFree(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 TrajBufferCount(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 TrajBufferMax(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 TrajBufferFree(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetInterpOn(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetInterpRun(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetInterpEnd(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetInterpEmpty(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetInterpHold(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetInterpUpDown(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool GetInterpBreakPoint(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 GetIsoErrorClass(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 GetIsoErrorCode(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern Int16 GetIsoErrorValue(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern UInt32 GetIsoErrorIsoLine(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool LoadSetupFile(IntPtr handler, String filename);
        [DllImport("inDLL.dll")]
        public static extern bool SaveSetupFile(IntPtr handler, String filename);
        [DllImport("inDLL.dll")]
        public static extern bool LoadParamFile(IntPtr handler, String filename);
        [DllImport("inDLL.dll")]
        public static extern bool SaveParamFile(IntPtr handler, String filename);
        [DllImport("inDLL.dll")]
        public static extern bool ReadInfo(IntPtr handler, double[] pos, byte[] inp, byte[] outp);
        [DllImport("inDLL.dll")]
        public static extern unsafe bool ReadInfoExtended(IntPtr handler, double *tcamp, TInfoAxisDataType *info, byte[] inp, byte[] outp, int[] dacext);
        /// <summary>
        /// ParseCmd passes nAxis -1 with a four-entry TInfoAxisDataType array pinned by fixed and
        /// reads entries ASSEX to ASSEW.
        /// </summary>
        [DllImport("inDLL.dll")]
        public static extern unsafe bool ReadInfoAxis(IntPtr handler, double *tcamp, TInfoAxisDataType *info, Int16 nAxis);
        /// <summary>
        /// Conversions between float and the board's integer form. Converted values are
        /// byte-swapped before they go into user memory.
        /// </summary>
        [DllImport("inDLL.dll")]
        public static extern int FloatToLong(IntPtr handler, float x);
        [DllImport("inDLL.dll")]
        public static extern float LongToFloat(IntPtr handler, int x);
        [DllImport("inDLL.dll")]
        public static extern int PercToDac(IntPtr handler, ushort i, float x);
        [DllImport("inDLL.dll")]
        public static extern float DacToPerc(IntPtr handler, ushort i, int x);
        //******************************
        [DllImport("inDLL.dll")]
        public static extern void SelectAxis(IntPtr handler, bool x, bool y, bool z, bool w);
        [DllImport("inDLL.dll")]
        public static extern void SetMotionSetup(IntPtr handler, Int16 nAxis, Int32 usecRate);
        [DllImport("inDLL.dll")]
        public static extern void SetMotionParam(IntPtr handler, double enc, double mm, double qtol, Int16 i);
        [DllImport("inDLL.dll")]
        public static extern void SetSplineParam(IntPtr handler, double minTime, Int16 minSeq, double reduceFact);
        [DllImport("inDLL.dll")]
        public static extern bool SetMoveListStart(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool SetMoveListEnd(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern void SetMoveMode(IntPtr handler, Int16 mode);
        [DllImport("inDLL.dll")]
        public static extern void SetMoveSpeed(IntPtr handler, double vel);
        [DllImport("inDLL.dll")]
        public static extern void SetMoveAccel(IntPtr handler, double acc);
        [DllImport("inDLL.dll")]
        public static extern bool MoveAxis(IntPtr handler, double pos, double vel, double acc, double jerk, Int16 i);
        [DllImport("inDLL.dll")]
        public static extern bool Move(IntPtr handler, double[] pos, double vel, double acc, Int16 nAxis);
        [DllImport("inDLL.dll")]
        public static extern bool Move1(IntPtr handler, double pos1);
        [DllImport("inDLL.dll")]
        public static extern bool Move2(IntPtr handler, double pos1, double pos2);
        [DllImport("inDLL.dll")]
        public static extern bool Move3(IntPtr handler, double pos1, double pos2, double pos3);
        [DllImport("inDLL.dll")]
        public static extern bool Move4(IntPtr handler, double pos1, double pos2, double pos3, double pos4);
        [DllImport("inDLL.dll")]
        public static extern bool MoveArc(IntPtr handler, double[] pos, double angle, double division, double vel, double acc, Int16 ix, Int16 iy, Int16 nAxis);
        [DllImport("inDLL.dll")]
        public static extern bool MoveXYandZ(IntPtr handler, double x, double y, double z, double vel, double acc);
        [DllImport("inDLL.dll")]
        public static extern bool MoveXYandW(IntPtr handler, double x, double y, double w, double vel, double acc);
        [DllImport("inDLL.dll")]
        public static extern bool MoveXYandZW(IntPtr handler, double x, double y, double z, double w, double vel, double acc);
        [DllImport("inDLL.dll")]
        public static extern bool AxisDone(IntPtr handler, Int16 i);
        [DllImport("inDLL.dll")]
        public static extern bool AllDone(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool TrajGetLastPos(IntPtr handler, double[] pos);
        [DllImport("inDLL.dll")]
        public static extern bool TrajGetLastInp(IntPtr handler, char[] inp);
        [DllImport("inDLL.dll")]
        public static extern bool TrajGetLastInpItem(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool TrajGetLastOut(IntPtr handler, char[] outp);
        [DllImport("inDLL.dll")]
        public static extern bool TrajGetLastOutItem(IntPtr handler, UInt16 i);
        [DllImport("inDLL.dll")]
        public static extern bool TrajGetLastInfo(IntPtr handler, double[] pos, char[] inp, char[] outp);
        [DllImport("inDLL.dll")]
        public static extern void TrajDisableHoldFrame(IntPtr handler, bool op);
        [DllImport("inDLL.dll")]
        public static extern void TrajStartDelay(IntPtr handler, bool op);
        [DllImport("inDLL.dll")]
        public static extern bool TrajSetEnd(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool TrajHold(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool TrajTime(IntPtr handler, UInt16 msec);
        [DllImport("inDLL.dll")]
        public static extern bool TrajInput(IntPtr handler, UInt16 i, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool TrajOutput(IntPtr handler, UInt16 i, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool TrajLoadTime(IntPtr handler, UInt16 msec);
        [DllImport("inDLL.dll")]
        public static extern bool TrajWaitTime(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool TrajSetEntity(IntPtr handler, uint entity);
        [DllImport("inDLL.dll")]
        public static extern uint TrajGetEntity(IntPtr handler);
        [DllImport("inDLL.dll")]
        public static extern bool TrajSetCyclePolling(IntPtr handler, uint cycle, IntPtr parm);
        [DllImport("inDLL.dll")]
        public static extern bool TrajSetCycleInterrupt(IntPtr handler, uint cycle, IntPtr parm);
        [DllImport("inDLL.dll")]
        public static extern bool DEBUG_SetCalibrationState(IntPtr handler, UInt16 i, bool on);
        [DllImport("inDLL.dll")]
        public static extern bool FormSetupParam(IntPtr handler, IntPtr MainApp, String nameSetup, String nameParam, bool nocheck, bool ftouch);
        [DllImport("inDLL.dll")]
        public static extern bool ForceDevInterface(TDevInterfaceType dev);
        [DllImport("inDLL.dll")]
        public static extern bool SelectZW(IntPtr handler, UInt16 i);
        /// <summary>
        /// Calls into the plug-in library. Arguments declared as pointers receive results, so
        /// callers pass the address of a local, as the '^' command does with PLCGetBit.
        /// </summary>
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe void GetVer(char* Ver);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetTastTab(IntPtr handler, Int16 i, Int16 dirOn, float velOn, Int16 dirOff, float velOff, Int16 nInp, Int16 nAxe);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool GetTastTab(IntPtr handler, Int16 i, Int16* dirOn, float* velOn, Int16* dirOff, float* velOff, Int16* nInp, Int16* nAxe);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetEmergencyMask(IntPtr handler, UInt32 mask);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool GetEmergencyMask(IntPtr handler, UInt32* mask);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool GetToolSync(IntPtr handler);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool GetTool(IntPtr handler, UInt32* tool);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetTool(IntPtr handler, UInt32 tool);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool GetOrigSync(IntPtr handler);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool GetOrig(IntPtr handler, UInt32* orig);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetOrig(IntPtr handler, UInt32 orig);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool GetPianoSync(IntPtr handler);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool GetPiano(IntPtr handler, Int16* piano);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool GetProbeZero(IntPtr handler, float* len);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool GetProbe(IntPtr handler, float* len);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool GetProbeSync(IntPtr handler);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetAxisPhy(IntPtr handler, String str);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetAxisInt(IntPtr handler, String str);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetAxisOffset(IntPtr handler, Int16 i, float offset);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool GetAxisOffset(IntPtr handler, Int16 i, float* offset);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool ResetUserMemory(IntPtr handler);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool ResetPLCMemory(IntPtr handler);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetVolantino(IntPtr handler, float Scale, Int16 nInp, Int16 nAxe, Int16 shift);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool ResetVolantino(IntPtr handler);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool MoveVolantino(IntPtr handler, Int32 colpi);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool PLCSetMem(IntPtr handler, Int32 mem, Int32 value);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool PLCGetMem(IntPtr handler, Int32 mem, Int32* value);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool PLCGetBit(IntPtr handler, Int32 mem, bool* state);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool PLCSetBit(IntPtr handler, Int32 mem);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool PLCResetBit(IntPtr handler, Int32 mem);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool PLCNotBit(IntPtr handler, Int32 mem);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool ResetIsoError(IntPtr handler);
        [DllImport("PlugIn_ISO.dll")]
        public static extern float GetFeed(IntPtr handler);
        [DllImport("PlugIn_ISO.dll")]
        public static extern float GetSpindle(IntPtr handler);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetSpindle(IntPtr handler, float perc);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetACalibrationStop(IntPtr handler, UInt16 i, Int16 fRampa);
        /// <summary>
        /// inOpenCnc sets this to 0.5 right after connecting.
        /// </summary>
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool SetOverrideScale(IntPtr handler, float scale);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool GetOverrideScale(IntPtr handler, float* scale);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool Simula_Inp(IntPtr handler, Int16 i, bool n);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool Simula_Adc(IntPtr handler, Int16 i, Int16 n);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool Simula_Tacca(IntPtr handler, Int16 i, bool on);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool Simula_Fault(IntPtr handler, Int16 i, bool on);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool SendDataUser(IntPtr handler, void* data, int offset, int size);
        [DllImport("PlugIn_ISO.dll")]
        public static extern unsafe bool RecvDataUser(IntPtr handler, void* data, int offset, int size);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool ReadIO(IntPtr handler, byte[] inp, byte[] outp, byte[] ncinp, byte[] ncoutp);
        [DllImport("PlugIn_ISO.dll")]
        public static extern bool GetFlagSync(IntPtr handler, UInt16 size);
        #endregion
        /// <summary>
        /// Makes the 0x01 status reply start with "?32" instead of "?00". Together with isoFile, it
        /// sends ListRemove output into fileisodst instead of to the board.
        /// </summary>
        public static bool inISO = false;

        public static string DllVer = "1.0.0.5";
        /// <summary>
        /// Both are set when inOpenCnc fails to connect; chiudi alone is also set when the link
        /// check fails.
        /// </summary>
        public static bool chiudi = false;
        public static bool esci = false;
        public static int cg2 = 0;
        /// <summary>
        /// Serve per capire se c'è stato un errore nel controllo
        /// </summary>
        public static string CodeErrorStr = "0";

        // informazioni utente    
        // costanti
        private static readonly bool DEF_OVRDLL = false;
        public static int ccc = 0;
        public static int ttt = 0;
        /// <summary>
        /// Acceleration waiting to be emitted by ListRemove as a G600 prefix; 0 means none is
        /// pending. It is capped at XYacc and zeroed when it equals lastAccSet, so an unchanged
        /// value is not sent twice.
        /// </summary>
        public static float fAccXY = 0;
        public static float lastAccSet = 0;
        /// <summary>
        /// Blocca la ripetizione di inOpenCnc
        /// </summary>
        public static bool GiaConnesso = false;

        /// <summary>
        /// Last queued line that ListRemove examined; an identical G01 right after it is dropped
        /// unsent.
        /// </summary>
        public static string lastISO = string.Empty;
        public static string ISOinAttesa = string.Empty;
        /// <summary>
        /// Counts inOpenCnc calls, including rejected ones.
        /// </summary>
        public static long contatt = 0;

        /// <summary>
        /// With inISO true, this sends ListRemove output to fileisodst; M45 clears it.
        /// </summary>
        public static bool isoFile = false;
        /// <summary>
        /// Set by M45 so that the end of the next job writes a factor of 1 to user word 12003,
        /// replacing the KVelG2G3 value that M44 wrote there.
        /// </summary>
        public static bool changeKvel = false;
        /// <summary>
        /// Set by M44 and cleared by M45. While it is set, ListRemove neither floors nor reduces
        /// feeds and writes lastVel as the F of G01, G02 and G03 lines.
        /// </summary>
        public static bool fSpeedMode = false;
        public static System.Diagnostics.Stopwatch logTime = new System.Diagnostics.Stopwatch();
        public static System.Diagnostics.Stopwatch logTimeStop = new System.Diagnostics.Stopwatch();
        /// <summary>
        /// Outgoing ISO text collected when inISO and isoFile are both true; one entry can hold a
        /// prefix line and the command together.
        /// </summary>
        public static List<string> fileisodst = new List<string>();
        /// <summary>
        /// Number of decimals. It is sent to the board by SetDecimals, used to build fDEC and used
        /// by TOPRECISION to index powerConst, so it must stay between 0 and 3. At connect it falls
        /// back to 3 when the key does not parse.
        /// </summary>
        public static UInt16 PRECISION = 2;
        /// <summary>
        /// Numeric format with PRECISION decimals, e.g. "F3", used for most coordinates and feeds
        /// that ParseCmd and G0G1 print.
        /// </summary>
        public static string fDEC = "";
        /// <summary>
        /// VMax per axis from the parameter INI; G0G1 clamps lastVel to entries 0 and 1 (X and Y).
        /// </summary>
        private static UInt32[] Vmax = new UInt32[4];
        private static Double[] Qzero = new Double[4];
        /// <summary>
        /// Override ADC range. Only index 0 is filled, and OvrConvertion maps between it and
        /// -100..100.
        /// </summary>
        private static UInt16[] OvrAdcMin = new UInt16[2];
        private static UInt16[] OvrAdcMax = new UInt16[2];
        private static string[] mCommand = new string[20];
        private static int multicommand = 0;

        /// <summary>
        /// A numeric run longer than this many chars makes the ip_ConvRigaASCII parsers return 0.
        /// </summary>
        private static readonly ushort IP_MAX_STR_ISO = 51;
        /// <summary>
        /// Input whose state forms the first byte of the "%81 Q217" reply.
        /// </summary>
        private static readonly UInt16 I_KEY_START = 22;
        /// <summary>
        /// Output number behind M13 and M14. They become "G68 F4" and "G67 F4", the same lines that
        /// G68 P3 and G67 P3 produce in work mode.
        /// </summary>
        private static readonly UInt16 O_DISCESA_LENTA = 3;
        /// <summary>
        /// Axis indices for the native calls and for the Vmax, Qzero and lastAcc arrays.
        /// </summary>
        private static readonly UInt16 ASSEX = 0;
        private static readonly UInt16 ASSEY = 1;
        private static readonly UInt16 ASSEZ = 2;
        private static readonly UInt16 ASSEW = 3;
        /// <summary>
        /// Report category bits combined in fReportMask.
        /// </summary>
        private static readonly UInt32 DEF_REPORT_CMD = 1;
        private static readonly UInt32 DEF_REPORT_OUT = 2;
        private static readonly UInt32 DEF_REPORT_INP = 4;
        private static readonly UInt32 DEF_REPORT_DBG = 8;
        /// <summary>
        /// Direction flags for OvrConvertion: true maps a host percentage to board units, false
        /// does the reverse.
        /// </summary>
        private static readonly bool SELNOVEL2IN = true;
        private static readonly bool IN2SELNOVEL = false;

        /// <summary>
        /// Copied from m_attesaISO at connect. Above 1, it holds the interpreter at job start until
        /// that many lines have been passed on.
        /// </summary>
        public static UInt32 MAX_BUF_START = 0;
        /// <summary>
        /// Selected head: 0 drives Z, 1 drives W under the host's Z words, 0xFF drives neither.
        /// M38, M39 and M40 set it, and inOpenCnc starts it at 0.
        /// </summary>
        public static byte fTesta = 255;
        /// <summary>
        /// When 1, ListRemove applies offset correction even with both offsets at 0.
        /// </summary>
        public static byte fUte45 = 0;
        public static float OffsetL = 0;
        public static float OffsetT = 0;
        /// <summary>
        /// Speed factor that M44 writes to user word 12003; read from the INI at connect, default
        /// 10.
        /// </summary>
        public static float KVelG2G3 = 10;

        /// <summary>
        /// Last result of SelectZW.
        /// </summary>
        private static bool er = false;

        /// <summary>
        /// Scale factors for TOPRECISION, indexed by PRECISION.
        /// </summary>
        private static Int16[] powerConst = new Int16[] { 1, 10, 100, 1000 };

        // variabili locali
        private static int Livello = 0;
        /// <summary>
        /// Firmware thresholds. inOpenCnc adds two entries on each successful connect and derives
        /// Livello from them, and Livello gates M42 and M43.
        /// </summary>
        private static LivelliFW FirmWareLevel = new LivelliFW();
        /// <summary>
        /// controlla se è possibile inserire un frame errato, se la flag è spenta viene ignorato
        /// </summary>
        static bool fManuale = false;

        // variabili per aumentare o diminuire la velocità in punti ravvicinati
        static float[] lastAcc = new float[4];
        static double dista_old = 0;
        /// <summary>
        /// Value given to tWaitCompare after a G0G1 send and at G67 O1 after a started run.
        /// </summary>
        private static UInt32 tWaitCompareDato = 10;

        // inizio parametri variabili per il biarco
        private static double m_dErroreDistanza = 0.05;
        /// <summary>
        /// Tuning for the biarc fitter and ListRemove. inOpenCnc reloads each value from the biarc
        /// INI and falls back to a fixed default when a key is missing or not numeric.
        /// </summary>
        private static double m_dSogliaLungMin = 0.01;
        private static Int32 m_nDimVision = 4;
        private static Int32 m_nDimBuffer = 1000;
        public static double m_dSogliaG1 = 10;
        public static double m_dSogliaG1Box = 3;
        public static double m_dSogliaG1Norm = 10;
        private static double m_RaggioMin = 3;
        private static double m_RaggioMaxCorre = 60;
        private static double m_RaggioMax = 1000;
        /// <summary>
        /// Feed floor in ListRemove: tangential lines get at least this F, and reduced lines at
        /// least a tenth of it.
        /// </summary>
        private static double m_FeedMin = 0.5;
        private static double m_G1Limit = 100;
        private static double m_RaggioMinLimite = 1;
        private static double m_dRapp = 20;
        public static double m_Angolo = 30;
        private static double m_AngoloMin = 5;
        /// <summary>
        /// Read from the "Attesa Istruzioni" key at connect and copied into MAX_BUF_START.
        /// </summary>
        private static UInt32 m_attesaISO = 0;
        /// <summary>
        /// Largest divisors for feed (m_FeedRed) and acceleration (m_AccRed) on small-radius arcs;
        /// a value of 1 or less switches the reduction off.
        /// </summary>
        private static double m_FeedRed = 1;
        private static double m_AccRed = 1;
        // fine parametri variabili per il biarco

        public static string[] fisosrc = new string[1000000];
        public static string isosrc = @"C:\Selnovel\VStudio\TEMP.ISO";
        /// <summary>
        /// FIFO of ISO lines waiting for room in the board buffer. InterIso_spedisciComando
        /// appends, ListRemove sends and removes the head, and reset, connect, close and a failed
        /// send clear it.
        /// </summary>
        public static List<string> ListCmd = new List<string>();
        public static string CmdNoG = string.Empty;
        public static int countNoG = 0;
        /// <summary>
        /// Last line written by ReportAdd to any report; an identical next line is dropped.
        /// </summary>
        public static string StrOldDeb = string.Empty;


        /// <summary>
        /// Swaps the two bytes of a 16-bit value through the overlapping InvW fields, e.g. 0x1234
        /// becomes 0x3412. ParseCmd uses it for the Int16 thickness words.
        /// </summary>
        public static short ReverseBytes(short buff)
        {        	
        	InvW A = new InvW();
        	InvW B = new InvW();
        	
        	A.tmp = buff;
            B.b1 = A.b2;
            B.b2 = A.b1;
                                       
            return B.tmp;
        }
        
        /// <summary>
        /// Reverses all four bytes through InvDW, e.g. 0x11223344 becomes 0x44332211; applying it
        /// twice gives the value back. Ints sent to or read from board user memory pass through it.
        /// </summary>
        public static int ReverseBytes(int buff)
        {
        	InvDW A = new InvDW();
        	InvDW B = new InvDW();
        	
        	A.tmp = buff;
            B.b4 = A.b1;
            B.b3 = A.b2;
            B.b2 = A.b3;
            B.b1 = A.b4;
                        
            return B.tmp;
        }
        
        /// <summary>
        /// Tronca il valore della variabile float in base al numero di decimali (3 viene considerato)
        /// </summary>
        /// <param name="v"></param>
        /// <returns></returns>
        public static double TOPRECISION(float v) { return ((double)((Int64)((v) * powerConst[PRECISION] + ((v) < 0 ? (-0.5f) : 0.5f)))) / powerConst[PRECISION]; }

        /// <summary>
        /// Returns the summary built at connect, or a fixed error text while no handler is open.
        /// </summary>
        static public string GetVer()
        {
            if (h1 != IntPtr.Zero)
            {
                return Versioni;
            }
            else
            {
                return "Wrong Board Handler !";
            }
        }

        /// <summary>
        /// Creates the setup and parameter files from the board when they are missing, and opens
        /// the board's setup dialog on them. It then rereads PRECISION, VMax, QZero and the
        /// override range from the INI readers and gives the fitter the current feed and the X, Y
        /// and Z accelerations again. It does nothing when not connected.
        /// </summary>
        unsafe public static void DataForm()
        {
            if (h1 != IntPtr.Zero)
            {
                // motherboard
                if (!File.Exists(cfgFile))
                {
                    // Missing files are saved from the board first, so that FormSetupParam has
                    // files to open.
                    SaveSetupFile(h1, cfgFile);
                }
                if (!File.Exists(parFile))
                {
                    SaveParamFile(h1, parFile);
                }

                FormSetupParam(h1, IntPtr.Zero, cfgFile, parFile, false, false);

                // setto variabili
                PRECISION = UInt16.Parse(pINI_CONFIG.ReadKey("GENERALI", "Decimals"));

                // These are the values inOpenCnc reads, plus QZero, which is read only here.
                Vmax[ASSEX] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A1", "VMax"));
                Vmax[ASSEY] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A2", "VMax"));
                Vmax[ASSEZ] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A3", "VMax"));
                Vmax[ASSEW] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A4", "VMax"));

                Qzero[ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "QZero"));
                Qzero[ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "QZero"));
                Qzero[ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "QZero"));
                Qzero[ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "QZero"));

                OvrAdcMin[0] = UInt16.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMin0"));
                OvrAdcMax[0] = UInt16.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMax0"));

                InterIso.BIARC_SetVeloc(lastVel);
                InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc")), ASSEX);
                InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A2", "Acc")), ASSEY);
                InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A3", "Acc")), ASSEZ);

                // Rebuilt because PRECISION may have changed above.
                fDEC = "F" + PRECISION.ToString("0");
            }
        }

        /// <summary>
        /// Loads the fixed-name .CFG and .DAT files under path, saves to cfgFile and parFile, and
        /// then calls SetSetup and SetParam, in that order. It does nothing when h1 is zero.
        /// </summary>
        unsafe public static void DataSend(String path)
        {
            if (h1 != IntPtr.Zero)
            {
                string fCfgFile = path + @"\T1110.CFG";
                string fParFile = path + @"\T1110.DAT";

                // invio dati
                LoadSetupFile(h1, fCfgFile);
                LoadParamFile(h1, fParFile);
                SaveSetupFile(h1, cfgFile);
                SaveParamFile(h1, parFile);
                SetSetup(h1);
                SetParam(h1);
            }
        }

        /// <summary>
        /// Makes sure the .CFG and .DAT files exist under path, first by saving from the board and
        /// then by copying the copies in APPLICATIONDIR. It then calls GetSetup and GetParam and
        /// saves both files again. inOpenCnc calls it with APPLICATIONDIR before reading the INI
        /// keys.
        /// </summary>
        public static void DataReceve(String path)
        {
            if (h1 != IntPtr.Zero)
            {

                // ricezione dati
                string fCfgFile = path + @"\T1110.CFG";
                string fParFile = path + @"\T1110.DAT";

                if (!File.Exists(fCfgFile))
                {
                    SaveSetupFile(h1, fCfgFile);

                }
                if (!File.Exists(fParFile))
                {
                    SaveParamFile(h1, fParFile);
                }

                // Only when saving from the board produced nothing is a file copied from
                // APPLICATIONDIR.
                if (!File.Exists(fCfgFile))
                {
                    File.Copy(APPLICATIONDIR + @"\T1110.CFG", fCfgFile);
                }
                if (!File.Exists(fParFile))
                {
                    File.Copy(APPLICATIONDIR + @"\T1110.DAT", fParFile);
                }
                // The final save happens after GetSetup and GetParam, so the files reflect what
                // was just read.
                GetSetup(h1);
                GetParam(h1);
                SaveSetupFile(h1, fCfgFile);
                SaveParamFile(h1, fParFile);
            }
        }

        /// <summary>
        /// Removes the .CFG and .DAT pair under path when present; inCloseCnc calls it on
        /// APPLICATIONDIR.
        /// </summary>
        public static void DeleteData(String path)
        {
            string fCfgFile = path + @"\T1110.CFG";
            string fParFile = path + @"\T1110.DAT";

            if (File.Exists(fCfgFile))
            {
                File.Delete(fCfgFile);
            }
            if (File.Exists(fParFile))
            {
                File.Delete(fParFile);
            }
        }

        /// <summary>
        /// Restituisce il punto centrale dell'arco partendo dal raggio dell'arco ed i punti di inizio e fine in formato X100 ed Y100
        /// </summary>
        /// <param name="rag">Raggio dell'arco</param>
        /// <param name="xi">Coordinata X punto di inizio arco</param>
        /// <param name="xf">Coordinata X punto di fine arco</param>
        /// <param name="yi">Coordinata Y punto di inizio arco</param>
        /// <param name="yf">Coordinata Y punto di fine arco</param>
        /// <param name="con">0 = Antiorario</param>
        /// <returns>Restituisce nella variabile X il valore della coordinata X e nella variabile Y quello della coordinata Y</returns>
        public static Point Centro_Raggio(double rag, double xi, double xf, double yi, double yf, Int16 con)
        {
            // Returns the arc centre in hundredths truncated to int (X and Y times 100), or (0,0)
            // when start and end coincide.
            double x, y;
            Point ret = new Point();

            y = yi;
            double yf1 = yf;
            ret.X = 0;
            ret.Y = 0;
            double a = xf - xi;
            double b = yf1 - y;

            // d is half the chord length.
            double d = Math.Sqrt(a * a + b * b) / 2.0; //distanza tra i due punti
            // A radius shorter than half the chord is stretched to plus or minus d, which puts the
            // centre on the chord midpoint.
            if (rag < d && rag > -d) { rag = rag / Math.Abs(rag) * d; }
            if ((x = rag) < 0) { x = -x; }
            if (x >= d && d > 0) //controllo errori di immisione
            {
                // eps is the chord heading. s projects the chord onto itself, so it equals half
                // the chord again, and seno is the distance from the chord midpoint to the centre.
                double eps = Math.Atan2(b, a);
                double s = (a * Math.Cos(eps) + b * Math.Sin(eps)) / 2;

                double seno = Math.Sqrt(rag * rag - s * s);
                double m;
                // m picks the side of the chord: it is the sign of the radius, flipped when con is
                // not 0.
                if (con == 0) { m = rag / Math.Abs(rag); } else { m = -rag / Math.Abs(rag); }
                // Example: start (0,0), end (10,0), rag 10, con 0 gives d = 5, eps = 0, s = 5,
                // seno = 8.660 and m = 1, so the result is (500, 866); with con 1 it is (500,
                // -866). With rag 3 the radius is stretched to 5, seno is 0 and the result is
                // (500, 0).
                x = s * Math.Cos(eps) - m * seno * Math.Sin(eps) + xi; ret.X = (int)(x * 100);
                x = m * seno * Math.Cos(eps) + s * Math.Sin(eps) + y; ret.Y = (int)(x * 100);
            }

            return ret;
        }

        /// <summary>
        /// Eight doubles per axis, in declaration order, filled by ReadInfoAxis. The 0x17 command
        /// reports pos and 0x1C reports post for each of the four axes.
        /// </summary>
        public struct TInfoAxisDataType
        {
            public double pos, vel, acc, post, velt, acct, err, outp;
        }        

        /// <summary>
        /// Board kinds for AddComHandler. Members take their position as value, BOARDTYPE_NONE
        /// being 0, so reordering them changes what the native side receives.
        /// </summary>
        public enum TBoardType
        {
            BOARDTYPE_NONE,
            BOARDTYPE_T1100_4,
            BOARDTYPE_T1100_2,
            BOARDTYPE_T1110,
            BOARDTYPE_A1060,
            BOARDTYPE_A1090,
            BOARDTYPE_A1001,
            BOARDTYPE_END
        }

        /// <summary>
        /// Interface kinds for ForceDevInterface, valued by position like TBoardType.
        /// </summary>
        public enum TDevInterfaceType
        {
            DEVINTTYPE_NONE,
            DEVINTTYPE_COMPORT,
            DEVINTTYPE_USB,
            DEVINTTYPE_END
        }

        /// <summary>
        /// Explicit layout puts the int and its four bytes at the same addresses. b4 is the byte at
        /// offset 0, so copying b1..b4 crosswise between two instances reverses the byte order.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        struct InvDW
        {
            [FieldOffset(0)]
            public int tmp;
            [FieldOffset(0)]
            public byte b4;
            [FieldOffset(1)]
            public byte b3;
            [FieldOffset(2)]
            public byte b2;
            [FieldOffset(3)]
            public byte b1;
        }

        /// <summary>
        /// Two-byte version of InvDW: b2 sits at offset 0 and b1 at offset 1 of the short.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        struct InvW
        {
            [FieldOffset(0)]
            public short tmp;
            [FieldOffset(0)]
            public byte b2;
            [FieldOffset(1)]
            public byte b1;
        }

        /// <summary>
        /// Ordered list of firmware version thresholds, each stored as three numeric strings.
        /// </summary>
        class LivelliFW
        {
            struct INDICI
            {
                public string Max;
                public string Med;
                public string Min;
            }
            List<INDICI> lv = new List<INDICI>();

            public LivelliFW() { }

            /// <summary>
            /// Appends a threshold; order matters because GetLivello returns an index.
            /// </summary>
            public void Add(string vMax, string vMed, string vMin)
            {
                INDICI tmp;
                tmp.Max = vMax;
                tmp.Med = vMed;
                tmp.Min = vMin;
                lv.Add(tmp);
            }

            /// <summary>
            /// Returns the index of the last threshold whose three parts are each at most the
            /// matching part of the given version, or -1 if none is. Parts are compared separately
            /// as ints, not as one number. With entries 04.03.001 and 04.03.004, version 04.03.002
            /// gives 0, 04.03.005 gives 1, and 05.01.010 gives -1 because 3 &gt; 1. Non-numeric
            /// parts throw.
            /// </summary>
            public int GetLivello(string vMax, string vMed, string vMin)
            {
                int r = -1;
                int f = 0;
                for (int i = 0; i < lv.Count; i++)
                {
                    // Each pass searches from just after the last match, so after Count passes r
                    // is the highest matching index.
                    f = lv.FindIndex(r + 1, ii => int.Parse(ii.Max) <= int.Parse(vMax) && int.Parse(ii.Med) <= int.Parse(vMed) && int.Parse(ii.Min) <= int.Parse(vMin));
                    if (f > -1) r = f;
                }
                return r;
            }
        }

        #region Funzioni
        /// <summary>
        /// Imposta la maschera dei report
        /// </summary>
        /// <returns></returns>
        public static uint SetDebug(int settings)
        {
            // Maps a setting to a report mask: 101 enables commands only and each step up adds one
            // category, so 103 gives 1 | 2 | 4 = 7 and 104 gives all four. Any other value turns
            // reporting off. The chosen mask is returned.
            switch (settings)
            {
                case 101: fReportMask = DEF_REPORT_CMD; break;
                case 102: fReportMask = DEF_REPORT_CMD | DEF_REPORT_OUT; break;
                case 103: fReportMask = DEF_REPORT_CMD | DEF_REPORT_OUT | DEF_REPORT_INP; break;
                case 104: fReportMask = DEF_REPORT_CMD | DEF_REPORT_OUT | DEF_REPORT_INP | DEF_REPORT_DBG; break;
                default: fReportMask = 0; break;
            }
            return fReportMask;
        }

        /// <summary>
        /// Option 1 switches hardware override 0 off and any other value switches it on. Returns 0,
        /// or -1 when not connected.
        /// </summary>
        public static int SetOptions(int options)
        {
            if (h1 != IntPtr.Zero)
            {
                switch (options)
                {
                    case 1: SetHwOverride(h1, 0, false); break;
                    default: SetHwOverride(h1, 0, true); break;
                }

                return 0;
            }
            else
            {
                return -1;
            }
        }

        /// <summary>
        /// Recursively mirrors spath into dpath, creating folders and overwriting files with the
        /// same name; files that exist only in dpath are left.
        /// </summary>
        public static void copyFile(String spath, String dpath)
        {
            Directory.CreateDirectory(dpath);

            FileInfo[] f;
            DirectoryInfo[] d;

            DirectoryInfo di = new DirectoryInfo(spath);
            d = di.GetDirectories();
            for (int ii = 0; ii < d.Length; ii++)
            {
                copyFile(spath + @"\" + d[ii], dpath + @"\" + d[ii]);
            }

            f = di.GetFiles();
            for (int ii = 0; ii < f.Length; ii++)
            {
                File.Copy(spath + @"\" + f[ii], dpath + @"\" + f[ii], true);
            }
        }

        /// <summary>
        /// INIZIO
        /// </summary>
        /// <param name="Com"></param>
        /// <param name="CncType"></param>
        /// <param name="mode"></param>
        /// <param name="Debug1"></param>
        /// <returns></returns>
        public static unsafe int inOpenCnc(int Com, int CncType, int mode, int Debug1)
        {
            // Returns -2 without any change if a connection is already marked open, and -1
            // (setting chiudi and esci) unless CncType is 100. Otherwise inCloseCnc first clears
            // any leftover handler, fitter state and report writers.
            contatt++;
            if (GiaConnesso)
            {
                return -2;
            }
            if (CncType != 100)
            {
                chiudi = true;
                esci = true;
                return -1;
            }
            inCloseCnc();

            try
            {
                // The previous session's reports are kept one level deep: the old _bak copy is
                // deleted, the current folder is copied over it, and the folder is recreated if
                // absent. Errors here only show a message box, and connecting goes on.
                if (Directory.Exists(REPORTDIR + "_bak"))
                {
                    Directory.Delete(REPORTDIR + "_bak", true);
                }
                if (Directory.Exists(REPORTDIR))
                {
                    copyFile(REPORTDIR, REPORTDIR + "_bak");
                }
                if (!Directory.Exists(REPORTDIR))
                {
                    Directory.CreateDirectory(REPORTDIR);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }

            // Reports are opened in overwrite mode, so each session starts with empty logs after
            // the backup above. The ReportCmd calls made by inCloseCnc just before had no open
            // writer and were dropped.
            ReportOpenCmd(false);
            ReportOpenInp(false);
            ReportOpenOut(false);
            ReportOpenDbg(false);

            GiaConnesso = true;
            // The host number is increased by one before ForceCom receives it. An exception from
            // the native call, such as a missing DLL, returns -3.
            Com++;

            ListCmd.Clear();

            ReportCmd("OpenCNC...Inizio", true);



            try
            {
                ForceCom((Int16)Com);
            }
            catch (Exception ex)
            {
                string str1;
                str1 = ex.ToString();
                chiudi = true;
                esci = true;
                return -3;
            }

            // Failure here returns 1 with chiudi and esci set.
            if (!AddComHandler(TBoardType.BOARDTYPE_T1110, "T1110", out h1))
            {
                ReportCmd("OpenCNC...Add handler ERROR", true);
                chiudi = true;
                esci = true;

                return 1;
            }

            // SetStats starts the link counters. The loop then polls GetStats for up to 5000 ms
            // until at least two frames have gone out and two have come back. The link is accepted
            // only if that happened and CheckComHandler agrees.
            SetStats(h1);

            UInt32 cntTX = 0, cntRX = 0, cntTO = 0, cntCRC = 0;
            GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();
            ReportCmd(dbgStr, true);

            // aspetto stabilizzazione connessione
            tWaitEnd = Environment.TickCount;
            do
            {
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            } while ((Environment.TickCount - tWaitEnd < 5000) && ((cntTX < 2) || (cntRX < 2)));

            if (CheckComHandler(h1) && (cntTX >= 2) && (cntRX >= 2))
            {
                dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();

                // variabili per il biarco
                try
                {
                    // Each value falls back to its default when the key is missing or not numeric
                    // (SogliaG1Box falls back to 1.2). An exception from a read skips the
                    // remaining keys, which keep their current values.
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "ErroreDistanza"), out m_dErroreDistanza))
                        m_dErroreDistanza = 0.05;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "SogliaLungMin"), out m_dSogliaLungMin))
                        m_dSogliaLungMin = 0.01;
                    if (!Int32.TryParse(pINI_BIARC.ReadKey("BIARCO", "DimVision"), out m_nDimVision))
                        m_nDimVision = 4;
                    if (!Int32.TryParse(pINI_BIARC.ReadKey("BIARCO", "DimBuffer"), out m_nDimBuffer))
                        m_nDimBuffer = 1000;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "SogliaG1"), out m_dSogliaG1Norm))
                        m_dSogliaG1Norm = 10;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "SogliaG1Box"), out m_dSogliaG1Box))
                        m_dSogliaG1Box = 1.2;
                    //
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "CoefficienteAcc"), out m_dRapp))
                        m_dRapp = 20;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "AngoloMax"), out m_Angolo))
                        m_Angolo = 30;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "AngoloMin"), out m_AngoloMin))
                        m_AngoloMin = 5;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "FeedRed"), out m_FeedRed))
                        m_FeedRed = 1;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "AccRed"), out m_AccRed))
                        m_AccRed = 1;
                    //
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "RaggioMin"), out m_RaggioMin))
                        m_RaggioMin = 3;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "RaggioMaxCorre"), out m_RaggioMaxCorre))
                        m_RaggioMaxCorre = 60;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "RaggioMinLimite"), out m_RaggioMinLimite))
                        m_RaggioMinLimite = 1;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "RaggioMax"), out m_RaggioMax))
                        m_RaggioMax = 1000;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "LimiteFeedMin"), out m_FeedMin))
                        m_FeedMin = 0.5;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "LimiteG1acc"), out m_G1Limit))
                        m_G1Limit = 100;
                    // attesa
                    if (!UInt32.TryParse(pINI_BIARC.ReadKey("ISO", "Attesa Istruzioni"), out m_attesaISO))
                        m_attesaISO = 0;
                    // KVelG2G3
                    if (!float.TryParse(pINI_BIARC.ReadKey("ISO", "KVelG2G3"), out KVelG2G3))
                        KVelG2G3 = 10;
                    // OffsetL OffsetT
                    if (!float.TryParse(pINI_BIARC.ReadKey("LAMA", "OffsetL"), out OffsetL))
                        OffsetL = 0;
                    if (!float.TryParse(pINI_BIARC.ReadKey("LAMA", "OffsetT"), out OffsetT))
                        OffsetT = 0;



                    m_dSogliaG1 = m_dSogliaG1Norm;
                }
                catch { }

                // A value above 1 makes '\n' hold the interpreter until that many lines have been
                // passed on; see InterIso_spedisciComando.
                MAX_BUF_START = m_attesaISO;

                SetPVT(h1, false);
                TrajStartDelay(h1, true);
                GetBoardVersion(h1);
                GetBoardSerial(h1);
                // Reads 40 bytes, i.e. 20 UTF-16 chars, from board data memory and keeps the text
                // up to the first NUL. "&20 Q300" writes the same area and "%81 Q300" reads it.
                char[] sv = new char[20];
                int a = 0x1130;
                string strVDati = "";
                fixed (char* pD = sv)
                {
                    if (GetDataMem(h1, pD, a, 40))
                    {
                        StringBuilder ss = new StringBuilder();
                        for (int i = 0; i < 20; i++)
                        {
                            if (sv[i] == '\0')
                                break;
                            ss.Append(sv[i]);
                        }
                        strVDati = ss.ToString();
                    }
                }

                Versioni =
                    "\ndorvoNix\t: " + DllVer +
                "\nV_ServerLib\t: " + Assembly.GetExecutingAssembly().GetName().Version.ToString() +
                "\ninDLL\t: " + Marshal.PtrToStringAnsi(GetVerDLL()) +
                            "\nPlugIn_BIARC\t: " + Marshal.PtrToStringAnsi(InterIso.BIARC_GetVer()) +
                            "\nFirmware\t: " + Marshal.PtrToStringAnsi(GetVerSoft(h1)) +
                            "\nKernel\t: " + Marshal.PtrToStringAnsi(GetVerKernel(h1)) +
                            "\nSystem\t: " + Marshal.PtrToStringAnsi(GetVerSysLib(h1)) +
                            "\nMotion\t: " + Marshal.PtrToStringAnsi(GetVerMotLib(h1)) +
                            "\nSerial\t: " + Marshal.PtrToStringAnsi(GetSerialNumber(h1)) +
                            "\nDati\t: " + strVDati;

                // The firmware string must have three dot-separated numeric parts. With fewer
                // parts, or non-numeric ones, the catch sets Livello to 0. Example: 04.03.002
                // gives 0, so M42 and M43 are dropped; 04.03.004 gives 1.
                FirmWareVer = Marshal.PtrToStringAnsi(GetVerSoft(h1));
                FirmWareLevel.Add("04", "03", "001");
                FirmWareLevel.Add("04", "03", "004"); //uso array per eventuale futura estensione
                try
                {
                    Livello = FirmWareLevel.GetLivello(FirmWareVer.Split('.')[0], FirmWareVer.Split('.')[1], FirmWareVer.Split('.')[2]);
                }
                catch { Livello = 0; }
                ReportCmd("OpenCNC...Livello:" + Livello.ToString(), true);

                // Pulls setup and parameters into the APPLICATIONDIR files before the INI keys
                // below are read.
                DataReceve(APPLICATIONDIR);

                // PRECISION must stay within 0 to 3 because TOPRECISION indexes powerConst with
                // it.
                if (!UInt16.TryParse(pINI_CONFIG.ReadKey("GENERALI", "Decimals"), out PRECISION))
                {
                    PRECISION = 3;
                }
                // These use Parse, so a non-numeric value throws out of inOpenCnc after the link
                // is already up.
                Vmax[ASSEX] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A1", "VMax"));
                Vmax[ASSEY] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A2", "VMax"));
                Vmax[ASSEZ] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A3", "VMax"));
                Vmax[ASSEW] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A4", "VMax"));
                OvrAdcMin[0] = UInt16.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMin0"));
                OvrAdcMax[0] = UInt16.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMax0"));

                mmZ = float.Parse(pINI_PARAM.ReadKey("PARAM A3", "Sviluppo"));
                lastVel = 0;

                XYacc = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc"));

                // The fitter is initialised with the tuning just read and the current decimals,
                // with velocity 0 until the first F word arrives.
                InterIso.BIARC_Init(m_dErroreDistanza, m_dSogliaLungMin, m_dSogliaG1Norm, m_nDimVision, m_nDimBuffer, PRECISION);
                InterIso.BIARC_SetAngle(m_AngoloMin);
                InterIso.BIARC_SetVeloc(lastVel);
                InterIso.BIARC_SetAccel(Convert.ToDouble(pINI_PARAM.ReadKey("PARAM A1", "Acc")), ASSEX);
                InterIso.BIARC_SetAccel(Convert.ToDouble(pINI_PARAM.ReadKey("PARAM A2", "Acc")), ASSEY);
                InterIso.BIARC_SetAccel(Convert.ToDouble(pINI_PARAM.ReadKey("PARAM A3", "Acc")), ASSEZ);

                fDEC = "F" + PRECISION.ToString("0");

                // Decimals go to the board, head Z is selected (fTesta 0), and both axis orders
                // are set to XYZW.
                SetDecimals(h1, PRECISION);
                SetOverrideScale(h1, 0.5f);
                fTesta = 0;
                er = SelectZW(h1, ASSEZ);
                SetAxisPhy(h1, "XYZW");
                SetAxisInt(h1, "XYZW");

                // Start-up mode lasts until the host sends 0x10 and suppresses error reporting in
                // inTxCnc.
                fStartUp = true;
                // The OVRHW.TXT marker enables hardware override 0 through SetOptions(2); without
                // it, SetOptions(1) disables it.
                if (File.Exists(APPLICATIONDIR + @"\OVRHW.TXT"))
                {
                    SetOptions(2);
                }
                else
                {
                    SetOptions(1);
                }
                {
                    // Clears the 4-byte user words at 90000 and 80000; the 0x0C command clears
                    // 80000 again.
                    int aaa = 0; SetDataUser(h1, &aaa, 90000, 4);
                    SetDataUser(h1, &aaa, 80000, 4);  
                }

                SetDebug(104);

                // These files are only ever appended to, so they are removed here to start the
                // session empty.
                if (File.Exists(REPORTDIR + @"\inPrfPoint.csv"))
                    File.Delete(REPORTDIR + @"\inPrfPoint.csv");
                if (File.Exists(REPORTDIR + @"\inPrfOut.iso"))
                    File.Delete(REPORTDIR + @"\inPrfOut.iso");
                if (File.Exists(REPORTDIR + @"\inPrfRun.csv"))
                    File.Delete(REPORTDIR + @"\inPrfRun.csv");

                ReportCmd("OpenCNC...Fine", true);

                logTime.Start();

                // al termine dell'inizializzazione faccio comparire il '\n' per il minirun in modo che si abiliti
                fForceWrite = true;

                // Same reset the 0x10 command performs: queue, board ISO list and fitter emptied,
                // motion stopped, work mode off, job flags cleared.
                ListCmd.Clear();
                ResetIsoList(h1);
                InterIso.BIARC_Reset();
                StopAll(h1);
                SetWork(h1, false);
                fFigura = false; fTrajRun = false; fWaitEnd = false;

                return 0;
            }
            else
            {
                // A link that did not come up is closed again. The result is -2 with chiudi set.
                inCloseCnc();
                chiudi = true;
                ReportCmd("OpenCNC...Errore", true);
                return -2;
            }
        }

        /// <summary>
        /// FINE
        /// </summary>
        /// <returns></returns>
        public static int inCloseCnc()
        {
            // Also runs when no link exists (h1 zero): then it only deinitialises the fitter,
            // deletes the data files and closes the reports.
            ReportCmd("CloseCNC...Inizio", true);

            InterIso.BIARC_DeInit();
            ReportCmd("CloseCNC...dopo BIARC", true);

            if (h1 != IntPtr.Zero)
            {
                UInt32 cntTX = 0, cntRX = 0, cntTO = 0, cntCRC = 0;
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();
                ReportCmd(dbgStr, true);
                // Motion is stopped, and there is a 500 ms pause before the handler is removed.
                StopAll(h1);

                System.Threading.Thread.Sleep(500);
                // On failure it returns 1 before DeleteData, the report closing and the
                // GiaConnesso reset below run.
                if (!DelComHandler(out h1))
                {
                    ReportCmd("CloseCNC...Errore Handler", true);
                    return 1;
                }
            }
            // Removes the .CFG and .DAT copies that DataReceve saved at connect.
            DeleteData(APPLICATIONDIR);

            ReportCmd("CloseCNC...Fine", true);

            ListCmd.Clear();
            ReportCloseCmd();
            ReportCloseInp();
            ReportCloseOut();
            ReportCloseDbg();

            GiaConnesso = false;

            return 0;
        }

        public static int inTimeoutCnc(int time)
        {
            return 0;
        }

        /// <summary>
        /// Handles one host command per call and returns a status word. 0x00010000 means an
        /// emergency, ISO error or send failure outside start-up, and 0x00020000 means a job
        /// awaited by G67 O1 has fully finished. 0x80000000 and 0x40000000 come from failed sending
        /// or queueing. Risposta gets the text reply, "$" for accepted. A lone "\r" is a poll: it
        /// parses nothing but still lets ListRemove push one queued line.
        /// </summary>
        public static unsafe uint inTxCnc(string Comando, ref StringBuilder Risposta)
        {
            bool fColloquio = false;
            bool fCloseCallBack = false;
            UInt32 emgList = 0;
            UInt32 ovrItem = 0;
            UInt32 srvemg = 0;
            bool fEmg;
            int v2;

            Risposta.Clear();

            // Returns 1 with an empty reply when not connected.
            if (h1 == IntPtr.Zero)
            {
                return 1;
            }

            fForceWrite = false;

            sb_Trim(Comando);

            // il report del comando deve essere nuovo rispetto al precedente
            if (fStartUp || (fReportMask & DEF_REPORT_CMD) != 0)
            {
                if (OldComando != Comando)
                {
                    OldComando = Comando;
                    fColloquio = true;
                }
            }

            if ((fForceWrite || fStartUp || (fReportMask & DEF_REPORT_CMD) != 0) & fColloquio)
            {
                dbgStr = "TX:";

                // Control characters 1 to 31 are logged as codes rather than raw, and a leading
                // NUL as a wait marker.
                if ((OldComando[0] >= 1) && (OldComando[0] <= 31))
                {
                    dbgStr = dbgStr + "(CTRL+" + (65 + OldComando[0] - 1).ToString() + " : 0x" + Convert.ToByte(OldComando[0]).ToString("X2") + ")";
                }
                else if (OldComando[0] == 0)
                {
                    dbgStr = dbgStr + "<<< ATTESA >>>";
                }
                else
                {
                    dbgStr = dbgStr + OldComando;
                }

                ReportCmd(dbgStr, true);
            }

            bool fParseCmd;
            // Poll: the reply is "$" whatever happens, and the command is not parsed.
            if (Comando == "\r")
            {
                fParseCmd = false;
                Risposta.Append("$");

                // While a G67 O1 wait is pending and tWaitCompare ms have passed, each poll checks
                // in order. A loading ISO list or queued lines restart the timer. Otherwise the
                // first busy condition found is logged by number: ISO, program or trajectory
                // buffer, interpreter queue, calibration, jog, or motion on X, Y, Z or W. The job
                // counts as finished only when none holds.
                if (fWaitEnd && (Environment.TickCount - tWaitEnd >= tWaitCompare))
                {
                    if (GetIsoLoading(h1) == true)
                    {
                        tWaitEnd = Environment.TickCount;
                        dbgStr = "RELOAD1";
                        ReportCmd(dbgStr, true);
                    }
                    else if (ListCmd.Count > 0)
                    {
                        tWaitEnd = Environment.TickCount;
                        dbgStr = "RELOAD2";
                        ReportCmd(dbgStr, true);
                    }
                    else
                    {
                        if (IsoBufferCount(h1) != 0)				// buffer ISO
                        {
                            ReportCmd("Attesa fine lavorazione timeout:1", true);
                        }
                        else if (ProgBufferCount(h1) != 0)			// buffer interprete
                        {
                            ReportCmd("Attesa fine lavorazione timeout:2", true);
                        }
                        else if (TrajBufferCount(h1) != 0)			// buffer interprete
                        {
                            ReportCmd("Attesa fine lavorazione timeout:3", true);
                        }
                        else if (!GetInterpEmpty(h1))					// check if queue is empty
                        {
                            ReportCmd("Attesa fine lavorazione timeout:5", true);
                        }
                        else if (GetACalibrationRunning(h1, ASSEX))	// controllo se gli assi stiano calibrando
                        {
                            ReportCmd("Attesa fine lavorazione timeout:6", true);
                        }
                        else if (GetACalibrationRunning(h1, ASSEY))
                        {
                            ReportCmd("Attesa fine lavorazione timeout:7", true);
                        }
                        else if (GetACalibrationRunning(h1, ASSEZ))
                        {
                            ReportCmd("Attesa fine lavorazione timeout:8", true);
                        }
                        else if (GetACalibrationRunning(h1, ASSEW))
                        {
                            ReportCmd("Attesa fine lavorazione timeout:9", true);
                        }
                        else if (GetJog(h1, ASSEX))					// controllo se stia girando con gli assi
                        {
                            ReportCmd("Attesa fine lavorazione timeout:10", true);
                        }
                        else if (GetJog(h1, ASSEY))
                        {
                            ReportCmd("Attesa fine lavorazione timeout:11", true);
                        }
                        else if (GetJog(h1, ASSEZ))
                        {
                            ReportCmd("Attesa fine lavorazione timeout:12", true);
                        }
                        else if (GetJog(h1, ASSEW))
                        {
                            ReportCmd("Attesa fine lavorazione timeout:13", true);
                        }
                        else if (GetARunning(h1, ASSEX))			// controllo se stia girando con l'assex
                        {
                            ReportCmd("Attesa fine lavorazione timeout:14", true);
                        }
                        else if (GetARunning(h1, ASSEY))			// controllo se stia girando con l'assey
                        {
                            ReportCmd("Attesa fine lavorazione timeout:15", true);
                        }
                        else if (GetARunning(h1, ASSEZ))			// controllo se stia girando con l'assez
                        {
                            ReportCmd("Attesa fine lavorazione timeout:16", true);
                        }
                        else if (GetARunning(h1, ASSEW))			// controllo se stia girando con l'assew
                        {
                            ReportCmd("Attesa fine lavorazione timeout:17", true);
                        }
                        else
                        {
                            ReportCmd("Attesa fine lavorazione timeout:18", true);
                            // End of job: the status bit is set, tWaitEnd becomes the milliseconds
                            // since the wait last (re)started, for the STATUS line, and
                            // tWaitCompare goes back to 0.
                            ovrItem = 0x00020000;
                            tWaitEnd = Environment.TickCount - tWaitEnd;
                            fWaitEnd = false;
                            fWaitEndPrint = true;
                            fColloquio = true;

                            // After an M45, the end of the job writes the fixed-point value of 1
                            // to user word 12003, the word M44 filled with KVelG2G3.
                            if (changeKvel)
                            {
                                changeKvel = false;
                                int tmp = FloatToLong(h1, 1);
                                tmp = ReverseBytes(tmp);
                                SetDataUser(h1, &tmp, 12003, 4);
                            }
                            tWaitCompare = 0;
                        }
                    }
                }
            }
            else
            {
                fParseCmd = true;
            }

            // Every call, poll or not, first tries to push the oldest queued line. A failed send
            // sets 0x80000000 and skips parsing, but the error block below still runs.
            if (!ListRemove())
            {
                ovrItem = 0x80000000;
                fCloseCallBack = true;
            }
            else
            {
                if (fParseCmd)
                {
                    string strRet;

                    // ParseCmd may rewrite Comando. A true result means the line must be sent, and
                    // the reply is replaced by "$" once sending succeeds.
                    fParseCmd = ParseCmd(ref Comando, out strRet);
                    Risposta.Clear(); Risposta.Append(strRet);
                }

                if (fParseCmd)
                {
                    //gestisco x garantire raccordo continuo in G0 ---> in punti distanti enne G0 non sono necessari i raccordi
                    if (fG01)
                    {
                        fG01 = false;
                        bool fG0Raccordo = false;
                        double dista = Math.Sqrt((posX - last_g0_posX) * (posX - last_g0_posX) + (posY - last_g0_posY) * (posY - last_g0_posY));
                        if (dista > m_dSogliaG1)
                            fG0Raccordo = true;
                        dista_old = dista;

                        if (fG0Raccordo && GetWork(h1))
                        {
                            if (!InterIso_gestioneSvuotamentoBuffer(ref ovrItem)) { fCloseCallBack = true; goto strRETURN; }
                            fAddPoint = true;
                        }
                        // The rewritten line is only logged; what reaches the queue is the
                        // fitter's output, pulled by InterIso_scaricaBiarco.
                        ReportInp(Comando, true);

                        if (!InterIso_gestioneAggiuntaPunto(ref ovrItem)) { fCloseCallBack = true; goto strRETURN; }
                        last_g0_posX = posX;
                        last_g0_posY = posY;

                        if (fG0Raccordo && GetWork(h1))
                        {
                            if (!InterIso_gestioneSvuotamentoBuffer(ref ovrItem)) { fCloseCallBack = true; goto strRETURN; }
                            fAddPoint = true;
                            if (!InterIso_gestioneAggiuntaPunto(ref ovrItem)) { fCloseCallBack = true; goto strRETURN; }
                        }
                    }
                    else
                    {
                        // Any other line (G00, Z or W moves, M codes, rewritten G lines) first
                        // flushes the fitter in work mode, so the fitted output goes out before
                        // it. An emptied Comando, one ParseCmd absorbed, is not sent but is still
                        // answered "$".
                        if (GetWork(h1))
                        {
                            if (!InterIso_gestioneSvuotamentoBuffer(ref ovrItem)) { fCloseCallBack = true; goto strRETURN; }
                            fAddPoint = true;
                        }
                        if (Comando != "")
                        {
                            if (multicommand > 0)
                            {
                                if (!InterIso_spedisciComando(Comando, ref ovrItem)) { fCloseCallBack = true; goto strRETURN; }
                                for (int i = 0; i < multicommand; i++)
                                {
                                    if (!InterIso_spedisciComando(mCommand[i], ref ovrItem)) { fCloseCallBack = true; goto strRETURN; }
                                }
                                multicommand = 0;
                            }
                            else
                            {
                                if (!InterIso_spedisciComando(Comando, ref ovrItem)) { fCloseCallBack = true; goto strRETURN; }
                            }
                        }
                    }
                    Risposta.Clear();
                    Risposta.Append("$");
                }
            }
            strRETURN:
            if (fManuale)
                Risposta.Replace('$', '_');

            // The error check is skipped during start-up; the && then also keeps GetEmergencyList
            // from running, so emgList stays 0. After start-up the | operators make
            // GetEmergencyList run on every call.
            srvemg = 0; fEmg = GetEmergency(h1); v2 = GetIsoErrorClass(h1);
            if (!fStartUp && ((((emgList = GetEmergencyList(h1, &srvemg)) != 0) | fEmg || (v2 > 0)) | fCloseCallBack))
            {
                ovrItem |= 0x00010000;
                fFigura = false; fTrajRun = false; fWaitEnd = false;
                fColloquio = true;
                CodeErrorStr = emgList.ToString() + "-" + GetIsoErrorClass(h1) + "/" + GetIsoErrorCode(h1) + "/" + GetIsoErrorIsoLine(h1) + "/" + GetIsoErrorValue(h1);
                fForceWrite = true; // serve per far comparire il '\n' al termine di tutte le line ISO inviate
            }                
            else
            {
                CodeErrorStr = "0";
            }

            // STATUS fields: status word, emergency list, extended list, then interpreter on, end,
            // run, empty, hold and up/down flags, override on axis index 0, and the wait and run
            // times, printed only in the call where each just finished.
            if ((fForceWrite || fStartUp || (fReportMask & DEF_REPORT_CMD) != 0) & fColloquio)
            {
                dbgStr = "RX:";
                dbgStr = dbgStr + Risposta;
                ReportCmd(dbgStr, true);
                dbgStr = "STATUS:" + ovrItem.ToString("X8") + ";" + emgList.ToString("X8") + ";" + srvemg.ToString("X8") +
                    ";" + GetInterpOn(h1).ToString() + ";" +
                    GetInterpEnd(h1).ToString() + ";" +
                    GetInterpRun(h1).ToString() + ";" +
                    GetInterpEmpty(h1).ToString() + ";" +
                    GetInterpHold(h1).ToString() + ";" +
                    GetInterpUpDown(h1).ToString() + ";" +
                    GetOverrideValue(h1, ASSEX).ToString() + ";" +
                    (fWaitEndPrint ? tWaitEnd : 0).ToString() + ";" +
                    (fTrajRunPrint ? tTrajRun : 0).ToString();
                ReportCmd(dbgStr, true);
                // Bit 31 of the emergency list adds the link counters and trajectory entity to the
                // log.
                if (!fStartUp && ((emgList & 0x80000000) == 0x80000000))
                {
                    UInt32 cntTX = 0, cntRX = 0, cntTO = 0, cntCRC = 0;
                    GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                    dbgStr = "CONNECT:" + cntTX.ToString() +	cntRX.ToString() +cntTO.ToString() +cntCRC.ToString() +TrajGetEntity(h1).ToString();
                    ReportCmd(dbgStr, true);
                }
                if (GetIsoErrorClass(h1) > 0)
                {
                    dbgStr = "ISOERR:" + GetIsoErrorClass(h1) + ";" + GetIsoErrorCode(h1) + ";" + GetIsoErrorValue(h1) + ";" + GetIsoErrorIsoLine(h1);
                    ReportCmd(dbgStr, true);
                }

                fWaitEndPrint = false;
                fTrajRunPrint = false;
            }

            return ovrItem;
        }

        /// <summary>
        /// Decides what a host line means. Single control characters and the '[', ']' and '^'
        /// prefixes are tested on the first character. Keys are then searched anywhere in the line
        /// in a fixed order (G, M, &amp;20 Q, &amp;20 S, &amp;22, &amp;30, %81 Q, %81 S, %81 E0,
        /// %51, E0, FC, @, T, axis letters), and the first match wins. A true return means Comando,
        /// possibly rewritten, must be sent; false means the line was handled here, with "$" on
        /// success and an empty reply when refused or not applicable.
        /// </summary>
        public static unsafe bool ParseCmd(ref string Comando, out string Risposta)
        {
            bool fColloquio = false;

            float fV;
            float vel = 0;
            Risposta = "";

            // While fFigura is set, a line starting with X or Y and carrying an axis or F value is
            // treated as a move in the modal G code before anything else is checked.
            if (fFigura)
            {
                if ((Comando[0] == 'X') || (Comando[0] == 'Y'))
                {
                    if (ip_ConvRigaASCII_NUM(out fV, Comando, "X") == 1 || ip_ConvRigaASCII_NUM(out fV, Comando, "Y") == 1 ||
                        ip_ConvRigaASCII_NUM(out fV, Comando, "Z") == 1 || ip_ConvRigaASCII_NUM(out fV, Comando, "W") == 1 ||
                        ip_ConvRigaASCII_NUM(out fV, Comando, "F") == 1)
                    {
                        fColloquio = G0G1(ref Comando, lastCmd);
                        if (!fColloquio)
                        {
                            Risposta = "$";
                        }
                        return fColloquio;
                    }
                }
            }
            //
            if (Comando[0] == 0x01)
            {
                // Status query: two digits for inISO, then per axis whether calibration is set.
                // Example with inISO false and only X and Y calibrated: "?00X32Y32Z00W00$".
                if (inISO == true)
                {
                    Risposta = "?32";
                }
                else
                {
                    Risposta = "?00";
                }
                Risposta = Risposta + "X" + (GetACalibration(h1, ASSEX) ? "32" : "00");
                Risposta = Risposta + "Y" + (GetACalibration(h1, ASSEY) ? "32" : "00");
                Risposta = Risposta + "Z" + (GetACalibration(h1, ASSEZ) ? "32" : "00");
                Risposta = Risposta + "W" + (GetACalibration(h1, ASSEW) ? "32" : "00");
                Risposta = Risposta + "$";
            }
            // messo per evitare problemi di velocità all'ovr
            else if (Comando[0] == 0x02)
            {
                // Pauses the override only in work mode; outside work mode the reply is empty.
                if (GetWork(h1))
                {
                    if (DEF_OVRDLL)
                    {
                        if (ovr == 0)
                        {
                            Int16[] sv = new Int16[13] { 5, 5, 5, 5, 5, 5, 5, 5, 10, 10, 10, 15, 15 };
                            ovr = lastOvr;
                            fV = ovr;
                            for (var i = 0; i < sv.Length; i++)
                            {
                                fV = fV - sv[i];
                                if (fV < 0)
                                    fV = 0;
                                bool b = GetBlockedCmd(h1);
                                SetBlockedCmd(h1, true);
                                SetOverrideValue(h1, ASSEX, (UInt16)(fV));
                                SetBlockedCmd(h1, b);
                            }
                        }
                    }
                    else
                    {
                        PauseOverride(h1);
                    }
                    Risposta = "$";
                }
            }
            else if (Comando[0] == 0x03)
            {
                // Resumes the override only in work mode; outside work mode the reply is empty.
                if (GetWork(h1))
                {
                    if (DEF_OVRDLL)
                    {
                        if (ovr != 0)
                        {
                            Int16[] sv = new Int16[20] { 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5 };
                            fV = 0;
                            for (var i = 0; i < sv.Length; i++)
                            {
                                fV = fV + sv[i];
                                if (fV > ovr)
                                    fV = ovr;
                                bool b = GetBlockedCmd(h1);
                                SetBlockedCmd(h1, true);
                                SetOverrideValue(h1, ASSEX, (UInt16)fV);
                                SetBlockedCmd(h1, b);
                            }
                            ovr = 0;
                        }
                    }
                    else
                    {
                        ResumeOverride(h1);
                    }
                    Risposta = "$";
                }
            }
            else if (Comando[0] == '\n')
            {
                // abilito il controllo di interpolazione lato PLC (necessario 3 aggiornamenti)
                if (SetWork(h1, true))
                {
                    // With MAX_BUF_START above 1, the interpreter is held as work starts, so that
                    // the first lines can build up; InterIso_spedisciComando, G67 O1 or a reset
                    // releases it.
                    if (MAX_BUF_START > 1)
                    {
                        fFirstSuspend = true;
                        ReportCmd("Suspend", true);
                        SuspendInterp(h1);
                        fInterpSuspended = true;
                        countInterpSuspended = 0;
                    }
                    // The run timer starts here and G67 O1 stops it.
                    tTrajRun = (UInt32)System.Environment.TickCount;
                    fTrajRun = true; fTrajRunPrint = false;
                    Risposta = "$";
                }
            }
            else if (Comando[0] == 0x1F)
            {
                // Replies "$" only while a job started by '\n' is running; otherwise the reply is
                // empty.
                if (fTrajRun)
                {
                    Risposta = "$";
                }
            }
            else if (Comando[0] == 0x1E)
            {
                Risposta = "$";
            }
            // messo per evitare problemi di velocità all'ovr
            else if (Comando[0] == 0x0C)
            {
                Int32 p;
                // Clears user word 80000, releases an interpreter held by '\n', and resets the
                // error state of all four axes. The reply is "$" only if every reset succeeds; the
                // && stops at the first failure.
                p = 0; SetDataUser(h1, &p, 80000, 4);
                if (MAX_BUF_START > 1)
                {
                    fFirstSuspend = false;
                    ResumeInterp(h1);
                    fInterpSuspended = false;
                    countInterpSuspended = 0;
                }

                if (ResetAError(h1, ASSEX) && ResetAError(h1, ASSEY) && ResetAError(h1, ASSEZ) && ResetAError(h1, ASSEW))
                {
                    Risposta = "$";
                }
            }
            else if (Comando[0] == 0x10)
            {
                // Reset: leaves start-up mode, empties ListCmd, the board's ISO list and the
                // fitter, stops all axes, leaves work mode, releases a held interpreter, clears
                // the job flags and resumes the override.
                fStartUp = false;

                // al termine dell'inizializzazione faccio comparire il '\n' per il minirun in modo che si abiliti
                fForceWrite = true;

                ListCmd.Clear();
                ResetIsoList(h1);
                InterIso.BIARC_Reset();
                StopAll(h1);
                SetWork(h1, false);

                if (MAX_BUF_START > 1)
                {
                    fFirstSuspend = false;
                    ResumeInterp(h1);
                    fInterpSuspended = false;
                    countInterpSuspended = 0;
                }
                fFigura = false; 
                fTrajRun = false;
                fWaitEnd = false;

                if (DEF_OVRDLL)
                {
                    if (ovr != 0)
                    {
                        bool b = GetBlockedCmd(h1);
                        SetBlockedCmd(h1, true);
                        SetOverrideValue(h1, ASSEX, (UInt16)ovr);
                        SetBlockedCmd(h1, b);
                        ovr = 0;
                    }
                }
                else
                {
                    ResumeOverride(h1);
                }
                // Waits with no time limit, checking every 1 ms, until none of the four axes
                // reports running.
                while (GetARunning(h1, ASSEX) || GetARunning(h1, ASSEY) || GetARunning(h1, ASSEZ) || GetARunning(h1, ASSEW))
                {
                    System.Threading.Thread.Sleep(1);
                }
                Risposta = "$";
            }
            else if (Comando[0] == 0x17)
            {
                double tp;
                // Replies with the four axis positions from the pos field, in the default double
                // format, e.g. "X10.5 Y0 Z0 W0".
                TInfoAxisDataType[] ia = new TInfoAxisDataType[4];
                fixed (TInfoAxisDataType* p = &ia[0])
                {
                    ReadInfoAxis(h1, &tp, p, -1);
                }
                Risposta = String.Format("X{0} Y{1} Z{2} W{3}",
                        ia[ASSEX].pos,
                        ia[ASSEY].pos,
                        ia[ASSEZ].pos,
                        ia[ASSEW].pos);
            }
            else if (Comando[0] == 0x1C)
            {
                double tp;
                TInfoAxisDataType[] ia = new TInfoAxisDataType[4];
                fixed (TInfoAxisDataType* p = &ia[0])
                {
                    ReadInfoAxis(h1, &tp, p, -1);
                }

                // Same as 0x17 but reports the post field of each axis.
                Risposta = String.Format("X{0} Y{1} Z{2} W{3}",
                        ia[ASSEX].post,
                        ia[ASSEY].post,
                        ia[ASSEZ].post,
                        ia[ASSEW].post);
            }
            else if (Comando[0] == 0x18)
            {
                // Rotates the reports: closes all four and reopens them in append mode on the same
                // paths.
                ReportCloseCmd();
                ReportCloseInp();
                ReportCloseOut();
                ReportCloseDbg();

                ReportOpenCmd(true);
                ReportOpenInp(true);
                ReportOpenOut(true);
                ReportOpenDbg(true);

                Risposta = "$";
            }
            else if (Comando[0] == '[')	// Attività in corso
            {
                // '[' and ']' write 1 and 0, byte-swapped, to user word 11400; the reply is "$"
                // only if the write succeeds.
                int data = 1;
                data = ReverseBytes(data);
                if (SetDataUser(h1, &data, 11400, 4))
                {
                    Risposta = "$";
                }
            }
            else if (Comando[0] == ']')	// Attività in corso
            {
                int data = 0;
                data = ReverseBytes(data);
                if (SetDataUser(h1, &data, 11400, 4))
                {
                    Risposta = "$";
                }
            }
            else if (Comando[0] == '^')	// richiesta stato saldatrice scintillante
            {
                // Reads PLC bit 9 and answers "ON$" or "OFF$".
                bool data=false;
                PLCGetBit(h1, 9, &data);
                if (data) Risposta = "ON$"; else Risposta = "OFF$";
            }
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "G") == 1)
            {
                // (Int32)fV truncates: "G01" gives 1 and "G600" gives 600, which falls to the
                // default and is absorbed. fColloquio starts true, so a listed code whose case
                // leaves Comando as it is, such as G04 without F, is sent unchanged.
                fColloquio = true;
                switch ((Int32)fV)
                {
                    // G00 and G01 set the modal code and let G0G1 build the line; when G0G1 has
                    // nothing to send, the reply is "$" at once.
                    case 0:
                        lastCmd = (Int32)fV;
                        fColloquio = G0G1(ref Comando, lastCmd);
                        if (!fColloquio)
                        {
                            Risposta = "$";
                        }
                        break;
                    case 1:
                        lastCmd = (Int32)fV;
                        fColloquio = G0G1(ref Comando, lastCmd);
                        if (!fColloquio)
                        {
                            Risposta = "$";
                        }
                        break;

                    // F is multiplied by 1000 and truncated: "G04 F0.5" becomes "G04 F500".
                    case 4:
                        if (ip_ConvRigaASCII_NUM(out fV, Comando, "F") == 1)
                        {
                            Comando = "G04 F" + ((int)(fV * 1000)).ToString();
                        }
                        break;

                    // Jog. vel is F / 1000 for X and Y, while Z and W multiply back by 1000 and so
                    // get the raw F. Direction keys only need to be present and are tested in the
                    // order X-, X+, Y-, Y+, Z-, Z+, W-, W+; only the first found jogs. Z follows
                    // the selected head, so with no head nothing starts, StopAll runs and the
                    // reply is empty.
                    case 6:
                        // F già convertito
                        if (ip_ConvRigaASCII_NUM(out fV, Comando, "F") == 1)
                        {
                            vel = fV / 1000;
                        }
                        fColloquio = false;
                        if (ip_ConvRigaASCII_NUM(out fV, Comando, "X-") != -1)
                        {
                            fColloquio = StartJog(h1, ASSEX, 0x0001, vel, 0, 0, 0);
                        }
                        else if (ip_ConvRigaASCII_NUM(out fV, Comando, "X+") != -1)
                        {
                            fColloquio = StartJog(h1, ASSEX, 0x0000, vel, 0, 0, 0);
                        }
                        else if (ip_ConvRigaASCII_NUM(out fV, Comando, "Y-") != -1)
                        {
                            fColloquio = StartJog(h1, ASSEY, 0x0001, vel, 0, 0, 0);
                        }
                        else if (ip_ConvRigaASCII_NUM(out fV, Comando, "Y+") != -1)
                        {
                            fColloquio = StartJog(h1, ASSEY, 0x0000, vel, 0, 0, 0);
                        }
                        else if (ip_ConvRigaASCII_NUM(out fV, Comando, "Z-") != -1)
                        {
                            if (fTesta == 0)
                            {
                                fColloquio = StartJog(h1, ASSEZ, 0x0001, vel * 1000, 0, 0, 0);
                            }
                            else if (fTesta == 1)
                            {
                                fColloquio = StartJog(h1, ASSEW, 0x0001, vel * 1000, 0, 0, 0);
                            }
                        }
                        else if (ip_ConvRigaASCII_NUM(out fV, Comando, "Z+") != -1)
                        {
                            if (fTesta == 0)
                            {
                                fColloquio = StartJog(h1, ASSEZ, 0x0000, vel * 1000, 0, 0, 0);
                            }
                            else if (fTesta == 1)
                            {
                                fColloquio = StartJog(h1, ASSEW, 0x0000, vel * 1000, 0, 0, 0);
                            }
                        }
                        else if (ip_ConvRigaASCII_NUM(out fV, Comando, "W-") != -1)
                        {
                            SelectZW(h1, ASSEW);
                            fColloquio = StartJog(h1, ASSEW, 0x0001, vel * 1000, 0, 0, 0);
                        }
                        else if (ip_ConvRigaASCII_NUM(out fV, Comando, "W+") != -1)
                        {
                            SelectZW(h1, ASSEW);
                            fColloquio = StartJog(h1, ASSEW, 0x0000, vel * 1000, 0, 0, 0);
                        }
                        if (fColloquio)
                        {
                            Risposta = "$";
                        }
                        else
                        {
                            StopAll(h1);
                        }
                        fColloquio = false;
                        break;

                    // G50 becomes G53 followed by the axis letters present, without values. The
                    // host's Z becomes W for head 1 and is dropped when no head is selected.
                    // Example: "G50 X5 Z0" with head 0 gives "G53 X Z".
                    case 50:                    // Manual G53 interactive
                        if (Comando.Contains("G50"))
                        {
                            string strCmd = "G53";
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "X") != -1)
                                strCmd = strCmd + " X";
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "Y") != -1)
                                strCmd = strCmd + " Y";
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "Z") != -1)
                                if (fTesta == 0)
                                    strCmd = strCmd + " Z";
                                else if (fTesta == 1)
                                    strCmd = strCmd + " W";
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "W") != -1)
                                strCmd = strCmd + " W";
                            Comando = strCmd;
                        }
                        break;

                    // Starts calibration on each axis whose minus key appears, e.g. "G51 X- Y-"; Z
                    // follows the head, and W selects W first. Any refused start gives an empty
                    // reply and StopAll; a G51 naming no axis still answers "$".
                    case 51:                    // Manual calibration
                        fColloquio = true;
                        if (ip_ConvRigaASCII_NUM(out fV, Comando, "X-") != -1)
                            fColloquio &= SetACalibration(h1, ASSEX, true);
                        if (ip_ConvRigaASCII_NUM(out fV, Comando, "Y-") != -1)
                            fColloquio &= SetACalibration(h1, ASSEY, true);
                        if (ip_ConvRigaASCII_NUM(out fV, Comando, "Z-") != -1)
                            if (fTesta == 0)
                            {
                                SelectZW(h1, ASSEZ);
                                fColloquio &= SetACalibration(h1, ASSEZ, true);
                            }
                            else if (fTesta == 1)
                            {
                                SelectZW(h1, ASSEW);
                                fColloquio &= SetACalibration(h1, ASSEW, true);
                            }
                        if (ip_ConvRigaASCII_NUM(out fV, Comando, "W-") != -1)
                        {
                            SelectZW(h1, ASSEW);
                            fColloquio &= SetACalibration(h1, ASSEW, true);
                        }
                        if (fColloquio)
                        {
                            Risposta = "$";
                        }
                        else
                        {
                            StopAll(h1);
                        }
                        fColloquio = false;
                        break;

                    // G52 becomes G56 with each given value negated and printed with fDEC. Example
                    // with "F3": "G52 X10 Y-2.5" gives "G56 X-10.000 Y2.500". With no value,
                    // nothing is sent and the reply is empty.
                    case 52:                    // Manual G56 interactive
                        if (Comando.Contains("G52"))
                        {
                            bool fB = false;
                            string strCmd = "G56";
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "X") == 1)
                            {
                                strCmd = strCmd + " X" + (-fV).ToString(fDEC);
                                fB = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "Y") == 1)
                            {
                                strCmd = strCmd + " Y" + (-fV).ToString(fDEC);
                                fB = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "Z") == 1)
                            {
                                if (fTesta == 0)
                                {
                                    strCmd = strCmd + " Z" + (-fV).ToString(fDEC);
                                }
                                else if (fTesta == 1)
                                {
                                    strCmd = strCmd + " W" + (-fV).ToString(fDEC);
                                }
                                fB = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "W") == 1)
                            {
                                strCmd = strCmd + " W" + (-fV).ToString(fDEC);
                                fB = true;
                            }
                            if (fB) Comando = strCmd; else fColloquio = false;
                        }
                        break;

                    // G54 becomes G52 followed by the axis letters present, with the same head
                    // rule as G50.
                    case 54:                    // Manual G52 interactive
                        if (Comando.Contains("G54"))
                        {
                            string strCmd = "G52";
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "X") != -1)
                                strCmd = strCmd + " X";
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "Y") != -1)
                                strCmd = strCmd + " Y";
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "Z") != -1)
                                if (fTesta == 0)
                                    strCmd = strCmd + " Z";
                                else if (fTesta == 1)
                                    strCmd = strCmd + " W";
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "W") != -1)
                                strCmd = strCmd + " W";
                            Comando = strCmd;
                        }
                        break;

                    // G67 O1 ends a job: it releases a held interpreter, stops the run timer and
                    // starts the end wait that "\r" polls, answering "$" at once. G67 P n in work
                    // mode becomes "G67 F(n+1)", so P3 gives "G67 F4". Outside work mode, output n
                    // is switched off here and nothing is sent.
                    case 67:
                        // fine operazioni
                        if (ip_ConvRigaASCII_NUM(out fV, Comando, "O1") != -1)
                        {
                            fFigura = false;
                            if (MAX_BUF_START > 1)
                            {
                                if (fInterpSuspended)
                                {
                                    ResumeInterp(h1);
                                    fInterpSuspended = false;
                                    countInterpSuspended = 0;
                                }
                            }
                            if (fTrajRun)
                            {
                                tTrajRun = (UInt32)System.Environment.TickCount - tTrajRun;
                                fTrajRun = false; fTrajRunPrint = true;
                                tWaitCompare = tWaitCompareDato;
                            }
                            tWaitEnd = Environment.TickCount;
                            fWaitEnd = true;
                            fWaitEndPrint = false;
                            Risposta = "$";
                            fColloquio = false;
                        }
                        // cambio velocità
                        else if (ip_ConvRigaASCII_NUM(out fV, Comando, "P") == 1)
                        {
                            if (GetWork(h1))
                            {
                                Comando = "G67 F" + ((int)(fV + 1)).ToString();
                            }
                            else
                            {
                                SetOutput(h1, (UInt16)fV, false);
                                fColloquio = false;
                            }
                        }
                        break;

                    // G68 mirrors G67 P: "G68 P3" gives "G68 F4" in work mode, and outside work
                    // mode it switches output 3 on here.
                    case 68:
                        if (ip_ConvRigaASCII_NUM(out fV, Comando, "P") == 1)
                        {
                            if (GetWork(h1))
                            {
                                Comando = "G68 F" + ((int)(fV + 1)).ToString();
                            }
                            else
                            {
                                SetOutput(h1, (UInt16)fV, true);
                                fColloquio = false;
                            }
                        }
                        break;

                    // G93 sends "M12" once and turns tangential mode on, and a repeated G93 is
                    // absorbed with "$". G94 mirrors it with "M13". These lines are sent as
                    // written, not renamed the way a host M12 or M13 is.
                    case 93:
                        if (!fTangenzialitaOn)
                        {
                            Comando = "M12";
                            fTangenzialitaOn = true;
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            fColloquio = false;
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
                            fColloquio = false;
                        }
                        break;
                    // Any other G code is absorbed: the line is emptied and the reply is "$".
                    default:
                        Comando = "";
                        Risposta = "$";
                        fColloquio = false;
                        break;
                }
            }
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "M") == 1)
            {
                // M codes: M10, M11, M17 and M18 pass through unchanged; the others are renamed,
                // act here, or are absorbed.
                fColloquio = true;
                switch ((Int32)fV)
                {
                    case 10:
                        break;
                    case 11:
                        break;

                    // A host M12 is sent as M15.
                    case 12:
                        Comando = "M15";
                        break;
                    // M13 and M14 become "G68 F4" and "G67 F4" for output O_DISCESA_LENTA (3 + 1).
                    case 13:
                        Comando = "G68 F" + (O_DISCESA_LENTA + 1).ToString();
                        break;
                    case 14:
                        Comando = "G67 F" + (O_DISCESA_LENTA + 1).ToString();
                        break;
                    case 17:
                        break;
                    case 18:
                        break;

                    // M38, M39 and M40 select head Z, head W or none, telling the board through
                    // SelectZW and the interpolated axis order ("XYWZ" for W). Reselecting the
                    // current head changes nothing. The line is emptied, so only "$" goes back.
                    case 38:
                        if (fTesta != 0)
                        {
                            fTesta = 0;
                            er = SelectZW(h1, ASSEZ);
                            SetAxisInt(h1, "XYZW");
                        }
                        Comando = "";
                        break;
                    case 39:
                        if (fTesta != 1)
                        {
                            fTesta = 1;
                            er = SelectZW(h1, ASSEW);
                            SetAxisInt(h1, "XYWZ");
                        }
                        Comando = "";
                        break;
                    case 40:
                        if (fTesta != 0xFF)
                        {
                            fTesta = 0xFF;
                            er = SelectZW(h1, 0xFFFF);
                            SetAxisInt(h1, "XYZW");
                        }
                        Comando = "";
                        break;
                    // M42 and M43 pass only when the firmware level Livello is 1 or more;
                    // otherwise they are emptied.
                    case 42:
                    case 43:
                        // utensile 45 gradi gestito da PLC
                        if (Livello < 1)
                        {
                            Comando = "";
                        }
                        break;
                    // Speed mode on: KVelG2G3 goes as a byte-swapped fixed-point value to user
                    // word 12003, and ListRemove stops reducing feeds.
                    case 44:
                        fSpeedMode = true;
                        int itmpKVel = FloatToLong(h1, KVelG2G3);
                        itmpKVel = ReverseBytes(itmpKVel);
                        SetDataUser(h1, &itmpKVel, 12003, 4);
                        Comando = "";
                        break;
                    // Speed mode off; changeKvel makes the end of the next job write a factor of 1
                    // back to word 12003.
                    case 45:
                        isoFile = false;
                        fSpeedMode = false;
                        changeKvel = true;
                        Comando = "";
                        break;
                    // Any other M code is absorbed with "$".
                    default:
                        Comando = "";
                        Risposta = "$";
                        fColloquio = false;
                        break;
                }
            }
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "&20 Q") == 1)
            {
                int i = (int)fV;
                switch (i)
                {
                    // Order number as a plain int at data offset 0x0960, not byte-swapped; a
                    // non-numeric value writes 0.
                    case 200:       // numero ordine
                        int p;
                        if ((p = Comando.IndexOfAny("=".ToCharArray())) >= 0)
                        {
                            p++;
                            int val = 0;
                            if (!int.TryParse(Comando.Substring(p), out val)) val = 0;
                            fV = 0x0960;
                            if (!SetDataMem(h1, &val, (int)fV, 4))
                            {
                                return fColloquio;
                            }
                            Risposta = "$";
                        }
                        break;
                    // Copies up to 20 chars after '=' into a zeroed char buffer and writes all 40
                    // bytes to data offset 0x1130, the text that inOpenCnc and "%81 Q300" read
                    // back. Shorter text stays NUL-terminated.
                    case 300:       //numero pezzo
                        if (Comando.IndexOfAny("=".ToCharArray()) >= 0)
                        {
                            char[] dataChar = new char[20];
                            int g = Comando.IndexOfAny("=".ToCharArray());
                            g++;
                            Comando.CopyTo(g, dataChar, 0, Math.Min(20, Comando.Length - g));
                            fixed (char* p2 = dataChar)
                            {
                                fV = 0x1130;
                                if (SetDataMem(h1, p2, (int)fV, 40))
                                {
                                    Risposta = "$";
                                }
                            }
                        }
                        break;
                    // Thickness values: the Int16 after '=' is multiplied by 10, byte-swapped and
                    // written to user word 11000 + Q. Example: "&20 Q211=3" gives 30, swapped
                    // 0x1E00, at word 11211.
                    case 209:       // spessore tubo
                    case 211:       // spessore materiale corpo
                    case 212:       // spessore materiale sopra
                    case 213:       // spessore materiale sotto
                        {
                            p = Comando.IndexOfAny("=".ToCharArray());
                            if (p >= 0)
                            {
                                p++;
                                Int16 Val = 0;
                                if (!Int16.TryParse(Comando.Substring(p), out Val)) Val = 0;
                                Val *= 10;
                                Val = ReverseBytes(Val);
                                // The Int16 goes into the first two bytes of a 4-byte buffer whose
                                // other bytes are 0.
                                Int32 ValBuf = 0; *(Int16*)&ValBuf = Val;
                                if (!SetDataUser(h1, &ValBuf, 11000 + (int)fV, 4))
                                {
                                    return fColloquio;
                                }
                                Risposta = "$";
                            }
                        }
                        break;
                    default:
                        Comando = "";
                        Risposta = "$";
                        fColloquio = false;
                        break;
                }
            }
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "&20 S") == 1)
            {
                // S from 0 to 4 writes the byte-swapped int after '=' to user word 11300 + S, e.g.
                // "&20 S2=7" writes word 11302. Other S values are absorbed with "$".
                int i = (int)fV;
                if ((i >= 0) && (i <= 4))
                {
                    int p;
                    if ((p = Comando.IndexOfAny("=".ToCharArray())) >= 0)
                    {
                        p++;
                        int val = 0;
                        if (!int.TryParse(Comando.Substring(p), out val)) val = 0;
                        val = ReverseBytes(val);
                        if (SetDataUser(h1, &val, 11000 + (int)(300 + fV), 4))
                        {
                            Risposta = "$";
                        }
                    }
                }
                else
                {
                    Comando = "";
                    Risposta = "$";
                    fColloquio = false;
                }
            }
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "&22") == 0)
            {
                // "&22" with no number after it is acknowledged; with a number, the line falls
                // through to the later checks.
                Risposta = "$";
            }
            // cambio ovr
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "&30,") == 1)
            {
                // Override change. The host value is mapped to board units and reached in steps of
                // 5, each sent with the command block flag set and then restored. Example from 290
                // to 303: 295, 300, then clamped to 303, so the loop stops exactly on the target.
                float inc = 0;
                fV = OvrConvertion(fV, SELNOVEL2IN);
                if (lastOvr > fV)
                {
                    inc = -5;
                }
                else if (lastOvr < fV)
                {
                    inc = 5;
                }

                if (inc != 0)
                {
                    do
                    {
                        lastOvr += inc;
                        if (inc < 0)
                        {
                            if (lastOvr < fV)
                            {
                                lastOvr = fV;
                            }
                        }
                        else if (inc > 0)
                        {
                            if (lastOvr > fV)
                            {
                                lastOvr = fV;
                            }
                        }
                        bool b = GetBlockedCmd(h1);
                        SetBlockedCmd(h1, true);
                        SetOverrideValue(h1, ASSEX, (UInt16)lastOvr);
                        SetBlockedCmd(h1, b);
                    } while (lastOvr != fV);
                }
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "%81 Q") == 1)
            {
                // Read requests; an unknown Q is absorbed with "$".
                int i = (int)fV;
                switch (i)
                {
                    // Replies in hex with the start input (00 or 01), a fixed 00, input byte 1 and
                    // input byte 0. Example: start on, byte 1 0x0A, byte 0 0xFF gives "01000AFF$".
                    case 217:		// lettura valori ingressi
                        {
                            Int32 v2, v3;
                            v3 = (GetInput(h1, I_KEY_START) ? 1 : 0);
                            Risposta = v3.ToString("X2");
                            v3 = 0;
                            Risposta = Risposta + v3.ToString("X2");
                            v2 = Convert.ToByte(GetInputByte(h1, 1));
                            Risposta = Risposta + v2.ToString("X2");
                            v3 = Convert.ToByte(GetInputByte(h1, 0));
                            Risposta = Risposta + v3.ToString("X2");
                            Risposta = Risposta + "$";

                        }
                        break;
                    // Replies "00" followed by output byte 0 in hex, e.g. "0005$".
                    case 218:		// lettura valori uscite
                        {
                            Int32 v2, v3;
                            v3 = 0;
                            Risposta = v3.ToString("X2");
                            {
                                v2 = Convert.ToByte(GetOutputByte(h1, 0));
                                Risposta = Risposta + v2.ToString("X2");
                            }
                            Risposta = Risposta + "$";
                        }
                        break;
                    // Current override on axis index 0, mapped back to -100..100 and truncated.
                    case 241:
                        {
                            i = (Int32)OvrConvertion(GetOverrideValue(h1, ASSEX), IN2SELNOVEL);
                            Risposta = i.ToString() + "$";
                        }
                        break;
                    // Reads back the order number that "&20 Q200" wrote; a failed read gives an
                    // empty reply.
                    case 200:       // numero ordine
                        {
                            Int32 val;
                            fV = 0x0960;
                            if (!GetDataMem(h1, &val, (int)fV, 4))
                            {
                                return fColloquio;
                            }
                            Risposta = val.ToString() + "$";
                        }
                        break;
                    // Reads back the 20-char text that "&20 Q300" wrote, up to the first NUL.
                    case 300:       //numero di matricola
                        {
                            char[] sv = new char[20];
                            fV = 0x1130;
                            fixed (char* p2 = sv)
                            {
                                if (GetDataMem(h1, p2, (int)fV, 40))
                                {
                                    StringBuilder ss = new StringBuilder();
                                    for (int j = 0; j < 20; j++)
                                    {
                                        if (sv[j] == '\0')
                                            break;
                                        ss.Append(sv[j]);
                                    }
                                    Risposta = ss.ToString() + "$";
                                }
                            }
                        }
                        break;
                    // Returns the last error code recorded by inTxCnc, "0" when there is none.
                    case 0:
                        Risposta = CodeErrorStr + "$";
                        break;
                    default:
                        Comando = "";
                        Risposta = "$";
                        fColloquio = false;
                        break;
                }
            }
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "%81 S") == 1)
            {
                // Reads user word 11300 + S for S from 0 to 4 and swaps it back, mirroring "&20
                // S". Otherwise, or on a failed read, the reply is empty.
                int i = (int)fV;
                int val;
                if ((i >= 0) && (i <= 4) && (GetDataUser(h1, &val, 11000 + (int)(300 + fV), 4)))
                {
                    val = ReverseBytes(val);
                    Risposta = val.ToString() + "$";
                }
            }
            // caso dimensione tabelle
            else if ((ip_ConvRigaASCII_MAT(out fV, Comando, "%81 E0") == 1))
            {
                // Reads a table value as a float at byte offset index * 4, with the index mapped
                // by ip_ConvRigaASCII_MAT. Whole values print as ints, others with fDEC.
                fV *= 4;
                float fVal;
                if (GetDataMem(h1, &fVal, (int)fV, 4))
                {
                    if ((fVal - (int)fVal) == 0)
                    {
                        int i = (int)fVal;
                        Risposta = i.ToString() + "$";
                    }
                    else
                    {
                        Risposta = fVal.ToString(fDEC) + "$";
                    }
                }
            }
            else if (Comando.Contains("%51 "))
            {
                // aggiornamento info utente
                Risposta = "X";

                // Reports the values stored by @51: words 10007 and 10009 for X, 10008 and 10010
                // for Y, the first of each pair as a float with fDEC and the second as an int. Z
                // is fixed. Example: "X12.500,3Y4.000,1Z0.0,0$".
                int val;
                GetDataUser(h1, &val, 10007, 4);
                val = ReverseBytes(val);
                float QuotaP = LongToFloat(h1, val);
                Risposta = Risposta + QuotaP.ToString(fDEC);
                Risposta = Risposta + ",";
                GetDataUser(h1, &val, 10009, 4);
                val = ReverseBytes(val);
                Risposta = Risposta + val.ToString();

                Risposta = Risposta + "Y";

                GetDataUser(h1, &val, 10008, 4);
                val = ReverseBytes(val);
                QuotaP = LongToFloat(h1, val);
                Risposta = Risposta + QuotaP.ToString(fDEC);
                Risposta = Risposta + ",";
                GetDataUser(h1, &val, 10010, 4);
                val = ReverseBytes(val);
                Risposta = Risposta + val.ToString();

                Risposta = Risposta + "Z0.0,0";

                Risposta = Risposta + "$";
            }
            else if (ip_ConvRigaASCII_MAT(out fV, Comando, "E0") == 1)
            {
                // scrittura valore preset (float)
                int i;
                // Table write. It is tested after "%81 E0", because "E0" also occurs in that key.
                // Mapped indices 2 and 3 also go, as fixed point, to user words 10003 and 10004.
                // The raw float is then written at byte offset index * 4. Example: "E0[3][2]=1.5"
                // writes word 10004 and data offset 12.
                if ((i = Comando.IndexOfAny("=".ToCharArray())) >= 0)
                {
                    i++;
                    float val;
                    if (!float.TryParse(Comando.Substring(i), out val)) val = 0;
                    switch ((int)fV)
                    {
                        case 2:
                        case 3:
                            {
                                Int32 ival;
                                ival = FloatToLong(h1, val);
                                ival = ReverseBytes(ival);
                                if (!SetDataUser(h1, &ival, (int)(0x2710 + (fV + 1)), 4))
                                {
                                    return fColloquio;
                                }
                            }
                            break;

                    }
                    fV *= 4;
                    if (SetDataMem(h1, &val, (int)fV, 4))
                    {
                        Risposta = "$";
                    }
                }
            }
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "FC") == 1)
            {
                // preset assi
                int i;
                // Axis presets: FC1 and FC2 go to user words 10005 and 10006, FC3 and FC4 to 10011
                // and 10012, each as byte-swapped fixed point; the reply is "$" on success.
                if ((i = Comando.IndexOfAny("=".ToCharArray())) >= 0)
                {
                    i++;
                    float val;
                    if (!float.TryParse(Comando.Substring(i), out val)) val = 0;
                    switch ((int)fV)
                    {
                        case 1:
                        case 2:
                            {
                                Int32 ival;
                                int tmp = 1;
                                ival = FloatToLong(h1, val);
                                ival = ReverseBytes(ival);
                                if ((tmp == 0) || (SetDataUser(h1, &ival, (int)(0x2710 + (fV + 4)), 4)))
                                {
                                    Risposta = "$";
                                }
                            }
                            break;

                        case 3:
                        case 4:
                            {
                                Int32 ival;
                                int tmp = 1;
                                ival = FloatToLong(h1, val);
                                ival = ReverseBytes(ival);
                                if ((tmp == 0) || (SetDataUser(h1, &ival, (int)(0x2710 + (fV + 8)), 4)))
                                {
                                    Risposta = "$";
                                }
                            }
                            break;
                    }
                }
            }
            // cmd ISO a singolo carattere tunnel PLC -> NC
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "@") == 1)
            {
                // Commands prefixed with '@'; an unknown number is absorbed with "$".
                int i = (int)fV;
                switch (i)
                {
                    // Stores X and Y pairs given as "@51 X12.5,3 Y4,1". The first value is
                    // converted and swapped into word 10007 (X) or 10008 (Y), the second goes as
                    // an int into 10009 or 10010. Axes left out are not written, and the reply is
                    // "$" whatever the writes return.
                    case 51:		// aggiornamento info utente
                        {
                            fColloquio = false;
                            float fV1, fV2;
                            int val;
                            if (ip_ConvRigaASCII_NUM2(out fV1, out fV2, Comando, "X") == 1)
                            {
                                val = FloatToLong(h1, fV1);
                                val = ReverseBytes(val);
                                SetDataUser(h1, &val, 10007, 4);
                                val = (Int32)fV2;
                                val = ReverseBytes(val);
                                SetDataUser(h1, &val, 10009, 4);
                            }
                            //
                            if (ip_ConvRigaASCII_NUM2(out fV1, out fV2, Comando, "Y") == 1)
                            {
                                val = FloatToLong(h1, fV1);
                                val = ReverseBytes(val);
                                SetDataUser(h1, &val, 10008, 4);
                                val = (Int32)fV2;
                                val = ReverseBytes(val);
                                SetDataUser(h1, &val, 10010, 4);
                            }
                            Risposta = "$";
                        }
                        break;
                    // Acceleration request. A positive X value is kept in lastAcc for ListRemove
                    // and turned into 1000 * m_dRapp / (60 * X). With defaults, "@57 X2" gives
                    // 166.67, sets both fitter axes to it and is sent as "G600 X166.67 Y166.67". A
                    // missing or non-positive value sends nothing.
                    case 57:		// richiesta acc
                        {
                            fColloquio = false;
                            if (ip_ConvRigaASCII_NUM(out fV, Comando, "X") == 1)
                            {
                                lastAcc[ASSEX] = fV;
                                if (lastAcc[ASSEX] > 0)
                                {
                                    fV = 1000 * (float)m_dRapp / (60 * lastAcc[ASSEX]);
                                    InterIso.BIARC_SetAccel(fV, ASSEX);
                                    InterIso.BIARC_SetAccel(fV, ASSEY);
                                    Comando = "G600 X" + fV.ToString("0.00") + " Y" + fV.ToString("0.00") + Environment.NewLine;
                                    fColloquio = true;
                                    lastAccSet = fV;
                                }
                            }
                            Risposta = "$";
                        }
                        break;
                    // "@94,angle[,acc]": an angle above 20 keeps the normal fitter threshold,
                    // between 8 and 20 switches to the box threshold, and 8 or less restores the
                    // normal threshold with m_Angolo 30. The given angle goes to user word 12001
                    // and the optional acceleration to 12002. Example: "@94,15,3" picks the box
                    // threshold and writes 15 and 3.
                    case 94:		// Limite di riduzione parametri (R, Feed, ...)
                        {
                            String[] TmpArr = new String[5];
                            TmpArr = Comando.Split(',');

                            if (TmpArr.Length < 2 || !float.TryParse(TmpArr[1], out fV)) fV = 0;
                            int val;
                            val = FloatToLong(h1, fV);
                            val = ReverseBytes(val);

                            Risposta = "$";

                            if (fV > 20)
                            {
                                m_dSogliaG1 = m_dSogliaG1Norm;
                                m_Angolo = fV;
                            }
                            else if (fV > 8)
                            {
                                m_dSogliaG1 = m_dSogliaG1Box;
                                m_Angolo = fV;
                            }
                            else
                            {
                                m_dSogliaG1 = m_dSogliaG1Norm;
                                m_Angolo = 30;
                            }
                            // Angolo soglia
                            if (!SetDataUser(h1, &val, 12001, 4))
                            {
                                return fColloquio;
                            }

                            // Accelerazione
                            if (TmpArr.Length > 2 && TmpArr[2].Length > 0)
                            {
                                if (!float.TryParse(TmpArr[2], out fV)) fV = 0;
                                val = FloatToLong(h1, fV);
                                val = ReverseBytes(val);

                                if (!SetDataUser(h1, &val, 12002, 4))
                                {
                                    return fColloquio;
                                }
                                Risposta = "$";
                            }
                        }
                        break;
                    // "@95,angle" passes the angle to the fitter only when it exceeds m_AngoloMin
                    // (default 5).
                    case 95:        // Limite da raggiungere per riduzione parametri (R)
                        {
                            String[] TmpArr = new String[5];
                            TmpArr = Comando.Split(',');

                            if (TmpArr.Length < 2 || !float.TryParse(TmpArr[1], out fV)) fV = 0;
                            Risposta = "$";

                            if (fV > m_AngoloMin)
                            {
                                InterIso.BIARC_SetAngle(fV);
                            }

                            
                            break;
                        }
                    // "@201,T,L" sets the across and along offsets used by ListRemove; a missing
                    // value becomes 0, e.g. "@201,1.5" sets OffsetT 1.5 and OffsetL 0.
                    case 201:        // raggio ISO compensazione SX e DX
                        {
                            String[] tmp = new String[5];
                            tmp = Comando.Split(',');
                            if (tmp.Length < 2 || !float.TryParse(tmp[1], out OffsetT)) OffsetT = 0;
                            if (tmp.Length < 3 || !float.TryParse(tmp[2], out OffsetL)) OffsetL = 0;

                            Risposta = "$";
                            break;
                        }
                    default:
                        Comando = "";
                        Risposta = "$";
                        fColloquio = false;
                        break;
                }
            }
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "T") == 1)
            {
                // Tool words are acknowledged without sending anything.
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out fV, Comando, "X") == 1 ||
                ip_ConvRigaASCII_NUM(out fV, Comando, "Y") == 1 ||
                ip_ConvRigaASCII_NUM(out fV, Comando, "Z") == 1 ||
                ip_ConvRigaASCII_NUM(out fV, Comando, "W") == 1 ||
                ip_ConvRigaASCII_NUM(out fV, Comando, "F") == 1)
            {
                // A line with only axis or F words is a move in the modal G code kept in lastCmd.
                fColloquio = G0G1(ref Comando, lastCmd);
                if (!fColloquio)
                {
                    Risposta = "$";
                }
            }
            else
            {
                Risposta = "$";
            }
            return fColloquio;
        }

        /// <summary>
        /// Turns the axis and F words of a G00 or G01 line (g is the modal code) into an ISO line
        /// in Comando, or into direct point moves. In work mode, X, Y, Z and W values are rounded
        /// and appended to "G00" or "G01"; otherwise each axis word starts an immediate StartA
        /// move. Returns true when Comando holds something to send.
        /// </summary>
        public static bool G0G1(ref string Comando, Int64 g)
        {
            bool fColloquio = false;
            bool fNoAcc = false;
            string strRet = "G" + g.ToString("00");
            string fStr;
            float fV;
            string cmdIsoFile = "";

            // gestisco feed
            if (ip_ConvRigaASCII_NUM(out fV, Comando, "F") == 1)
            {
                // Feed conversion: F6000 gives 6, doubled to 12. With VMax 10 on X it is clamped
                // to 10, and any result below 1 becomes 1.
                lastVel = fV / 1000;
                UInt32 ovrItem = 0;

                // raddoppio la velocità per migliorare le prestazioni, alcuni PC non rispondono
                lastVel *= 2;
                for (Int16 i = 0; i <= 1; i++)
                {
                    double d = Vmax[i];
                    if (lastVel > d)
                        lastVel = d;
                }
                if (lastVel < 1) lastVel = 1;

                // The fitter is flushed first, so what was fitted so far is emitted before the new
                // velocity is set, and fAddPoint restarts the next run from the last G0 point.
                InterIso_gestioneSvuotamentoBuffer(ref ovrItem);
                fAddPoint = true;

                InterIso.BIARC_SetVeloc(lastVel);
                // fNoAcc marks a G00 with F; such a line carries its F word even if no axis moves.
                fNoAcc = (g == 0);
            }
            // X
            if (ip_ConvRigaASCII_NUM(out fV, Comando, "X") == 1)
            {
                // TOPRECISION rounds half away from zero to PRECISION decimals: with 3, 1.23456
                // gives 1.235 and -1.23456 gives -1.235.
                posX = TOPRECISION(fV);
                // fG01 follows work mode: in work mode the word is appended to the line; otherwise
                // StartA moves the axis at once at lastVel.
                fG01 = GetWork(h1);
                if (fG01)
                {
                    fStr = " X" + posX.ToString(fDEC);
                    strRet = strRet + fStr;
                    // The point report gets "X;" and, with a Y word, Y plus a line end; a line
                    // with X only runs into the next row.
                    cmdIsoFile = cmdIsoFile + posX.ToString(fDEC) + @";";
                    fColloquio = true;
                }
                else
                {
                    StartA(h1, ASSEX, (float)posX, (float)lastVel, 0, 0, 0);
                }
            }
            // Y
            if (ip_ConvRigaASCII_NUM(out fV, Comando, "Y") == 1)
            {
                posY = TOPRECISION(fV);
                fG01 = GetWork(h1);
                if (fG01)
                {
                    fStr = " Y" + posY.ToString(fDEC);
                    strRet = strRet + fStr;
                    cmdIsoFile = cmdIsoFile + posY.ToString(fDEC);// dati x rep.
                    cmdIsoFile += Environment.NewLine;
                    fColloquio = true;
                }
                else
                {
                    StartA(h1, ASSEY, (float)posY, (float)lastVel, 0, 0, 0);
                }
            }
            // Z
            if (ip_ConvRigaASCII_NUM(out fV, Comando, "Z") == 1)
            {
                posZ = TOPRECISION(fV);
                fG01 = GetWork(h1);
                if (fG01)
                {
                    // Z is written as Z for head 0 and as W for head 1. With no head selected the
                    // word is dropped, although the line is still sent. Direct Z and W moves use
                    // lastVel times 1000.
                    fStr = "";
                    if (fTesta == 0)
                    {
                        fStr = " Z" + posZ.ToString(fDEC);
                    }
                    else if (fTesta == 1)
                    {
                        fStr = " W" + posZ.ToString(fDEC);
                    }                    
                    strRet = strRet + fStr;
                    fColloquio = true;
                }
                else
                {
                    if (fTesta == 0)
                    {
                        StartA(h1, ASSEZ, (float)posZ, (float)(lastVel * 1000.0), 0, 0, 0);
                    }
                    else if (fTesta == 1)
                    {
                        StartA(h1, ASSEW, (float)posZ, (float)(lastVel * 1000.0), 0, 0, 0);
                    }                    
                }
                // A Z word clears fG01, so the line goes to the queue instead of the fitter, even
                // when it also has X or Y.
                fG01 = false;

                // After a G00 with Z, lastVel is 0 until the next F, so later lines get no F word
                // from here.
                if (g == 0)
                    lastVel = 0;
            }
            // W
            if (ip_ConvRigaASCII_NUM(out fV, Comando, "W") == 1)
            {
                posW = TOPRECISION(fV);
                fG01 = GetWork(h1);
                if (fG01)
                {
                    fStr = " W" + posW.ToString(fDEC);
                    strRet = strRet + fStr;
                    fColloquio = true;
                }
                else
                {
                    SelectZW(h1, ASSEW);
                    StartA(h1, ASSEW, (float)posW, (float)(lastVel * 1000.0), 0, 0, 0);
                }
                // A W word, like Z, keeps the line out of the fitter.
                fG01 = false;
            }

            if (fColloquio)
            {
                // An F word is added for G01, for a G00 closer than 10 to the last G0 point, or
                // when the line set a new F. Example: G00 from (0,0) to (20,0) without F gets
                // none, while to (5,0) it gets one.
                if (lastVel > 0)
                {
                    double nm = Math.Sqrt((posX - last_g0_posX) * (posX - last_g0_posX) + (posY - last_g0_posY) * (posY - last_g0_posY));
                    if (((g != 0) || (nm < 10)) | fNoAcc)
                    {
                        fNoAcc = false;
                        fStr = " F" + lastVel.ToString(fDEC);
                        strRet = strRet + fStr;
                    }
                }
                Comando = strRet;
                // A G00 becomes the new start point for the fitter and does not go through it.
                if (g == 0)
                {
                    fAddPoint = true;
                    last_g0_posX = posX;
                    last_g0_posY = posY;
                    fG01 = false;
                    if ((fTrajRun) && ((fReportMask & DEF_REPORT_INP) != 0))
                        ReportInp(Comando, true);
                }

                // diminuisco le attese
                tWaitCompare = tWaitCompareDato;
            }
            else
            {
                // A G00 with only F sends just the feed word.
                if (fNoAcc)
                {
                    fColloquio = true;
                    Comando = "F" + lastVel.ToString(fDEC);
                }
            }

            // Appended on every call, even when the text is empty.
            System.IO.File.AppendAllText(REPORTDIR + @"\inPrfPoint.csv", cmdIsoFile);

            return fColloquio;
        }

        /// <summary>
        /// Linear map between -100..100 and the ADC range OvrAdcMin[0]..OvrAdcMax[0]; true maps
        /// host to board and false maps back. With a range of 0..400, 50 maps to 400 * 150 / 200 =
        /// 300, and 300 maps back to 200 * 300 / 400 - 100 = 50.
        /// </summary>
        public static float OvrConvertion(float x, bool op)
        {
            float min_i = 0, max_i = 0, min_f = 0, max_f = 0, ris = 0;

            if (op == SELNOVEL2IN)
            {
                // 400 PLC <--> 100 --> Selnovel
                min_i = -100;
                max_i = 100;
                min_f = OvrAdcMin[0];
                max_f = OvrAdcMax[0];
            }
            else if (op == IN2SELNOVEL)
            {
                // 400 PLC <--> 100 --> Selnovel
                min_i = OvrAdcMin[0];
                max_i = OvrAdcMax[0];
                min_f = -100;
                max_f = 100;
            }
            // An empty source range gives 0 instead of dividing by zero.
            if (max_i != min_i)
            {
                ris = (max_f - min_f) * (x - min_i) / (max_i - min_i) + min_f;
            }
            else
            {
                ris = 0;
            }
            return ris;
        }

        public static Int16 ip_ConvRigaASCII_NUM2(out float var1, out float var2, string str, string key)
        {
            int p;
            Int16 ret = -1;

            var1 = 0;
            var2 = 0;
            if ((p = str.IndexOf(key)) >= 0)
            {
                StringBuilder sb = new StringBuilder();
                Int16 lg = 0;

                p += key.Length;
                //skip spaces
                while (p < str.Length - 1)
                {
                    if (str[p] != ' ')
                        break;
                    p++;
                }
                //end skip spaces
                while (((str.Length > p) && (",.+-1234567890".IndexOfAny(str.Substring(p, 1).ToCharArray()) >= 0)))
                {
                    sb.Append(str[p++]);
                    if (++lg > IP_MAX_STR_ISO)
                        return 0;
                }
                if (lg > 0)
                {
                    String[] parts = Convert.ToString(sb).Split(',');
                    float.TryParse(parts[0], out var1);
                    if (parts.Length > 1) float.TryParse(parts[1], out var2);
                    ret = 1;
                }
                else
                    ret = 0;
            }
            return ret;
        }

        /// <summary>
        /// Finds the first occurrence of key anywhere in str, skips spaces, and collects the
        /// following run of chars from ".+-0123456789". Returns -1 when the key is absent, 0 when
        /// nothing numeric follows or the run is too long, and 1 otherwise, with var parsed from
        /// the run (0 if it does not parse). "G6 X-" with key "X-" gives 0; with "X" it gives 1 and
        /// 0.
        /// </summary>
        public static Int16 ip_ConvRigaASCII_NUM(out float var, string str, string key)
        {
            int p;
            Int16 ret = -1;

            var = 0;
            if ((p = str.IndexOf(key)) >= 0)
            {
                StringBuilder sb = new StringBuilder();
                Int16 lg = 0;

                // The space skipping stops before the last char, so the run always starts inside
                // the string.
                p += key.Length;
                //skip spaces
                while (p < str.Length - 1)
                {
                    if (str[p] != ' ')
                        break;
                    p++;
                }
                //end skip spaces
                while (((str.Length > p) && (".+-1234567890".IndexOfAny(str.Substring(p, 1).ToCharArray()) >= 0)))
                {
                    sb.Append(str[p++]);
                    if (++lg > IP_MAX_STR_ISO)
                        return 0;
                }
                if (lg > 0)
                {
                    float.TryParse(Convert.ToString(sb), out var);
                    ret = 1;
                }
                else
                    ret = 0;
            }
            return ret;
        }

        /// <summary>
        /// Parses key followed by two bracketed numbers, "[n][2]", and maps n to a word index; only
        /// a second index of exactly 2 is accepted. n from 0 to 590 is kept, 991 to 999 becomes 601
        /// to 609, and 600 to 990 becomes 700 to 1090. Anything else returns -1. Example: "%81
        /// E0[995][2]" gives 605, which callers turn into byte offset 2420.
        /// </summary>
        public static Int16 ip_ConvRigaASCII_MAT(out float var, string str, string key)
        {
            int p;
            int q;
            string str1;
            Int16 ret = -1;

            var = 0;
            str1 = str;
            // cerco la chiave
            p = str1.IndexOf(key);
            if (p >= 0)
            {
                // cerco la prima apertura
                p += key.Length;
                if ((p = str1.IndexOf("[", p)) >= 0)
                {
                    // apro la prima parentesi e cerco la chiusura
                    p++;

                    if ((q = str1.IndexOf("]", p)) >= 0)
                    {
                        //variabile in PLC
                        float.TryParse(str1.Substring(p, q - p), out var);

                        p = q + 1;

                        {
                            if ((p = str1.IndexOf("[", p)) >= 0)
                            {
                                p++;
                                if ((q = str1.IndexOf("]", p)) >= 0)
                                {
                                    float temp;
                                    float.TryParse(str1.Substring(p, q - p), out temp);
                                    // The ranges are tested in this order; values from 591 to 599
                                    // and a second index other than 2 fall through with -1.
                                    if (temp == 2)
                                    {
                                        if ((var >= 0) && (var <= 590))
                                        {
                                            ret = 1;
                                        }
                                        else if ((var >= 991) && (var <= 999))
                                        {
                                            var = var - 390;
                                            ret = 1;
                                        }
                                        else if ((var >= 600) && (var <= 990))
                                        {
                                            var = var + 100;
                                            ret = 1;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Returns str without leading and trailing spaces and tabs. An empty or all-blank string
        /// gives "": a reaches the length and b - a + 1 works out to 0.
        /// </summary>
        public static string sb_Trim(string str)
        {
            Int16 a = 0;
            string str1 = str;
            while ((str1.Length > a) && ((str1[a] == ' ') || (str1[a] == '\t')))
            {
                a++;
            }
            int b = str1.Length - 1;
            while ((b > a) && ((str1[b] == ' ') || (str1[b] == '\t')))
            {
                b--;
            }
            Int16 l = (Int16)(b - a + 1);
            return str1.Substring(a, l);
        }
        #endregion

        #region funzioni per il report
        /// <summary>
        /// Each ReportOpen* replaces its writer with a new StreamWriter on the configured path.
        /// append false truncates the file (at connect) and true appends (for the 0x18 rotation).
        /// The Inp, Out and Dbg variants return false instead of throwing when the file cannot be
        /// opened.
        /// </summary>
        private static bool ReportOpenCmd(bool append)
        {
            fpCmd = new StreamWriter(CMDFILE, append);
            return true;
        }
        private static bool ReportOpenInp(bool append)
        {
            try
            {
                fpInp = new StreamWriter(INPFILE, append);
                return true;
            }
            catch
            {
                return false;
            }
        }
        private static bool ReportOpenOut(bool append)
        {
            try
            {
                fpOut = new StreamWriter(OUTFILE, append);
                return true;
            }
            catch
            {
                return false;
            }
        }
        private static bool ReportOpenDbg(bool append)
        {
            try
            {
                fpDbg = new StreamWriter(DBGFILE, append);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Each ReportClose* closes its writer but leaves the field set, so later writes to it fail
        /// inside ReportAdd's try and return false. A null writer returns false.
        /// </summary>
        private static bool ReportCloseCmd()
        {
            bool ret = true;
            if (fpCmd == null)
                ret = false;
            else
            {
                fpCmd.Close();
                fpCmd.Dispose();
            }
            return ret;
        }
        private static bool ReportCloseInp()
        {
            bool ret = true;
            if (fpInp == null)
                ret = false;
            else
            {
                fpInp.Close();
                fpInp.Dispose();
            }
            return ret;
        }
        private static bool ReportCloseOut()
        {
            bool ret = true;
            if (fpOut == null)
                ret = false;
            else
            {
                fpOut.Close();
                fpOut.Dispose();
            }
            return ret;
        }
        private static bool ReportCloseDbg()
        {
            bool ret = true;
            if (fpDbg == null)
                ret = false;
            else
            {
                fpDbg.Close();
                fpDbg.Dispose();
            }
            return ret;
        }

        /// <summary>
        /// Writes one timestamped line, "HH:mm:ss.fff: text", to a report writer; the output report
        /// also gets trajectory and ISO buffer count and free space. With newline set, everything
        /// from the first CR or LF is cut and CRLF appended, so "G01 X1\r\nG04" is logged as "...:
        /// G01 X1". Returns false for a null writer, a repeated line or a failed write.
        /// </summary>
        private static bool ReportAdd(StreamWriter f, string str, bool newline)
        {
            bool ret = true;
            char[] c = { '\r', '\n' };

            if (f == null)
            {
                ret = false;
            }
            else
            {
                // evito il ripetersi del comando
                if (str == StrOldDeb) return false;
                // StrOldDeb is shared by all four reports, so a line identical to the last one
                // written to any report is dropped.
                StrOldDeb = str;

                DateTime dt = System.DateTime.Now;
                if (f == fpOut)
                {
                    str = dt.Hour.ToString("00") + ":" + dt.Minute.ToString("00") + ":" + dt.Second.ToString("00") + "." + dt.Millisecond.ToString("000") + ": " +
                          TrajBufferCount(h1).ToString() + ": " + TrajBufferFree(h1).ToString() + ": " +
                          IsoBufferCount(h1).ToString() + ": " + IsoBufferFree(h1).ToString() + ": " + str;
                }
                else
                {
                    str = dt.Hour.ToString("00") + ":" + dt.Minute.ToString("00") + ":" + dt.Second.ToString("00") + "." + dt.Millisecond.ToString("000") + ": " + str;
                }

                if (newline)
                {
                    int i = str.IndexOfAny(c);
                    if (i >= 0)
                    {
                        str = str.Substring(0, i);
                    }
                    str = str + "\r\n";
                }

                try
                {
                    f.Write(str);
                }
                catch
                {
                    ret = false;
                }
            }
            return ret;
        }

        private static bool ReportAdd(string path, string str, bool newline)
        {
            bool ret = true;
            char[] c = { '\r', '\n' };

            if (path == "")
            {
                ret = false;
            }
            else
            {
                // evito il ripetersi del comando
                if (str == StrOldDeb) return false;
                StrOldDeb = str;

                DateTime dt = System.DateTime.Now;
                if (path.Contains("Out"))
                {
                    str = dt.Hour.ToString("00") + ":" + dt.Minute.ToString("00") + ":" + dt.Second.ToString("00") + "." + dt.Millisecond.ToString("000") + ": " +
                          TrajBufferCount(h1).ToString() + ": " + TrajBufferFree(h1).ToString() + ": " +
                          IsoBufferCount(h1).ToString() + ": " + IsoBufferFree(h1).ToString() + ": " + str;
                }
                else
                {
                    str = dt.Hour.ToString("00") + ":" + dt.Minute.ToString("00") + ":" + dt.Second.ToString("00") + "." + dt.Millisecond.ToString("000") + ": " + str;
                }

                if (newline)
                {
                    int i = str.IndexOfAny(c);
                    if (i >= 0)
                    {
                        str = str.Substring(0, i);
                    }
                    str = str + "\r\n";
                }

                try
                {
                    System.IO.File.AppendAllText(path, str);
                }
                catch
                {
                    ret = false;
                }
            }
            return ret;
        }

        /// <summary>
        /// Appends the text as given, without timestamp or line trimming, to inPrfOut.iso.
        /// </summary>
        private static void ReportAddISO(StreamWriter f, string str, bool newline)
        {
            // per problemi di scrittura da parte di altri processi sposto gli scopi del report su un altro file
            System.IO.File.AppendAllText(REPORTDIR + @"\inPrfOut.iso", str);
        }

        /// <summary>
        /// Logs to the command report through ReportAdd. fReportMask is not checked here, so
        /// callers decide whether to log.
        /// </summary>
        public static bool ReportCmd(string str, bool newline)
        {
            return ReportAdd(fpCmd, str, newline);
        }

        private static bool ReportInp(string str, bool newline)
        {
            return ReportAdd(fpInp, str, newline);
        }

        /// <summary>
        /// Output lines go twice: raw into inPrfOut.iso, then timestamped into the output report.
        /// </summary>
        private static bool ReportOut(string str, bool newline)
        {
            ReportAddISO(fpOutISO, str, newline);
            return ReportAdd(fpOut, str, newline);
        }

        private static bool ReportDbg(string str, bool newline)
        {
            return ReportAdd(fpDbg, str, newline);
        }
        #endregion

        #region funzioni per iso linee
        /// <summary>
        /// Queues one line and then lets ListRemove try to send the oldest. 0x40000000 reports a
        /// queueing failure and 0x80000000 a send failure. Each successful call also counts toward
        /// releasing an interpreter held at job start: with MAX_BUF_START 5, the fifth call after
        /// '\n' calls ResumeInterp.
        /// </summary>
        public static bool InterIso_spedisciComando(string cmd, ref UInt32 Result)
        {
            if ((fReportMask & DEF_REPORT_DBG) != 0)
            {
                dbgStr = String.Format("N{0} {1}", (++isoLineCnt).ToString(), cmd);
                ReportDbg(dbgStr, true);
            }

            // aggiunta list per riordinare comandi ISO in caso di overflow buffer
            if (!ListInsert(ref cmd))
            {
                Result = 0x40000000;
                return false;
            }

            if (!ListRemove())
            {
                Result = 0x80000000;
                return false;
            }
            if ((MAX_BUF_START > 1) && (fInterpSuspended))
            {
                if (++countInterpSuspended >= MAX_BUF_START)
                {
                    ReportCmd("resume", true);
                    ResumeInterp(h1);
                    fInterpSuspended = false;
                    countInterpSuspended = 0;
                }
            }
            return true;
        }

        /// <summary>
        /// Puts a line straight into the board's ISO list. If that fails and the board reports an
        /// error code, Result is 0x10000000. Otherwise the line is appended to ISOFILE, opened on
        /// first use, and a write failure gives 0x40000000.
        /// </summary>
        public static bool InterIso_inserisciComando(string cmd, ref UInt32 Result)
        {
            Int16 size;

            if ((fReportMask & DEF_REPORT_DBG) != 0)
            {
                dbgStr = String.Format("N{0} {1}", (++isoLineCnt).ToString(), cmd);
                ReportDbg(dbgStr, true);
            }

            size = (Int16)cmd.Length;
            if (!AddItemIsoList(h1, cmd, size))
            {
                if (GetLastErrorCode(h1) != 0)
                {
                    Result = 0x10000000;
                    ReportCmd("***** ERROR ACCESSING COMMAND FILE *****", true);
                    return false;
                }
                if (fpQueue == null)
                {
                    fpQueue = new StreamWriter(ISOFILE, false);
                }
                int i = 0;
                do
                {
                    if (fpQueue != null)
                        break;
                } while (++i < 5);
                if (fpQueue == null)
                {
                    Result = 0x20000000;
                    ReportCmd("***** ERROR OPENING COMMAND FILE *****", true);
                    return false;
                }
                try
                {
                    fpQueue.Write(cmd + Environment.NewLine);
                }
                catch
                {
                    Result = 0x40000000;
                    ReportCmd("***** ERROR WRITING COMMAND FILE *****", true);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Hands ISOFILE to the board with SetIsoList, giving 0x80000000 on failure. Like
        /// InterIso_spedisciComando, it counts toward releasing a held interpreter.
        /// </summary>
        public static bool InterIso_spedisciLista(ref UInt32 Result)
        {
            if (!SetIsoList(h1, ISOFILE))
            {
                Result = 0x80000000;
                ReportCmd("***** ERROR SENDING COMMAND FILE *****", true);
                return false;
            }
            if ((MAX_BUF_START > 1) && (fInterpSuspended))
            {
                if (++countInterpSuspended >= MAX_BUF_START)
                {
                    ReportCmd("resume", true);
                    ResumeInterp(h1);
                    fInterpSuspended = false;
                    countInterpSuspended = 0;
                }
            }
            return true;
        }

        /// <summary>
        /// Pulls the fitter's finished output, up to two lines returned as NUL-terminated bytes in
        /// 100-byte buffers, and queues each line through InterIso_spedisciComando. Returns false
        /// as soon as one fails, with Result from that call; a count of 0 or less sends nothing and
        /// returns true.
        /// </summary>
        public static unsafe bool InterIso_scaricaBiarco(ref UInt32 Result)
        {
            StringBuilder sb = new StringBuilder();
            Int32 val;
            string[] str = new string[2];
            byte[] par1 = new byte[ 100];
            byte[] par2 = new byte[ 100];
            Int32 p;

            fixed (byte* p1 = &par1[0])
            {
                fixed (byte* p2 = &par2[0])
                {
                    val = InterIso.BIARC_GetBiarcString(p1, p2); 
                }
            }
            if (val > 0)
            {
                sb.Clear();
                for (int i = 0; i < par1.Length; i++)
                {
                    if (par1[i] == '\0')
                        break;
                    sb.Append(Convert.ToChar(par1[i]));
                }
                str[0] = Convert.ToString(sb);
                sb.Clear();
                for (int i = 0; i < par2.Length; i++)
                {
                    if (par2[i] == '\0')
                        break;
                    sb.Append(Convert.ToChar(par2[i]));
                }
                str[1] = Convert.ToString(sb);
                for (Int16 i = 0; i < val; i++)
                {
                    if (!InterIso_spedisciComando(str[i], ref Result))
                    {
                        return false;
                    }
                    // The report copy is cut at the first CR and framed with asterisks to set
                    // fitted lines apart from host input.
                    if ((fReportMask & (DEF_REPORT_CMD | DEF_REPORT_INP)) > 0)
                    {
                        p = str[i].IndexOf('\r');
                        if (p >= 0)
                        {
                            str[i] = str[i].Substring(0, p);
                        }
                        dbgStr = "<********** " + str[i] + " **********>";
                        if ((fReportMask & DEF_REPORT_CMD) > 0)
                        {
                            ReportCmd(dbgStr, true);
                        }
                        if ((fReportMask & DEF_REPORT_INP) > 0)
                        {
                            ReportInp(dbgStr, true);
                        }
                    }
                }

            }
            return true;
        }

        /// <summary>
        /// Feeds the current point to the fitter and acts on each return code: 1 and 4 download
        /// output, 2 downloads and offers the same point again with the retry flag set, 3 absorbs
        /// the point, 5 flushes the whole fitter. Codes 0 and 1 leave the flag as it was, so after
        /// a 2 the loop repeats until a 3, 4 or 5 comes or a download fails.
        /// </summary>
        public static bool InterIso_gestioneAggiuntaPunto(ref UInt32 Result)
        {
            Int32 r;
            bool what, ok;

            Result = 0;

            // An empty fitter with fAddPoint set is first seeded with the last G0 point, using the
            // same loop, so the fitted path starts where the previous G00 or break ended.
            if (InterIso.BIARC_IsEmpty() && fAddPoint)
            {
                fAddPoint = false;
                what = false;
                ok = true;
                do
                {
                    r = InterIso.BIARC_AddPoint(last_g0_posX, last_g0_posY, what);
                    switch (r)
                    {
                        case 0:		// vision is full - nothing to do
                            break;

                        case 1:
                            ok = InterIso_scaricaBiarco(ref Result);
                            break;

                        case 2:
                            ok = InterIso_scaricaBiarco(ref Result);
                            what = true;
                            break;

                        case 3:		// point is absorbed by previous elements - nothing to do
                            what = false;
                            break;

                        case 4:
                            ok = InterIso_scaricaBiarco(ref Result);
                            what = false;
                            break;

                        case 5:	// memory error
                            ok = InterIso_gestioneSvuotamentoBuffer(ref Result);
                            what = false;
                            break;
                    }
                } while (what && ok);
                if (!ok)
                {
                    return (ok);
                }
            }

            // The current point follows the same code handling; a failure while seeding returns
            // before it is added.
            what = false;
            ok = true;
            do
            {
                r = InterIso.BIARC_AddPoint(posX, posY, what);
                switch (r)
                {
                    case 0:		// vision is full - nothing to do
                        break;
                    case 1:
                        ok = InterIso_scaricaBiarco(ref Result);
                        break;

                    case 2:
                        ok = InterIso_scaricaBiarco(ref Result);
                        what = true;
                        break;

                    case 3:		// point is absorbed by previous elements - nothing to do
                        what = false;
                        break;

                    case 4:
                        ok = InterIso_scaricaBiarco(ref Result);
                        what = false;
                        break;

                    case 5:	// memory error
                        ok = InterIso_gestioneSvuotamentoBuffer(ref Result);
                        what = false;
                        break;
                }
            } while (what && ok);
            // The fitter is told that tangency applies from here; the result is false only if a
            // download or flush failed.
            InterIso.BIARC_SetTangenza(true);

            return ok;
        }

        /// <summary>
        /// Drains the fitter. BIARC_EmptyQueue is called repeatedly, and codes 1, 2, 4 and 7
        /// download output. Only code 6, code 7 after its download, or a failed download ends the
        /// loop; any other code, 0 included, calls again. Returns false only when a download
        /// failed.
        /// </summary>
        public static bool InterIso_gestioneSvuotamentoBuffer(ref UInt32 Result)
        {
            Int32 r;
            bool loop, what;

            Result = 0;

            loop = true;
            what = true;
            do
            {
                r = InterIso.BIARC_EmptyQueue();
                switch (r)
                {
                    case 0:		// queue is empty
                        break;

                    case 1:
                        what = InterIso_scaricaBiarco(ref Result);
                        break;

                    case 2:
                        what = InterIso_scaricaBiarco(ref Result);
                        break;

                    case 4:
                        what = InterIso_scaricaBiarco(ref Result);
                        break;

                    case 6:	// the queue is empty
                        loop = false;
                        break;

                    case 7:	// memory error
                        what = InterIso_scaricaBiarco(ref Result);
                        loop = false;
                        break;
                }
            } while ((loop) && (what));
            return what;
        }
        #endregion

        #region funzioni ListCmd
        /// <summary>
        /// Insert single commnad in array ListCmd
        /// </summary>
        /// <param name="cmd"></param>
        /// <returns></returns>
        public static bool ListInsert(ref string cmd)
        {
            // Keeps the text before the first CR or LF and appends CRLF, so each entry is exactly
            // one line; cmd is updated to the cut text. Example: "G01 X1\r\nG04" queues "G01
            // X1\r\n". Returns false only when an exception occurs, such as with a null cmd.
            try
            {
                char[] c = { '\r', '\n' };
                int i = cmd.IndexOfAny(c);
                if (i >= 0) cmd = cmd.Substring(0, i);
                ListCmd.Add(cmd + "\r\n");
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Invio comandi in attesa al controllo
        /// </summary>
        /// <returns></returns>
        public static bool ListRemove()
        {
            bool Esito = true;
            int i = 0;
            string strVar = string.Empty;
            bool fGrande = false;
            double row = m_RaggioMin;

            if (ListCmd.Count == 0)
                return true;

            if (GetIsoLoading(h1))
                return true;
            //lavora gli assi
            if (GetACalibrationRunning(h1, ASSEX))
                return true;
            if (GetACalibrationRunning(h1, ASSEY))
                return true;
            if (GetACalibrationRunning(h1, ASSEZ))
                return true;
            if (GetACalibrationRunning(h1, ASSEW))
                return true;

            // header file ISO
            strVar = "G600 X0.000 Y0.000" + Environment.NewLine;
            strVar += "G04 F0.5" + Environment.NewLine;
            i = strVar.Length; strVar = string.Empty;

            // una sola istruzione
            if ((ListCmd[0].Length + i) > IsoBufferFree(h1))
                return true;

            // esclude la ripetizione dei comandi
            if ((ListCmd[0] != lastISO) || (!ListCmd[0].Contains("G01")))
            {
                lastISO = ListCmd[0];

                // analizzo ISO
                if ((ListCmd[0].Contains("G02")) || (ListCmd[0].Contains("G03")))
                {
                    // aggiusta la velocità
                    if (ListCmd[0].Contains("A"))
                    {
                        i = ListCmd[0].IndexOf("A");
                        double angolo = double.Parse(ListCmd[0].Substring(i + 1));
                        ListCmd[0] = ListCmd[0].Substring(0, i - 1) + Environment.NewLine;
                        if (lastAcc[ASSEX] > 0)
                        {
                            float fTmp = 1000 * (float)m_dRapp / (60 * lastAcc[ASSEX]);
                            InterIso.BIARC_SetAccel(fTmp, ASSEX);
                            InterIso.BIARC_SetAccel(fTmp, ASSEY);

                            fAccXY = fTmp;
                            if (fAccXY > XYacc)
                                fAccXY = XYacc;
                            if (fAccXY == lastAccSet)
                                fAccXY = 0;
                        }
                    }

                    // analizzo R se presente
                    // cambia la velocità del G2/G3 se il raggio è minore di quello consentito con lo spigolo 45°
                    if (ListCmd[0].Contains("R"))
                    {
                        i = ListCmd[0].IndexOf("R");
                        int ii = ListCmd[0].IndexOf(" ", i);
                        row = Math.Abs(double.Parse(ListCmd[0].Substring(i + 1, ii - i)));
                        if (row < 0.1)
                            goto FINE;

                        if (row < m_RaggioMaxCorre)
                        {
                            fGrande = true;
                        }
                        if ((row > m_RaggioMax) || (row < m_RaggioMinLimite))
                        {
                            i = ListCmd[0].IndexOf("X");
                            ii = ListCmd[0].IndexOf(" ", i);
                            double x = double.Parse(ListCmd[0].Substring(i + 1, ii - i));
                            i = ListCmd[0].IndexOf("Y");
                            ii = ListCmd[0].IndexOf(" ", i);
                            double y = double.Parse(ListCmd[0].Substring(i + 1, ii - i));
                            ListCmd[0] = "G01 X" + x.ToString("0.000") + " Y" + y.ToString("0.000") + Environment.NewLine;
                        }
                    }
                }
                else
                    if (ListCmd[0].Contains("G01"))
                {
                    if (ListCmd[0].Contains("A"))
                    {
                        i = ListCmd[0].IndexOf("A");
                        double angolo = double.Parse(ListCmd[0].Substring(i + 1));
                        ListCmd[0] = ListCmd[0].Substring(0, i - 1) + Environment.NewLine;

                        if (angolo < m_G1Limit)
                        {
                            if (lastAcc[ASSEX] > 0) // cambio lavorazione
                            {
                                float fTmp = 1000 * (float)m_dRapp / (60 * lastAcc[ASSEX]);
                                InterIso.BIARC_SetAccel(fTmp, ASSEX);
                                InterIso.BIARC_SetAccel(fTmp, ASSEY);

                                fAccXY = fTmp;
                                if (fAccXY > XYacc)
                                    fAccXY = XYacc;
                                if (fAccXY == lastAccSet)
                                    fAccXY = 0;
                            }
                        }
                        else
                        {
                            fAccXY = XYacc;
                            if (fAccXY == lastAccSet)
                                fAccXY = 0;
                        }
                    }
                }
                else
                    if (ListCmd[0].Contains("G00"))
                {
                    if (!ListCmd[0].Contains("F"))
                    {
                        fAccXY = XYacc;
                        if (fAccXY == lastAccSet)
                            fAccXY = 0;
                    }
                }
                else
                {
                    i = 0;
                }

                if (ListCmd[0].Contains("F"))
                {
                    if (ListCmd[0].Contains("G01") || ListCmd[0].Contains("G02") || ListCmd[0].Contains("G03"))
                    {
                        // diminuisco velocità in presenza di spigoli
                        if ((fGrande) && (fTangenzialitaOn) && (!fSpeedMode))
                        {
                            fGrande = false;
                            if (m_FeedRed > 1)
                            {
                                i = ListCmd[0].IndexOf("F");
                                double tmp = ((row - m_RaggioMin) / (m_RaggioMaxCorre - m_RaggioMin) * (1 - m_FeedRed) + m_FeedRed);
                                if (tmp > m_FeedRed) tmp = m_FeedRed;
                                double subStrTmp = double.Parse(ListCmd[0].Substring(i + 1));
                                tmp = subStrTmp / tmp;
                                if (tmp < m_FeedMin / 10) tmp = m_FeedMin / 10;
                                ListCmd[0] = ListCmd[0].Substring(0, i - 1) + " F" + tmp.ToString("0.000") + Environment.NewLine;
                            }
                            if (m_AccRed > 1)
                            {
                                if (lastAcc[ASSEX] > 0)
                                {
                                    float fTmp = 1000 * (float)m_dRapp / (60 * lastAcc[ASSEX]);
                                    double tmp = ((row - m_RaggioMin) / (m_RaggioMaxCorre - m_RaggioMin) * (1 - m_AccRed) + m_AccRed);
                                    if (tmp > m_AccRed) tmp = m_AccRed;
                                    fAccXY = fTmp / (float)tmp;
                                    if (fAccXY > XYacc)
                                        fAccXY = XYacc;
                                    if (fAccXY == lastAccSet)
                                        fAccXY = 0;
                                }
                                if (fAccXY > 0)
                                {
                                    strVar = "G600 X" + fAccXY.ToString("0.000") + " Y" + fAccXY.ToString("0.000") + Environment.NewLine;
                                    lastAccSet = fAccXY;
                                    fAccXY = 0;
                                }
                            }
                            if (row < m_RaggioMin)
                            {
                                strVar = "G04 F0.5" + Environment.NewLine;
                            }
                        }
                        else
                        {
                            i = ListCmd[0].IndexOf("F");
                            if ((fTangenzialitaOn) && (!fSpeedMode))
                            {
                                double tmp = double.Parse(ListCmd[0].Substring(i + 1));
                                if (tmp < m_FeedMin)
                                    tmp = m_FeedMin;
                                ListCmd[0] = ListCmd[0].Substring(0, i - 1) + " F" + tmp.ToString("0.000") + Environment.NewLine;
                            }
                            else
                            {
                                ListCmd[0] = ListCmd[0].Substring(0, i - 1) + " F" + lastVel.ToString("0.000") + Environment.NewLine;
                            }
                        }
                    }
                }
                if (fAccXY > 0)
                {
                    strVar = "G600 X" + fAccXY.ToString("0.000") + " Y" + fAccXY.ToString("0.000") + Environment.NewLine;
                    lastAccSet = fAccXY;
                    fAccXY = 0;
                }


                // cambio offset in tempo reale
                if ((fUte45 == 1) || (OffsetL != 0) || (OffsetT != 0))
                {
                    // strVar carries the repositioning G00 below; the pending G600 or dwell is
                    // kept aside and goes in front of the command again.
                    string strPre = strVar;
                    if (ListCmd[0].Contains("G00"))
                    {
                        if (1 == ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X"))
                            if (1 == ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y"))
                                if (1 == ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "Z"))
                                {
                                    XCorreFine = (float)(Xfine + OffsetL * Math.Cos(Zfine * Math.PI / 180) - OffsetT * Math.Sin(Zfine * Math.PI / 180));
                                    YCorreFine = (float)(Yfine + OffsetL * Math.Sin(Zfine * Math.PI / 180) + OffsetT * Math.Cos(Zfine * Math.PI / 180));
                                    ListCmd[0] = "G00X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "Z" + Zfine.ToString("0.000") + Environment.NewLine;
                                    Zfine = (float)(Zfine * Math.PI / 180);
                                }
                                else
                                    if (1 == ip_ConvRigaASCII_NUM(out Zfine, ListCmd[0], "W"))
                                {
                                    XCorreFine = (float)(Xfine + OffsetL * Math.Cos(Zfine * Math.PI / 180) - OffsetT * Math.Sin(Zfine * Math.PI / 180));
                                    YCorreFine = (float)(Yfine + OffsetL * Math.Sin(Zfine * Math.PI / 180) + OffsetT * Math.Cos(Zfine * Math.PI / 180));
                                    ListCmd[0] = "G00X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "W" + Zfine.ToString("0.000") + Environment.NewLine;
                                    Zfine = (float)(Zfine * Math.PI / 180);
                                }
                    }

                    if (ListCmd[0].Contains("G01"))
                    {
                        ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X");
                        ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y");
                        Zfine = (float)Math.Atan2(Yfine - Yini, Xfine - Xini);
                        XCorreIni = (float)(Xini + OffsetL * Math.Cos(Zfine) - OffsetT * Math.Sin(Zfine));
                        YCorreIni = (float)(Yini + OffsetL * Math.Sin(Zfine) + OffsetT * Math.Cos(Zfine));
                        strVar = "G00X" + XCorreIni.ToString("0.000") + "Y" + YCorreIni.ToString("0.000") + Environment.NewLine;
                        if ((XCorreIni != XCorreFine) || (YCorreIni != YCorreFine))
                        {
                            if (inISO && isoFile) fileisodst.Add(strVar);
                            else
                            {
                                Esito = Esito && SetIso(h1, strVar, strVar.Length);
                            }
                            if ((fReportMask & DEF_REPORT_OUT) > 0)
                            {
                                ReportOut(strVar, true);
                            }
                        }
                        XCorreFine = (float)(Xfine + OffsetL * Math.Cos(Zfine) - OffsetT * Math.Sin(Zfine));
                        YCorreFine = (float)(Yfine + OffsetL * Math.Sin(Zfine) + OffsetT * Math.Cos(Zfine));
                        if (1 == ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F"))
                        {
                            ListCmd[0] = "G01X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "F" + feed.ToString("0.000") + Environment.NewLine;
                        }
                        else
                        {
                            ListCmd[0] = "G01X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + Environment.NewLine;
                        }
                    }

                    if (ListCmd[0].Contains("G02"))
                    {
                        ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X");
                        ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y");
                        float rag;
                        ip_ConvRigaASCII_NUM(out rag, ListCmd[0], "R");
                        Point tmp = Centro_Raggio(rag, Xini, Xfine, Yini, Yfine, 0);
                        Zini = (float)Math.Atan2(Yini - (double)tmp.Y / 100, Xini - (double)tmp.X / 100);
                        Zfine = (float)Math.Atan2(Yfine - (double)tmp.Y / 100, Xfine - (double)tmp.X / 100);
                        Zfine = (float)(Math.Asin(Math.Sqrt(Math.Pow(Xini - Xfine, 2) + Math.Pow(Yini - Yfine, 2)) / (2 * (Math.Abs(rag)))) * 2 + Zini);
                        XCorreIni = (float)(Xini + OffsetL * Math.Cos(Zini) - OffsetT * Math.Sin(Zini));
                        YCorreIni = (float)(Yini + OffsetL * Math.Sin(Zini) + OffsetT * Math.Cos(Zini));
                        strVar = "G00X" + XCorreIni.ToString("0.000") + "Y" + YCorreIni.ToString("0.000") + Environment.NewLine;
                        if ((XCorreIni != XCorreFine) || (YCorreIni != YCorreFine))
                        {
                            if (inISO && isoFile) fileisodst.Add(strVar);
                            else
                            {
                                Esito = Esito && SetIso(h1, strVar, strVar.Length);
                            }
                            if ((fReportMask & DEF_REPORT_OUT) > 0)
                            {
                                ReportOut(strVar, true);
                            }
                        }
                        XCorreFine = (float)(Xfine + OffsetL * Math.Cos(Zfine) - OffsetT * Math.Sin(Zfine));
                        YCorreFine = (float)(Yfine + OffsetL * Math.Sin(Zfine) + OffsetT * Math.Cos(Zfine));
                        if (1 == ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F"))
                        {
                            ListCmd[0] = "G02X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "R" + ((Math.Abs(rag) / rag) * (Math.Abs(rag) + OffsetT)).ToString("0.000") + "F" + feed.ToString("0.000") + Environment.NewLine;
                        }
                        else
                        {
                            ListCmd[0] = "G02X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "R" + ((Math.Abs(rag) / rag) * (Math.Abs(rag) + OffsetT)).ToString("0.000") + Environment.NewLine;
                        }
                    }

                    if (ListCmd[0].Contains("G03"))
                    {
                        ip_ConvRigaASCII_NUM(out Xfine, ListCmd[0], "X");
                        ip_ConvRigaASCII_NUM(out Yfine, ListCmd[0], "Y");
                        float rag;
                        ip_ConvRigaASCII_NUM(out rag, ListCmd[0], "R");
                        Point tmp = Centro_Raggio(rag, Xini, Xfine, Yini, Yfine, 1);
                        Zini = (float)Math.Atan2(Yini - (double)tmp.Y / 100, Xini - (double)tmp.X / 100);
                        Zfine = (float)Math.Atan2(Yfine - (double)tmp.Y / 100, Xfine - (double)tmp.X / 100);
                        Zfine = (float)(Zini - (Math.Asin(Math.Sqrt(Math.Pow(Xini - Xfine, 2) + Math.Pow(Yini - Yfine, 2)) / (2 * (Math.Abs(rag))))) * 2);
                        XCorreIni = (float)(Xini + OffsetL * Math.Cos(Zini) - OffsetT * Math.Sin(Zini));
                        YCorreIni = (float)(Yini + OffsetL * Math.Sin(Zini) + OffsetT * Math.Cos(Zini));
                        strVar = "G00X" + XCorreIni.ToString("0.000") + "Y" + YCorreIni.ToString("0.000") + Environment.NewLine;
                        if ((XCorreIni != XCorreFine) || (YCorreIni != YCorreFine))
                        {
                            if (inISO && isoFile) fileisodst.Add(strVar);
                            else
                            {
                                Esito = Esito && SetIso(h1, strVar, strVar.Length);
                            }
                            if ((fReportMask & DEF_REPORT_OUT) > 0)
                            {
                                ReportOut(strVar, true);
                            }
                        }
                        XCorreFine = (float)(Xfine + OffsetL * Math.Cos(Zfine) - OffsetT * Math.Sin(Zfine));
                        YCorreFine = (float)(Yfine + OffsetL * Math.Sin(Zfine) + OffsetT * Math.Cos(Zfine));
                        if (1 == ip_ConvRigaASCII_NUM(out feed, ListCmd[0], "F"))
                        {
                            ListCmd[0] = "G03X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "R" + ((Math.Abs(rag) / rag) * (Math.Abs(rag) + OffsetT)).ToString("0.000") + "F" + feed.ToString("0.000") + Environment.NewLine;
                        }
                        else
                        {
                            ListCmd[0] = "G03X" + XCorreFine.ToString("0.000") + "Y" + YCorreFine.ToString("0.000") + "R" + ((Math.Abs(rag) / rag) * (Math.Abs(rag) + OffsetT)).ToString("0.000") + Environment.NewLine;
                        }
                    }
                    Xini = Xfine;
                    Yini = Yfine;
                    Zini = Zfine;
                    XCorreIni = XCorreFine;
                    YCorreIni = YCorreFine;
                    strVar = strPre;
                }
                if (inISO && isoFile) { fileisodst.Add(strVar + ListCmd[0]); Esito = true; }
                else
                {
                    Esito = Esito && SetIso(h1, strVar + ListCmd[0], strVar.Length + ListCmd[0].Length);
                }
                if ((fReportMask & DEF_REPORT_OUT) > 0)
                {
                    ReportOut(strVar + ListCmd[0], true);
                }
                if (!Esito)
                {
                    ListCmd.Clear();
                    ReportCmd("***** ERROR SENDING COMMAND *****", true);
                    return false;
                }
            }
        
        FINE:
            ListCmd.RemoveAt(0);
            return true;
        }
        #endregion
    }
}
