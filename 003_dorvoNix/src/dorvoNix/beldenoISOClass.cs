/*
 * Holds the static state for driving a motion-control board through a native library. There is one
 * static delegate field per library function, plus the board type, file names, trace writers, INI
 * section managers, and position and run flags that the rest of the partial class reads and
 * writes. The delegate fields start null, so each must be assigned before it is invoked, or the
 * call throws NullReferenceException. Most of them take an IntPtr handle as their first argument,
 * which is the kind of value AddComHandler writes to its out parameter. The helper methods do
 * several small jobs: they turn logical PLC bit and memory names into board-specific numbers,
 * choosing a table from board, _subBoard and Livello; they map input numbers to board codes; they
 * swap byte order; they test and change single bits; and they append lines to a log file.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using System.Net.Sockets;
using Remoto;

namespace dorvoNix
{
  public partial class beldenoISOClass
  {
    #region DELEGATE
    /// <summary>
    /// Like the other version getters here (GetVerDLL, GetVerKernel, GetVerSysLib, GetVerMotLib),
    /// the result arrives as a raw IntPtr, so the marshaller does no string conversion and the
    /// caller must read whatever the pointer refers to.
    /// </summary>
    public delegate IntPtr GetVerSoftDelegate(IntPtr handler);
    public static GetVerSoftDelegate GetVerSoft;

    /// <summary>
    /// The handle is an out parameter, so the native function receives the address of the caller's
    /// IntPtr variable and can write to it.
    /// </summary>
    public delegate bool DelComHandlerDelegate(out IntPtr handler);
    public static DelComHandlerDelegate DelComHandler;

    /// <summary>
    /// GetVerDLL takes no handle, so it can be called before any handle has been obtained.
    /// </summary>
    public delegate IntPtr GetVerDLLDelegate();
    public static GetVerDLLDelegate GetVerDLL;

    public delegate bool CheckComHandlerDelegate(IntPtr handler);
    public static CheckComHandlerDelegate CheckComHandler;

    public delegate int GetLastErrorCodeDelegate(IntPtr handler);
    public static GetLastErrorCodeDelegate GetLastErrorCode;

    public static SetStatsDelegate SetStats;

    /// <summary>
    /// The four 32-bit counters come back through out parameters in one call; the bool result is a
    /// separate status and is not one of the counters.
    /// </summary>
    public delegate bool GetStatsDelegate(IntPtr handler, out UInt32 cntTX, out UInt32 cntRX, out UInt32 cntTO, out UInt32 cntCRC);
    public static GetStatsDelegate GetStats;

    public static SetBoardBootingDelegate SetBoardBooting;

    public static SetBoardResettingDelegate SetBoardResetting;

    public delegate bool GetBoardVersionDelegate(IntPtr handler);
    public static GetBoardVersionDelegate GetBoardVersion;

    public static SetWorkDelegate SetWork;

    /// <summary>
    /// ForceCom takes only an Int16 and no handle, unlike most delegates here.
    /// </summary>
    public delegate void ForceComDelegate(Int16 com);
    public static ForceComDelegate ForceCom;

    /// <summary>
    /// Takes the board type and a text key and writes a handle to its out parameter; handles of
    /// this kind are what the handler-first delegates in this region expect.
    /// </summary>
    public delegate bool AddComHandlerDelegate(TBoardType t, String idKey, out IntPtr handler);
    public static AddComHandlerDelegate AddComHandler;

    public static SetSetupDelegate SetSetup;

    public delegate bool GetSetupDelegate(IntPtr handler);
    public static GetSetupDelegate GetSetup;

    public static SetParamDelegate SetParam;

    public delegate bool GetParamDelegate(IntPtr handler);
    public static GetParamDelegate GetParam;

    public static LoadSetupFileDelegate LoadSetupFile;

    public static SaveSetupFileDelegate SaveSetupFile;

    public static LoadParamFileDelegate LoadParamFile;

    public static SaveParamFileDelegate SaveParamFile;

    public delegate bool FormSetupParamDelegate(IntPtr handler, IntPtr MainApp, String nameSetup, String nameParam, bool nocheck, bool ftouch);
    public static FormSetupParamDelegate FormSetupParam;

    public static SetDataMemDelegate SetDataMem;

    /// <summary>
    /// Unsafe because it takes a raw void* buffer; the caller must point it at memory that stays
    /// fixed for the call (a fixed block or stack memory) and is large enough for size bytes, since
    /// nothing on the managed side checks the length.
    /// </summary>
    public unsafe delegate bool GetDataMemDelegate(IntPtr handler, void *data, Int32 offset, Int32 size);
    public static GetDataMemDelegate GetDataMem;

    public static SetDataUserDelegate SetDataUser;

    /// <summary>
    /// Same pointer, offset and size contract as GetDataMem, so the same buffer rules apply.
    /// </summary>
    public unsafe delegate bool GetDataUserDelegate(IntPtr handler, void *data, Int32 offset, Int32 size);
    public static GetDataUserDelegate GetDataUser;

    /// <summary>
    /// The bit's value comes back through the bool* argument, while the return value is a separate
    /// status; the caller passes the address of a local bool.
    /// </summary>
    public unsafe delegate bool GetPLCBitDelegate(IntPtr handler, int mem, bool* state);
    public static GetPLCBitDelegate GetPLCBit;

    public static SetPLCBitDelegate SetPLCBit;

    public static ResetPLCBitDelegate ResetPLCBit;

    public static ResetUserMemoryDelegate ResetUserMemory;

    public delegate bool ClearPLCMemDelegate(IntPtr handler);
    public static ClearPLCMemDelegate ClearPLCMem;

    public static SetOutputDelegate SetOutput;

    public static SetDecimalsDelegate SetDecimals;

    public delegate IntPtr GetVerKernelDelegate(IntPtr handler);
    public static GetVerKernelDelegate GetVerKernel;

    public delegate IntPtr GetVerSysLibDelegate(IntPtr handler);
    public static GetVerSysLibDelegate GetVerSysLib;

    public delegate IntPtr GetSerialNumberDelegate(IntPtr handler);
    public static GetSerialNumberDelegate GetSerialNumber;

    public delegate IntPtr GetLinkParamDelegate(IntPtr handler);
    public static GetLinkParamDelegate GetLinkParam;

    public delegate bool GetEmergencyDelegate(IntPtr handler);
    public static GetEmergencyDelegate GetEmergency;

    /// <summary>
    /// The UInt32 result and the value written through extended can be tested bit by bit with the
    /// uint read_bit overload below.
    /// </summary>
    public unsafe delegate UInt32 GetEmergencyListDelegate(IntPtr handler, UInt32* extended);
    public static GetEmergencyListDelegate GetEmergencyList;

    /// <summary>
    /// Same shape as GetEmergencyList, but the extended value is 64-bit; the UInt64 read_bit
    /// overload reaches its bits 32 to 63.
    /// </summary>
    public unsafe delegate UInt32 GetEmergencyListSpecialDelegate(IntPtr handler, UInt64* extended);
    public static GetEmergencyListSpecialDelegate GetEmergencyListSpecial;

    public delegate bool GetBoardSerialDelegate(IntPtr handler);
    public static GetBoardSerialDelegate GetBoardSerial;

    public delegate bool GetWorkDelegate(IntPtr handler);
    public static GetWorkDelegate GetWork;

    public static SetPVTDelegate SetPVT;

    public static SetHwOverrideDelegate SetHwOverride;

    public delegate bool GetHwOverrideDelegate(IntPtr handler, UInt16 i);
    public static GetHwOverrideDelegate GetHwOverride;

    public static SetOverrideValueDelegate SetOverrideValue;

    public delegate UInt16 GetOverrideValueDelegate(IntPtr handler, UInt16 i);
    public static GetOverrideValueDelegate GetOverrideValue;

    public static PauseOverrideDelegate PauseOverride;

    public static ResumeOverrideDelegate ResumeOverride;

    public delegate bool GetOutputDelegate(IntPtr handler, UInt16 n);
    public static GetOutputDelegate GetOutput;

    public delegate byte GetOutputByteDelegate(IntPtr handler, UInt16 i);
    public static GetOutputByteDelegate GetOutputByte;

    public static SetOutputMaskDelegate SetOutputMask;

    public delegate bool GetOutputMaskDelegate(IntPtr handler, UInt16 i);
    public static GetOutputMaskDelegate GetOutputMask;

    public delegate bool GetInputDelegate(IntPtr handler, UInt16 n);
    public static GetInputDelegate GetInput;

    public delegate byte GetInputByteDelegate(IntPtr handler, UInt16 n);
    public static GetInputByteDelegate GetInputByte;

    public static SetInputMaskDelegate SetInputMask;

    public delegate bool GetInputMaskDelegate(IntPtr handler, UInt16 i);
    public static GetInputMaskDelegate GetInputMask;

    public static ResetAErrorDelegate ResetAError;

    public static SetAEnableDelegate SetAEnable;

    public delegate bool GetAEnableDelegate(IntPtr handler, UInt16 i);
    public static GetAEnableDelegate GetAEnable;

    public static PresetADelegate PresetA;

    public static SetACalibrationDelegate SetACalibration;

    public delegate bool GetACalibrationDelegate(IntPtr handler, UInt16 i);
    public static GetACalibrationDelegate GetACalibration;

    public delegate bool GetACalibrationRunningDelegate(IntPtr handler, UInt16 i);
    public static GetACalibrationRunningDelegate GetACalibrationRunning;

    public static SetACalibrationParamDelegate SetACalibrationParam;

    public static StartJogDelegate StartJog;

    public static StopJogDelegate StopJog;

    public delegate bool GetJogDelegate(IntPtr handler, UInt16 i);
    public static GetJogDelegate GetJog;

    public static StartADelegate StartA;

    public static StopADelegate StopA;

    public static StopAEDelegate StopAE;

    public static StopAllDelegate StopAll;

    public static SuspendInterpDelegate SuspendInterp;

    public static ResumeInterpDelegate ResumeInterp;

    public static ResetExecutedDelegate ResetExecuted;

    public static ResetHoldDelegate ResetHold;

    public static SetIsoDelegate SetIso;

    public static SetIsoListDelegate SetIsoList;

    public static ResetIsoListDelegate ResetIsoList;

    public delegate bool GetIsoLoadingDelegate(IntPtr handler);
    public static GetIsoLoadingDelegate GetIsoLoading;

    public delegate UInt32 GetIsoProgressDelegate(IntPtr handler);
    public static GetIsoProgressDelegate GetIsoProgress;

    public delegate bool AddItemIsoListDelegate(IntPtr handler, String line, Int32 size);
    public static AddItemIsoListDelegate AddItemIsoList;

    public delegate bool GetARunningDelegate(IntPtr handler, UInt16 i);
    public static GetARunningDelegate GetARunning;

    public delegate bool GetAInPosDelegate(IntPtr handler, UInt16 i);
    public static GetAInPosDelegate GetAInPos;

    public delegate bool GetAInTolDelegate(IntPtr handler, UInt16 i);
    public static GetAInTolDelegate GetAInTol;

    public delegate float GetAPosDelegate(IntPtr handler, UInt16 i);
    public static GetAPosDelegate GetAPos;

    public delegate float GetAVelDelegate(IntPtr handler, UInt16 i);
    public static GetAVelDelegate GetAVel;

    public delegate float GetAAccDelegate(IntPtr handler, UInt16 i);
    public static GetAAccDelegate GetAAcc;

    public delegate float GetAErrDelegate(IntPtr handler, UInt16 i);
    public static GetAErrDelegate GetAErr;

    public delegate Int32 GetAOutDelegate(IntPtr handler, UInt16 i);
    public static GetAOutDelegate GetAOut;

    public delegate UInt16 GetAdcDelegate(IntPtr handler, UInt16 i);
    public static GetAdcDelegate GetAdc;

    public delegate Int32 GetAuxAdcDelegate(IntPtr handler, UInt16 i);
    public static GetAuxAdcDelegate GetAuxAdc;

    public delegate Int32 GetAuxDacDelegate(IntPtr handler, UInt16 i);
    public static GetAuxDacDelegate GetAuxDac;

    public static IsoBufferCountDelegate IsoBufferCount;

    public static IsoBufferMaxDelegate IsoBufferMax;

    public static IsoBufferFreeDelegate IsoBufferFree;

    public static ProgBufferCountDelegate ProgBufferCount;

    public static ProgBufferMaxDelegate ProgBufferMax;

    public static ProgBufferFreeDelegate ProgBufferFree;

    public static TrajBufferCountDelegate TrajBufferCount;

    public static TrajBufferMaxDelegate TrajBufferMax;

    public static TrajBufferFreeDelegate TrajBufferFree;

    public delegate bool GetInterpOnDelegate(IntPtr handler);
    public static GetInterpOnDelegate GetInterpOn;

    public delegate bool GetInterpRunDelegate(IntPtr handler);
    public static GetInterpRunDelegate GetInterpRun;

    public delegate bool GetInterpEndDelegate(IntPtr handler);
    public static GetInterpEndDelegate GetInterpEnd;

    public delegate bool GetInterpEmptyDelegate(IntPtr handler);
    public static GetInterpEmptyDelegate GetInterpEmpty;

    public delegate bool GetInterpHoldDelegate(IntPtr handler);
    public static GetInterpHoldDelegate GetInterpHold;

    public delegate bool GetInterpUpDownDelegate(IntPtr handler);
    public static GetInterpUpDownDelegate GetInterpUpDown;

    public delegate bool GetInterpBreakPointDelegate(IntPtr handler);
    public static GetInterpBreakPointDelegate GetInterpBreakPoint;

    public delegate Int16 GetIsoErrorClassDelegate(IntPtr handler);
    public static GetIsoErrorClassDelegate GetIsoErrorClass;

    public delegate Int16 GetIsoErrorCodeDelegate(IntPtr handler);
    public static GetIsoErrorCodeDelegate GetIsoErrorCode;

    public delegate Int16 GetIsoErrorValueDelegate(IntPtr handler);
    public static GetIsoErrorValueDelegate GetIsoErrorValue;

    public delegate UInt32 GetIsoErrorIsoLineDelegate(IntPtr handler);
    public static GetIsoErrorIsoLineDelegate GetIsoErrorIsoLine;

    public static ReadInfoDelegate ReadInfo;

    public static ReadInfoExtendedDelegate ReadInfoExtended;

    public static ReadInfoAxisDelegate ReadInfoAxis;

    public delegate int FloatToLongDelegate(IntPtr handler, float x);
    public static FloatToLongDelegate FloatToLong;

    public static LongToFloatDelegate LongToFloat;

    public static TrajStartDelayDelegate TrajStartDelay;

    public static TrajGetEntityDelegate TrajGetEntity;

    public static TrajSetCyclePollingDelegate TrajSetCyclePolling;

    public static TrajSetCycleInterruptDelegate TrajSetCycleInterrupt;

    public delegate bool DEBUG_SetCalibrationStateDelegate(IntPtr handler, UInt16 i, bool on);
    public static DEBUG_SetCalibrationStateDelegate DEBUG_SetCalibrationState;

    public static SelectZWDelegate SelectZW;

    /// <summary>
    /// An int[] is blittable, so the marshaller pins it and passes the address of its first
    /// element; anything the native side writes lands directly in the caller's array, which must be
    /// allocated and large enough beforehand.
    /// </summary>
    public delegate int GetErrorCodesDelegate(IntPtr handler, short ch, int[] param);
    public static GetErrorCodesDelegate GetErrorCodes;

    public static SetOutputAxeDelegate SetOutputAxe;

    public delegate bool GetOutputAxeDelegate(IntPtr handler, UInt16 axe, int i);
    public static GetOutputAxeDelegate GetOutputAxe;

    public static SetOutputAxeMaskDelegate SetOutputAxeMask;

    public delegate bool GetOutputAxeMaskDelegate(IntPtr handler, UInt16 axe, int i);
    public static GetOutputAxeMaskDelegate GetOutputAxeMask;

    public delegate bool GetInputAxeDelegate(IntPtr handler, UInt16 axe, int i);
    public static GetInputAxeDelegate GetInputAxe;

    public static SetInputAxeMaskDelegate SetInputAxeMask;

    public delegate bool GetInputAxeMaskDelegate(IntPtr handler, UInt16 axe, int i);
    public static GetInputAxeMaskDelegate GetInputAxeMask;

    public delegate IntPtr GetVerMotLibDelegate(IntPtr handler);
    public static GetVerMotLibDelegate GetVerMotLib;

    public static SetBlockedCmdDelegate SetBlockedCmd;

    public delegate bool GetBlockedCmdDelegate(IntPtr handler);
    public static GetBlockedCmdDelegate GetBlockedCmd;

    public delegate bool GetInitDoneDelegate(IntPtr handler);
    public static GetInitDoneDelegate GetInitDone;

    public static SetOverrideScaleDelegate SetOverrideScale;

    /// <summary>
    /// The scale comes back through a float* rather than the return value; the caller passes the
    /// address of a local float.
    /// </summary>
    public unsafe delegate bool GetOverrideScaleDelegate(IntPtr handler, float* scale);
    public static GetOverrideScaleDelegate GetOverrideScale;

    public static SetAxisPhyDelegate SetAxisPhy;

    public static SetAxisIntDelegate SetAxisInt;

    public static SetAxisOffsetDelegate SetAxisOffset;

    public unsafe delegate bool GetAxisOffsetDelegate(IntPtr handler, Int16 i, float* offset);
    public static GetAxisOffsetDelegate GetAxisOffset;

    public static ResetPLCMemoryDelegate ResetPLCMemory;

    public static PLCSetMemDelegate PLCSetMem;

    public static PLCGetMemDelegate PLCGetMem;

    public static PLCGetBitDelegate PLCGetBit;

    public static PLCSetBitDelegate PLCSetBit;

    public static PLCResetBitDelegate PLCResetBit;

    public static PLCNotBitDelegate PLCNotBit;

    public delegate float GetFeedDelegate(IntPtr handler);
    public static GetFeedDelegate GetFeed;

    public static SetInputEmergencyMaskDelegate SetInputEmergencyMask;

    /// <summary>
    /// Like GetPLCBit, the latch state for index i is written through a bool* and the return value
    /// is a separate status.
    /// </summary>
    public unsafe delegate bool GetEmergencyLatchDelegate(IntPtr handler, short i, bool* state);
    public static GetEmergencyLatchDelegate GetEmergencyLatch;

    public static SetEmergencyLatchDelegate SetEmergencyLatch;

    public static SetACalibrationStopDelegate SetACalibrationStop;

    public static SetACalibrationTimeImpegnoDelegate SetACalibrationTimeImpegno;

    public static SetACalibrationTimeRilascioDelegate SetACalibrationTimeRilascio;

    public static ResetErrorDelegate ResetError;

    public static SetTastTabDelegate SetTastTab;

    /// <summary>
    /// Six results for entry i come back through six separate pointers, so the caller passes the
    /// addresses of six locals of the matching types (Int16 and float).
    /// </summary>
    public unsafe delegate bool GetTastTabDelegate(IntPtr handler, Int16 i, Int16* dirOn, float* velOn, Int16* dirOff, float* velOff, Int16* nInp, Int16* nAxe);
    public static GetTastTabDelegate GetTastTab;

    /// <summary>
    /// Returns its length through a float*; GetProbeZeroSync below has no pointer argument and only
    /// a bool result.
    /// </summary>
    public unsafe delegate bool GetProbeZeroDelegate(IntPtr handler, float* len);
    public static GetProbeZeroDelegate GetProbeZero;

    public delegate bool GetProbeZeroSyncDelegate(IntPtr handler);
    public static GetProbeZeroSyncDelegate GetProbeZeroSync;

    public static Tastatura_SetDelegate Tastatura_Set;

    public static Tastatura_GetPosDelegate Tastatura_GetPos;

    /// <summary>
    /// Same pointer contract as GetProbeZero, with GetProbeSync as its pointer-free counterpart.
    /// </summary>
    public unsafe delegate bool GetProbeDelegate(IntPtr handler, float* len);
    public static GetProbeDelegate GetProbe;

    public delegate bool GetProbeSyncDelegate(IntPtr handler);
    public static GetProbeSyncDelegate GetProbeSync;
    #endregion DELEGATE

    #region DEFINES
    /// <summary>
    /// Read by Bit2Bit and Mem2Mem to pick a PLC numbering table; for a board type they do not
    /// list, both return 0.
    /// </summary>
    public static TBoardType board;
    /// <summary>
    /// Consulted by Bit2Bit and Mem2Mem only when board is BOARDTYPE_T1100_6_EXT_IP or
    /// BOARDTYPE_EI0400_EXT_IP.
    /// </summary>
    public static TBoardType _subBoard;

    public static IntPtr module;
    public static IntPtr module1;

    public static System.Threading.Thread ISOThread;
    public static float XYacc;
    public static float XYdec;

    private static System.Threading.Thread PLC_Thread;

    private static float mmZ = 1.0f;

    #region FILE

    /// <summary>
    /// Empty by default; the file names below are bare relative names, resolved against the
    /// process's current directory unless they are combined with a base folder.
    /// </summary>
    public static string APPLICATIONDIR = "";
    /// <summary>
    /// Log builds its path from this value, so changing it moves the log file; the folder must
    /// already exist, because StreamWriter does not create directories.
    /// </summary>
    public static string REPORTDIR = @"Report";

    public static string ISOFILE = @"profili2D_for.iso";
    public static string CMDFILE = @"trace_cmd.iso";
    public static string INPFILE = @"trace_inp.iso";
    public static string OUTFILE = @"trace_out.iso";
    public static string DBGFILE = @"trace_dbg.iso";
    public static string OUTFILEISO = @"outiso.txt";
    public static string OUTFILERUN = @"beldenoRun.out.txt";
    public static string POINTFILE = @"ISOPoint.csv";
    public static string STATISTICFILE = @"statistic.ini";
    public static string TRACEFILE = @"trace.iso";

    /// <summary>
    /// These paths start empty; passing an empty path to a StreamWriter constructor throws
    /// ArgumentException, so they must be set before any file is opened with them.
    /// </summary>
    public static string STATISTICFILECSV = @"";
    public static string STATISTICFILECSVSINGLE = @"";
    public static string BASESTATISTICFILECSV = @"";
    public static string BASESTATISTICFILECSVSINGLE = @"";
    public static string BASETEMPFILE = @"";

    public static string cfgFile = @"";
    public static string parFile = @"";
    public static string biarcFile = @"";
    public static string sistemaFile = @"";

    public static string configuraFile = @"";

    public static string configuraFileXML = @"";
    public static string correzioniFileXML = @"";
    public static LansaTra.Configurazione configurazioneBeldeno;
    public static LansaTra.Correzioni correzioniMDB;

    #endregion FILE

    #region FILESTREAM
    /// <summary>
    /// Every trace writer starts null, so code that writes through one must open it first or check
    /// it for null.
    /// </summary>
    private static System.IO.StreamWriter fpCmd = null;
    private static System.IO.StreamWriter fpInp = null;
    private static System.IO.StreamWriter fpOut = null;
    private static System.IO.StreamWriter fpDbg = null;
    public static System.IO.StreamWriter fpPoint = null;
    private static System.IO.StreamWriter fTrace = null;
    public static System.IO.StreamWriter fpQueue = null;
    #endregion FILESTREAM

    #region FILEINI
    /// <summary>
    /// Each manager is built with its section name during type initialization, which runs before
    /// the first access to any static member of the class.
    /// </summary>
    public static ManagementINI pINI_PARAM = new ManagementINI("PARAM");
    public static ManagementINI pINI_CONFIG = new ManagementINI("CONFIG");
    public static ManagementINI pINI_BIARC = new ManagementINI("BIARC");
    public static ManagementINI pINI_SISTEMA = new ManagementINI("SISTEMA");
    public static ManagementINI pINI_STAT = new ManagementINI("STATISTIC");
    public static ManagementINI pINI_CONFIGURA = new ManagementINI("CONFIGURA");
    #endregion FILEINI

    private static string Versioni;
    private static string FirmWareVer;
    private static string InDllVer;

    public static IntPtr h1 = IntPtr.Zero;
    public static IntPtr h_exp = IntPtr.Zero; //Task SCM
    public static IntPtr h_expIO1 = IntPtr.Zero; //Task IOMst

    /// <summary>
    /// All 32 flags start clear; the uint overloads of read_bit, set_bit and clear_bit below work
    /// on masks of this width.
    /// </summary>
    private static UInt32 fReportMask = 0x00000000;

    private static string OldComando;
    private static bool fStartUp = false;
    private static bool fForceWrite = false; // Scrittura forzata

    private static bool fG01 = true;
    private static bool fAddPoint = false;

    public static bool fTangenzialitaOn = false;

    public static double posX = 0;
    public static double last_g0_posX = 0;
    public static double posY = 0;
    public static double last_g0_posY = 0;
    private static double posZ = 0;
    private static double posW = 0;
    private static double posC = 0;
    private static double posU = 0;
    private static double posV = 0;
    private static double posB = 0;

    private static Int64 lastCmd;
    private static double lastVel;
    private static double lastVelRot;
    public static float lastOvr;
    private static float ovr;

    public static bool fTrajRun;
    public static UInt32 tTrajRun;
    private static bool fTrajRunPrint;

    public static bool fWaitEnd;
    public static int tWaitEnd;
    private static bool fWaitEndPrint;

    public static UInt32 tWaitCompare;
    public static bool fFigura;

    private static int isoLineCnt;

    private static string dbgStr;

    #region VARIABILI DI FILE
    private static bool fFirstSuspend = true;
    private static bool fInterpSuspended = false;
    private static int countInterpSuspended = 0;
    #endregion

    #region EMULATION-SERVER
    public static TCP ServerTCP;
    public static NetworkStream clientStream;
    public static string pathExe;
    #endregion EMULATION-SERVER

    private static String s_old;
    private static String OldCommand;

    public static Int64 dTimePLC;

    public static string ErrCodeExtra;

    public static ProbeTab_t ProbeDat;

    /// <summary>
    /// 6000.0f * 166.0f evaluates to 996000.
    /// </summary>
    public static float Vxy = 6000.0f * 166.0f;

    public static int MaxIsoLenght = 0;
    public static int ProgressIsoLenght = 0;

    /// <summary>
    /// Because this is const, the value 32 is copied into any assembly that references it when that
    /// assembly is built.
    /// </summary>
    public const int statOutputMax = 32;
    public static STAT statistiche;
    public static STAT statisticheSingle;

    public static int speedM;

    private static bool connected;

    internal static int fCountG1Biarc;

    // Pedana
    public static COIL coil = new COIL();

    #endregion DEFINES

    #region IMPORT-API-WIN-LIBRARY
    /// <summary>
    /// Resets the C runtime floating-point state through msvcr100 (Cdecl, the C runtime export).
    /// </summary>
    [DllImport("msvcr100.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "_fpreset")]
    private static extern int _fpresetCrt();

    /// <summary>
    /// Where msvcr100 is not there (no Windows C runtime) there is no FPU state of its own to
    /// reset, and the call does nothing.
    /// </summary>
    public static int _fpreset()
    {
      // The P/Invoke target is resolved on the first call, so a missing library or entry point
      // shows up here as an exception, which is mapped to 0, rather than when the class loads.
      try { return _fpresetCrt(); }
      catch (DllNotFoundException) { return 0; }
      catch (EntryPointNotFoundException) { return 0; }
    }

    /// <summary>
    /// SetLastError = true keeps the Win32 error code, so Marshal.GetLastWin32Error can report why
    /// LoadLibrary returned IntPtr.Zero.
    /// </summary>
    [DllImport("kernel32.dll", SetLastError = true)]
    public static extern IntPtr LoadLibrary(String lib);

    /// <summary>
    /// Declared void, so the native BOOL result is discarded; the saved last error is the only
    /// trace of a failed call.
    /// </summary>
    [DllImport("kernel32.dll", SetLastError = true)]
    public static extern void FreeLibrary(IntPtr module);

    /// <summary>
    /// The default ANSI CharSet suits GetProcAddress, which takes an ANSI name. It returns
    /// IntPtr.Zero when the name is not exported, and a non-zero result can be turned into one of
    /// the delegate types above with Marshal.GetDelegateForFunctionPointer.
    /// </summary>
    [DllImport("kernel32.dll", SetLastError = true)]
    public static extern IntPtr GetProcAddress(IntPtr module, string proc);
    #endregion IMPORT-API-WIN-LIBRARY

    #region BINARY
    /// <summary>
    /// Writes buff into tmp of one InvW, copies its b2 into b1 and its b1 into b2 of a second InvW,
    /// and returns the second one's tmp. If b1 and b2 overlay the bytes of tmp, 0x1234 comes back
    /// as 0x3412.
    /// </summary>
    public static short ReverseBytes(short buff)
    {
      InvW w1 = new InvW();
      InvW w2 = new InvW();

      w1.tmp = buff;

      w2.b1 = w1.b2;
      w2.b2 = w1.b1;

      return w2.tmp;
    }

    /// <summary>
    /// Same scheme over four bytes: b1 swaps with b4 and b2 swaps with b3. With the same overlay
    /// layout, 0x11223344 becomes 0x44332211.
    /// </summary>
    public static int ReverseBytes(int buff)
    {
      InvDW w1 = new InvDW();
      InvDW w2 = new InvDW();

      w1.tmp = buff;

      w2.b4 = w1.b1;
      w2.b3 = w1.b2;
      w2.b2 = w1.b3;
      w2.b1 = w1.b4;

      return w2.tmp;
    }
    #endregion BINARY

    #region LOG
    /// <summary>
    /// Opens the file in append mode on every call, writes one line, and closes it again.
    /// Exceptions from the constructor, such as a missing Report folder, reach the caller, because
    /// nothing here catches them.
    /// </summary>
    public static void Log(String msg)
    {
      //Accorciato la creazione dell'istanza dove fare il log
      TextWriter tw = new StreamWriter(REPORTDIR + @"//Log.txt", true);
      // DateTime.ToString() with no argument uses the current culture's format, so the timestamp
      // layout depends on the machine's settings.
      tw.WriteLine((DateTime.Now).ToString() + "-" + msg);
      // Closing flushes the line and releases the file, so the next call can open it again in
      // append mode.
      tw.Close();
    }
    #endregion LOG

    #region BIT/MEM
    /// <summary>
    /// Casts the plcBit_V1 member that has the same name as the logical plcBit member; the switch
    /// covers 26 members.
    /// </summary>
    public static int GetBitV1(plcBit n)
    {
      switch (n)
      {
        case plcBit.B_INGRESSI: return (int)plcBit_V1.B_INGRESSI;
        case plcBit.B_TESTA_ALTA_1: return (int)plcBit_V1.B_TESTA_ALTA_1;
        case plcBit.B_TESTA_ALTA_2: return (int)plcBit_V1.B_TESTA_ALTA_2;
        case plcBit.B_BARRIERE: return (int)plcBit_V1.B_BARRIERE;
        case plcBit.B_PEDANA: return (int)plcBit_V1.B_PEDANA;
        case plcBit.B_SISTEMA: return (int)plcBit_V1.B_SISTEMA;
        case plcBit.B_FRESA: return (int)plcBit_V1.B_FRESA;
        case plcBit.B_GEMINUS: return (int)plcBit_V1.B_GEMINUS;
        case plcBit.B_STATUS_PAUSA: return (int)plcBit_V1.B_STATUS_PAUSA;
        case plcBit.B_MESSAGE: return (int)plcBit_V1.B_MESSAGE;
        case plcBit.B_RIC_PAUSA_FINE_PEZZO: return (int)plcBit_V1.B_RIC_PAUSA_FINE_PEZZO;
        case plcBit.B_PAUSA_FINE_PEZZO: return (int)plcBit_V1.B_PAUSA_FINE_PEZZO;
        case plcBit.B_TIME_COOL_SP_ON: return (int)plcBit_V1.B_TIME_COOL_SP_ON;
        case plcBit.B_TIME_COOL_SP_OFF: return (int)plcBit_V1.B_TIME_COOL_SP_OFF;
        case plcBit.B_ATTESA_TASTATURA: return (int)plcBit_V1.B_ATTESA_TASTATURA;
        case plcBit.B_SINK: return (int)plcBit_V1.B_SINK;
        case plcBit.B_STATUS_PAUSA_VUOTO: return (int)plcBit_V1.B_STATUS_PAUSA_VUOTO;
        case plcBit.B_M46: return (int)plcBit_V1.B_M46;
        case plcBit.B_2ND_POMPA: return (int)plcBit_V1.B_2ND_POMPA;
        case plcBit.B_SISTEMA_PLUS: return (int)plcBit_V1.B_SISTEMA_PLUS;
        case plcBit.B_CONFIG_CHANGE: return (int)plcBit_V1.B_CONFIG_CHANGE;
        case plcBit.B_CHECK_TPOMPA: return (int)plcBit_V1.B_CHECK_TPOMPA;
        case plcBit.B_CHECK_LIMIT_TRATTO: return (int)plcBit_V1.B_CHECK_LIMIT_TRATTO;
        case plcBit.B_VSERIES: return (int)plcBit_V1.B_VSERIES;
        case plcBit.B_DIS_INVERTER: return (int)plcBit_V1.B_DIS_INVERTER;
        // The logical B_COIL bit maps to the board's B_COIL entry. GetBitV2 does the same.
        case plcBit.B_COIL: return (int)plcBit_V1.B_COIL;

        // Any plcBit member not listed above yields 0, the same value Bit2Bit returns when no
        // table applies.
        default: return 0;
      }
    }
    /// <summary>
    /// Covers the same 26 plcBit members as GetBitV1, but takes their numbers from plcBit_V2.
    /// </summary>
    public static int GetBitV2(plcBit n)
    {
      switch (n)
      {
        case plcBit.B_INGRESSI: return (int)plcBit_V2.B_INGRESSI;
        case plcBit.B_TESTA_ALTA_1: return (int)plcBit_V2.B_TESTA_ALTA_1;
        case plcBit.B_TESTA_ALTA_2: return (int)plcBit_V2.B_TESTA_ALTA_2;
        case plcBit.B_BARRIERE: return (int)plcBit_V2.B_BARRIERE;
        case plcBit.B_PEDANA: return (int)plcBit_V2.B_PEDANA;
        case plcBit.B_SISTEMA: return (int)plcBit_V2.B_SISTEMA;
        case plcBit.B_FRESA: return (int)plcBit_V2.B_FRESA;
        case plcBit.B_GEMINUS: return (int)plcBit_V2.B_GEMINUS;
        case plcBit.B_STATUS_PAUSA: return (int)plcBit_V2.B_STATUS_PAUSA;
        case plcBit.B_MESSAGE: return (int)plcBit_V2.B_MESSAGE;
        case plcBit.B_RIC_PAUSA_FINE_PEZZO: return (int)plcBit_V2.B_RIC_PAUSA_FINE_PEZZO;
        case plcBit.B_PAUSA_FINE_PEZZO: return (int)plcBit_V2.B_PAUSA_FINE_PEZZO;
        case plcBit.B_TIME_COOL_SP_ON: return (int)plcBit_V2.B_TIME_COOL_SP_ON;
        case plcBit.B_TIME_COOL_SP_OFF: return (int)plcBit_V2.B_TIME_COOL_SP_OFF;
        case plcBit.B_ATTESA_TASTATURA: return (int)plcBit_V2.B_ATTESA_TASTATURA;
        case plcBit.B_SINK: return (int)plcBit_V2.B_SINK;
        case plcBit.B_STATUS_PAUSA_VUOTO: return (int)plcBit_V2.B_STATUS_PAUSA_VUOTO;
        case plcBit.B_M46: return (int)plcBit_V2.B_M46;
        case plcBit.B_2ND_POMPA: return (int)plcBit_V2.B_2ND_POMPA;
        case plcBit.B_SISTEMA_PLUS: return (int)plcBit_V2.B_SISTEMA_PLUS;
        case plcBit.B_CONFIG_CHANGE: return (int)plcBit_V2.B_CONFIG_CHANGE;
        case plcBit.B_CHECK_TPOMPA: return (int)plcBit_V2.B_CHECK_TPOMPA;
        case plcBit.B_CHECK_LIMIT_TRATTO: return (int)plcBit_V2.B_CHECK_LIMIT_TRATTO;
        case plcBit.B_VSERIES: return (int)plcBit_V2.B_VSERIES;
        case plcBit.B_DIS_INVERTER: return (int)plcBit_V2.B_DIS_INVERTER;
        case plcBit.B_COIL: return (int)plcBit_V2.B_COIL;

        default: return 0;
      }
    }

    /// <summary>
    /// Maps 20 plcMem members to their plcMem_V1 numbers; any other member yields 0.
    /// </summary>
    public static int GetMemV1(plcMem n)
    {
      switch (n)
      {
        case plcMem.M_MESSAGE: return (int)plcMem_V1.M_MESSAGE;
        case plcMem.M_TIME_SPINDLE: return (int)plcMem_V1.M_TIME_SPINDLE;
        case plcMem.M_COUNT_PEZZI: return (int)plcMem_V1.M_COUNT_PEZZI;
        case plcMem.M_TIME_M46: return (int)plcMem_V1.M_TIME_M46;
        case plcMem.M_TIME_2ND_POMPA: return (int)plcMem_V1.M_TIME_2ND_POMPA;
        case plcMem.M_ING_TPOMPA: return (int)plcMem_V1.M_ING_TPOMPA;
        case plcMem.M_ING_SPOMPA: return (int)plcMem_V1.M_ING_SPOMPA;
        case plcMem.M_FREE8: return (int)plcMem_V1.M_FREE8;
        case plcMem.M_FREE9: return (int)plcMem_V1.M_FREE9;
        case plcMem.M_FREE10: return (int)plcMem_V1.M_FREE10;
        case plcMem.M_CONFIG_SUFFIX: return (int)plcMem_V1.M_CONFIG_SUFFIX;
        case plcMem.M_CONFIG_SUFFIX_1: return (int)plcMem_V1.M_CONFIG_SUFFIX_1;
        case plcMem.M_CONFIG_SUFFIX_2: return (int)plcMem_V1.M_CONFIG_SUFFIX_2;
        case plcMem.M_CONFIG_SUFFIX_3: return (int)plcMem_V1.M_CONFIG_SUFFIX_3;
        case plcMem.M_CONFIG_SUFFIX_4: return (int)plcMem_V1.M_CONFIG_SUFFIX_4;
        case plcMem.M_CONFIG_SUFFIX_5: return (int)plcMem_V1.M_CONFIG_SUFFIX_5;
        case plcMem.M_CONFIG_SUFFIX_6: return (int)plcMem_V1.M_CONFIG_SUFFIX_6;
        case plcMem.M_CONFIG_SUFFIX_7: return (int)plcMem_V1.M_CONFIG_SUFFIX_7;
        case plcMem.M_CONFIG_SUFFIX_8: return (int)plcMem_V1.M_CONFIG_SUFFIX_8;
        case plcMem.M_CONFIG_SUFFIX_9: return (int)plcMem_V1.M_CONFIG_SUFFIX_9;
        default: return 0;
      }
    }
    /// <summary>
    /// Maps the same 20 members as GetMemV1 from plcMem_V2, plus one more.
    /// </summary>
    public static int GetMemV2(plcMem n)
    {
      switch (n)
      {
        case plcMem.M_MESSAGE: return (int)plcMem_V2.M_MESSAGE;
        case plcMem.M_TIME_SPINDLE: return (int)plcMem_V2.M_TIME_SPINDLE;
        case plcMem.M_COUNT_PEZZI: return (int)plcMem_V2.M_COUNT_PEZZI;
        case plcMem.M_TIME_M46: return (int)plcMem_V2.M_TIME_M46;
        case plcMem.M_TIME_2ND_POMPA: return (int)plcMem_V2.M_TIME_2ND_POMPA;
        case plcMem.M_ING_TPOMPA: return (int)plcMem_V2.M_ING_TPOMPA;
        case plcMem.M_ING_SPOMPA: return (int)plcMem_V2.M_ING_SPOMPA;
        case plcMem.M_FREE8: return (int)plcMem_V2.M_FREE8;
        case plcMem.M_FREE9: return (int)plcMem_V2.M_FREE9;
        case plcMem.M_FREE10: return (int)plcMem_V2.M_FREE10;
        case plcMem.M_CONFIG_SUFFIX: return (int)plcMem_V2.M_CONFIG_SUFFIX;
        case plcMem.M_CONFIG_SUFFIX_1: return (int)plcMem_V2.M_CONFIG_SUFFIX_1;
        case plcMem.M_CONFIG_SUFFIX_2: return (int)plcMem_V2.M_CONFIG_SUFFIX_2;
        case plcMem.M_CONFIG_SUFFIX_3: return (int)plcMem_V2.M_CONFIG_SUFFIX_3;
        case plcMem.M_CONFIG_SUFFIX_4: return (int)plcMem_V2.M_CONFIG_SUFFIX_4;
        case plcMem.M_CONFIG_SUFFIX_5: return (int)plcMem_V2.M_CONFIG_SUFFIX_5;
        case plcMem.M_CONFIG_SUFFIX_6: return (int)plcMem_V2.M_CONFIG_SUFFIX_6;
        case plcMem.M_CONFIG_SUFFIX_7: return (int)plcMem_V2.M_CONFIG_SUFFIX_7;
        case plcMem.M_CONFIG_SUFFIX_8: return (int)plcMem_V2.M_CONFIG_SUFFIX_8;
        case plcMem.M_CONFIG_SUFFIX_9: return (int)plcMem_V2.M_CONFIG_SUFFIX_9;
        // Only this table maps M_TASTATURA_COIL; through GetMemV1 that member falls to default and
        // yields 0.
        case plcMem.M_TASTATURA_COIL: return (int)plcMem_V2.M_TASTATURA_COIL;
        default: return 0;
      }
    }

    /// <summary>
    /// Chooses the numbering table for a logical bit. BOARDTYPE_T1110 always uses V1. The two
    /// EXT_IP board types look at _subBoard: BOARDTYPE_EI0400_60E and BOARDTYPE_EI0400_61E choose
    /// by Livello, and BOARDTYPE_T1100_6_EXT_IP_OLD uses V1. For example, with board
    /// BOARDTYPE_EI0400_EXT_IP, _subBoard BOARDTYPE_EI0400_61E and Livello 14, the call goes to
    /// GetBitV2.
    /// </summary>
    public static int Bit2Bit(plcBit n)
    {
      switch (board)
      {
        case TBoardType.BOARDTYPE_T1110:
          return GetBitV1(n);

        case TBoardType.BOARDTYPE_T1100_6_EXT_IP:
        case TBoardType.BOARDTYPE_EI0400_EXT_IP:
          TBoardType t;
          t = _subBoard;
          switch (t)
          {
            case TBoardType.BOARDTYPE_EI0400_60E:
            case TBoardType.BOARDTYPE_EI0400_61E:
              // With a Livello of 13 or lower, the V1 numbering is used; from 14 up, V2 is used.
              if (Livello < 14)
                return GetBitV1(n);
              else
                return GetBitV2(n);
            case TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD:
              return GetBitV1(n);
          }
          // Any other sub-board breaks out of the outer switch and reaches the final return 0.
          break;
      }

      // Reached for every board type not listed above, and for unlisted sub-boards.
      return 0;
    }

    /// <summary>
    /// Follows the same board, sub-board and Livello selection as Bit2Bit, for memory areas instead
    /// of bits. For example, with board BOARDTYPE_T1110, M_TASTATURA_COIL resolves to 0, because
    /// GetMemV1 does not map it.
    /// </summary>
    public static int Mem2Mem(plcMem n)
    {
      switch (board)
      {
        case TBoardType.BOARDTYPE_T1110:
          return GetMemV1(n);

        case TBoardType.BOARDTYPE_T1100_6_EXT_IP:
        case TBoardType.BOARDTYPE_EI0400_EXT_IP:
          TBoardType t;
          t = _subBoard;
          switch (t)
          {
            case TBoardType.BOARDTYPE_EI0400_60E:
            case TBoardType.BOARDTYPE_EI0400_61E:
              //psw v6.7
              if (Livello < 14)
                return GetMemV1(n);
              else
                return GetMemV2(n);
            case TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD:
              return GetMemV1(n);
          }
          break;
      }

      return 0;
    }

    /// <summary>
    /// The byte is widened to int before the shift, so n from 0 to 7 reads that bit, and n from 8
    /// to 31 always gives false.
    /// </summary>
    public static Boolean read_bit(byte reg, byte n)
    {
      if ((((reg) >> (n)) & 1) == 1) return true; else return false;
    }

    /// <summary>
    /// Example: set_bit(0x01, 3) gives 0x09. A bit at n of 8 or more falls outside the byte and is
    /// dropped by the cast, so reg comes back unchanged.
    /// </summary>
    public static byte set_bit(byte reg, byte n)
    {
      return (byte)((reg) | 1 << (n));
    }

    /// <summary>
    /// Example: clear_bit(0x0F, 1) gives 0x0D; the int mask is built first and then narrowed by the
    /// cast.
    /// </summary>
    public static byte clear_bit(byte reg, byte n)
    {
      return (byte)((reg) & ~(1 << (n)));
    }

    /// <summary>
    /// For uint, the shift count uses only the low 5 bits of n, so n from 0 to 31 covers every bit.
    /// </summary>
    public static Boolean read_bit(uint reg, byte n)
    {
      if ((((reg) >> (n)) & 1) == 1) return true; else return false;
    }

    /// <summary>
    /// 1 &lt;&lt; n is an int, and for n = 31 it is int.MinValue. OR-ing it with a uint widens both
    /// operands to long, and the cast back to uint keeps the low 32 bits, so bit 31 still gets set.
    /// </summary>
    private static uint set_bit(uint reg, byte n)
    {
      return (uint)((reg) | 1 << (n));
    }

    /// <summary>
    /// ~(1 &lt;&lt; n) is a negative int for n below 31 and is sign-extended when AND-ed with the
    /// uint; the low 32 bits still come out right. Example: clear_bit(0xFFFFFFFF, 0) gives
    /// 0xFFFFFFFE.
    /// </summary>
    private static uint clear_bit(uint reg, byte n)
    {
      return (uint)((reg) & ~(1 << (n)));
    }

    /// <summary>
    /// For UInt64, the shift count uses the low 6 bits of n, so bits 32 to 63, such as those in the
    /// extended value of GetEmergencyListSpecial, can be read.
    /// </summary>
    public static Boolean read_bit(UInt64 reg, byte n)
    {
      if ((((reg) >> (n)) & 1) == 1) return true; else return false;
    }

    /// <summary>
    /// The 1 is cast to UInt64 before the shift, so n from 32 to 63 reaches the upper half; an int
    /// 1 would have its shift count taken modulo 32.
    /// </summary>
    private static UInt64 set_bit(UInt64 reg, byte n)
    {
      return (reg) | (UInt64)1 << (n);
    }

    private static UInt64 clear_bit(UInt64 reg, byte n)
    {
      // The mask is built in 64 bits for the same reason as in set_bit above. Example:
      // clear_bit(0xFF, 7) gives 0x7F.
      return (reg) & ~((UInt64)1 << (n));
    }

    /// <summary>
    /// Maps an input number to a board code. For example, input 12 gives 0x0B and input 8 gives
    /// 0x10; any number not listed gives 0.
    /// </summary>
    public static byte GetInputT1110(byte n)
    {
      switch (n)
      {
        case 37:
          return 0x01;

        case 38:
          return 0x02;

        case 1:
          return 0x08;

        case 12:
          return 0x0B;

        case 13:
          return 0x0C;

        case 11:
          return 0x0D;

        case 10:
          return 0x0E;

        case 9:
          return 0x0F;

        case 8:
          return 0x10;

        // Inputs 2 to 7 are listed but only break, so they fall through to return 0 like unlisted
        // inputs.
        case 2:
          break;
        case 3:
          break;
        case 4:
          break;
        case 5:
          break;
        case 6:
          break;
        case 7:
          break;
      }

      return 0;
    }

    /// <summary>
    /// Gives the same result as GetInputT1110 for every input number, including 0 for inputs 2 to
    /// 7, so a change to one table does not carry over to the other.
    /// </summary>
    public static byte GetInputT1006(byte n)
    {
      switch (n)
      {
        case 37:
          return 0x01;

        case 38:
          return 0x02;

        case 1:
          return 0x08;

        case 12:
          return 0x0B;

        case 13:
          return 0x0C;

        case 11:
          return 0x0D;

        case 10:
          return 0x0E;

        case 9:
          return 0x0F;

        case 8:
          return 0x10;

        case 2:
          break;
        case 3:
          break;
        case 4:
          break;
        case 5:
          break;
        case 6:
          break;
        case 7:
          break;
      }

      return 0;
    }

    /// <summary>
    /// Input 37 gives 0x11, 38 gives 0x12, and 28 to 31 give 0x09 to 0x0C; any number not listed,
    /// such as 3, gives 0.
    /// </summary>
    public static byte GetInputStdVseries(byte n)
    {
      switch (n)
      {
        case 37:
          return 0x11;

        case 38:
          return 0x12;

        case 1:
          return 0x01;

        case 12:
          return 0x04;

        case 13:
          return 0x05;

        case 2:
          return 0x02;

        case 28:
          return 0x09;

        case 29:
          return 0x0A;

        case 30:
          return 0x0B;

        case 31:
          return 0x0C;
      }

      return 0;
    }

    /// <summary>
    /// Returns n unchanged for each input from 1 to 24, checked entry by entry, and returns 0 for
    /// any other number.
    /// </summary>
    public static byte GetInputT1110Sys(byte n)
    {
      switch (n)
      {
        case 1:
          return 0x01;

        case 2:
          return 0x02;

        case 3:
          return 0x03;

        case 4:
          return 0x04;

        case 5:
          return 0x05;

        case 6:
          return 0x06;

        case 7:
          return 0x07;

        case 12:
          return 0x0C;

        case 13:
          return 0x0D;

        case 14:
          return 0x0E;

        case 15:
          return 0x0F;

        case 16:
          return 0x10;

        case 17:
          return 0x11;

        case 18:
          return 0x12;

        case 19:
          return 0x13;

        case 20:
          return 0x14;

        case 21:
          return 0x15;

        case 22:
          return 0x16;

        case 23:
          return 0x17;

        case 24:
          return 0x18;

        case 11:
          return 0x0B;

        case 8:
          return 0x08;

        case 9:
          return 0x09;

        case 10:
          return 0x0A;
      }

      return 0;
    }

    /// <summary>
    /// Inputs 1 to 7 and 17 to 24 map to themselves. Inputs 12 to 16 map to n minus 4, so 12 gives
    /// 0x08. Inputs 47 to 52 map to n minus 21, so 47 gives 0x1A. 38, 43 and 44 have their own
    /// entries, and 8 to 11 give 0.
    /// </summary>
    public static byte GetInputT1006Sys(byte n)
    {
      switch (n)
      {
        case 1:
          return 0x01;

        case 2:
          return 0x02;

        case 3:
          return 0x03;

        case 4:
          return 0x04;

        case 5:
          return 0x05;

        case 6:
          return 0x06;

        case 7:
          return 0x07;

        case 12:
          return 0x08;

        case 13:
          return 0x09;

        case 14:
          return 0x0A;

        case 15:
          return 0x0B;

        case 16:
          return 0x0C;

        case 17:
          return 0x11;

        case 18:
          return 0x12;

        case 19:
          return 0x13;

        case 20:
          return 0x14;

        case 21:
          return 0x15;

        case 22:
          return 0x16;

        case 23:
          return 0x17;

        case 24:
          return 0x18;

        case 43:
          return 0x19;

        case 44:
          return 0x0D;

        case 47:
          return 0x1A;

        case 48:
          return 0x1B;

        case 50:
          return 0x1D;

        case 49:
          return 0x1C;

        case 52:
          return 0x1F;

        case 51:
          return 0x1E;

        case 38:
          return 0x0E;
      }

      return 0;
    }
    #endregion BIT/MEM
  }
}
