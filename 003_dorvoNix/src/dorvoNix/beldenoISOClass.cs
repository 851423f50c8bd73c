using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using System.Net.Sockets;
using queueClass;
using PowerControl_offline.Core;
using PowerControl_offline;
using Remoto;

namespace dorvoNix
{
  public partial class beldenoISOClass
  {
    /// <summary>
    /// Sequential layout keeps X, Y, Z in this order as three consecutive 4-byte floats. The native
    /// side must see the same order.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct ProbeTab_t
    {
      public float X;
      public float Y;
      public float Z;
    }

    #region DELEGATE
    /// <summary>
    /// Every delegate field below starts as null and must be assigned from the native library
    /// before use. Calling one that was not bound throws NullReferenceException. C# long is 64
    /// bits, so each return type must match a 64-bit native return.
    /// </summary>
    public delegate long GetVerSoftDelegate();
    public static GetVerSoftDelegate GetVerSoft;

    public delegate long DelComHandlerDelegate(uint handle);
    public static DelComHandlerDelegate DelComHandler;

    public delegate long GetVerDLLDelegate(StringBuilder buff);
    public static GetVerDLLDelegate GetVerDLL;

    public delegate long CheckComHandlerDelegate(uint handle);
    public static CheckComHandlerDelegate CheckComHandler;

    public delegate long GetLastErrorCodeDelegate();
    public static GetLastErrorCodeDelegate GetLastErrorCode;

    public delegate long SetStatsDelegate(int val);
    public static SetStatsDelegate SetStats;

    public delegate long GetStatsDelegate();
    public static GetStatsDelegate GetStats;

    public delegate long SetBoardBootingDelegate();
    public static SetBoardBootingDelegate SetBoardBooting;

    public delegate long SetBoardResettingDelegate();
    public static SetBoardResettingDelegate SetBoardResetting;

    public delegate long GetBoardVersionDelegate();
    public static GetBoardVersionDelegate GetBoardVersion;

    public delegate long SetWorkDelegate(int val);
    public static SetWorkDelegate SetWork;

    public delegate long ForceComDelegate(IntPtr port, StringBuilder setup);
    public static ForceComDelegate ForceCom;

    public delegate long AddComHandlerDelegate(IntPtr port, StringBuilder setup);
    public static AddComHandlerDelegate AddComHandler;

    public delegate long SetSetupDelegate(int option, double dataOut);
    public static SetSetupDelegate SetSetup;

    public delegate long GetSetupDelegate(int option, double dataOut);
    public static GetSetupDelegate GetSetup;

    public delegate long SetParamDelegate(int option, double dataOut);
    public static SetParamDelegate SetParam;

    public delegate long GetParamDelegate(int option, double dataOut);
    public static GetParamDelegate GetParam;

    public delegate long LoadSetupFileDelegate(string fname);
    public static LoadSetupFileDelegate LoadSetupFile;

    public delegate long SaveSetupFileDelegate(string fname);
    public static SaveSetupFileDelegate SaveSetupFile;

    public delegate long LoadParamFileDelegate(string fname);
    public static LoadParamFileDelegate LoadParamFile;

    public delegate long SaveParamFileDelegate(string fname);
    public static SaveParamFileDelegate SaveParamFile;

    public delegate long FormSetupParamDelegate();
    public static FormSetupParamDelegate FormSetupParam;

    public delegate long SetDataMemDelegate(int i, int dataOut);
    public static SetDataMemDelegate SetDataMem;

    public delegate long GetDataMemDelegate(int i, int dataOut);
    public static GetDataMemDelegate GetDataMem;

    public delegate long SetDataUserDelegate(int i, int val);
    public static SetDataUserDelegate SetDataUser;

    public delegate long GetDataUserDelegate(int i, int val);
    public static GetDataUserDelegate GetDataUser;

    public delegate long GetPLCBitDelegate(int i, int val);
    public static GetPLCBitDelegate GetPLCBit;

    public delegate long SetPLCBitDelegate(int i);
    public static SetPLCBitDelegate SetPLCBit;

    public delegate long ResetPLCBitDelegate(int i);
    public static ResetPLCBitDelegate ResetPLCBit;

    public delegate long ResetUserMemoryDelegate();
    public static ResetUserMemoryDelegate ResetUserMemory;

    public delegate long ClearPLCMemDelegate();
    public static ClearPLCMemDelegate ClearPLCMem;

    public delegate long SetOutputDelegate(int i, int val);
    public static SetOutputDelegate SetOutput;

    public delegate long SetDecimalsDelegate(ushort minusculeDecimal);
    public static SetDecimalsDelegate SetDecimals;

    public delegate long GetVerKernelDelegate();
    public static GetVerKernelDelegate GetVerKernel;

    public delegate long GetVerSysLibDelegate();
    public static GetVerSysLibDelegate GetVerSysLib;

    public delegate long GetSerialNumberDelegate();
    public static GetSerialNumberDelegate GetSerialNumber;

    public delegate long GetLinkParamDelegate();
    public static GetLinkParamDelegate GetLinkParam;

    public delegate long GetEmergencyDelegate();
    public static GetEmergencyDelegate GetEmergency;

    public delegate long GetEmergencyListDelegate();
    public static GetEmergencyListDelegate GetEmergencyList;

    public delegate long GetEmergencyListSpecialDelegate();
    public static GetEmergencyListSpecialDelegate GetEmergencyListSpecial;

    public delegate long GetBoardSerialDelegate();
    public static GetBoardSerialDelegate GetBoardSerial;

    public delegate long GetWorkDelegate();
    public static GetWorkDelegate GetWork;

    public delegate long SetPVTDelegate(int i);
    public static SetPVTDelegate SetPVT;

    public delegate long SetHwOverrideDelegate(int i);
    public static SetHwOverrideDelegate SetHwOverride;

    public delegate long GetHwOverrideDelegate(int i);
    public static GetHwOverrideDelegate GetHwOverride;

    public delegate long SetOverrideValueDelegate(double valore);
    public static SetOverrideValueDelegate SetOverrideValue;

    public delegate long GetOverrideValueDelegate(double valore);
    public static GetOverrideValueDelegate GetOverrideValue;

    public delegate long PauseOverrideDelegate();
    public static PauseOverrideDelegate PauseOverride;

    public delegate long ResumeOverrideDelegate();
    public static ResumeOverrideDelegate ResumeOverride;

    public delegate long GetOutputDelegate(int i, int val);
    public static GetOutputDelegate GetOutput;

    public delegate long GetOutputByteDelegate(int i, int val);
    public static GetOutputByteDelegate GetOutputByte;

    public delegate long SetOutputMaskDelegate(int i, int val);
    public static SetOutputMaskDelegate SetOutputMask;

    public delegate long GetOutputMaskDelegate(int i, int val);
    public static GetOutputMaskDelegate GetOutputMask;

    public delegate long GetInputDelegate(int i, int val);
    public static GetInputDelegate GetInput;

    public delegate long GetInputByteDelegate(int i, int val);
    public static GetInputByteDelegate GetInputByte;

    public delegate long SetInputMaskDelegate(int i, int val);
    public static SetInputMaskDelegate SetInputMask;

    public delegate long GetInputMaskDelegate(int i, int val);
    public static GetInputMaskDelegate GetInputMask;

    public delegate long ResetAErrorDelegate(int i);
    public static ResetAErrorDelegate ResetAError;

    public delegate long SetAEnableDelegate(int i);
    public static SetAEnableDelegate SetAEnable;

    public delegate long GetAEnableDelegate(int i);
    public static GetAEnableDelegate GetAEnable;

    public delegate long PresetADelegate(int i, float val);
    public static PresetADelegate PresetA;

    public delegate long SetACalibrationDelegate(int i);
    public static SetACalibrationDelegate SetACalibration;

    public delegate long GetACalibrationDelegate(int i);
    public static GetACalibrationDelegate GetACalibration;

    public delegate long GetACalibrationRunningDelegate(int i);
    public static GetACalibrationRunningDelegate GetACalibrationRunning;

    public delegate long SetACalibrationParamDelegate(int i, float val);
    public static SetACalibrationParamDelegate SetACalibrationParam;

    public delegate long StartJogDelegate(int i, float vel, float spazio);
    public static StartJogDelegate StartJog;

    public delegate long StopJogDelegate(int i);
    public static StopJogDelegate StopJog;

    public delegate long GetJogDelegate(int i);
    public static GetJogDelegate GetJog;

    public delegate long StartADelegate(int i);
    public static StartADelegate StartA;

    public delegate long StopADelegate(int i);
    public static StopADelegate StopA;

    public delegate long StopAEDelegate(int i);
    public static StopAEDelegate StopAE;

    public delegate long StopAllDelegate();
    public static StopAllDelegate StopAll;

    public delegate long SuspendInterpDelegate(int i);
    public static SuspendInterpDelegate SuspendInterp;

    public delegate long ResumeInterpDelegate(int i);
    public static ResumeInterpDelegate ResumeInterp;

    public delegate long ResetExecutedDelegate(int i);
    public static ResetExecutedDelegate ResetExecuted;

    public delegate long ResetHoldDelegate(int i);
    public static ResetHoldDelegate ResetHold;

    /// <summary>
    /// StringBuilder lets the native side read the text, and write into it within the builder's
    /// capacity.
    /// </summary>
    public delegate long SetIsoDelegate(int i, StringBuilder valore);
    public static SetIsoDelegate SetIso;

    /// <summary>
    /// The IntPtr is handed to native code as is. Whatever it points to must stay valid for the
    /// duration of the call.
    /// </summary>
    public delegate long SetIsoListDelegate(int i, IntPtr valore);
    public static SetIsoListDelegate SetIsoList;

    public delegate long ResetIsoListDelegate();
    public static ResetIsoListDelegate ResetIsoList;

    public delegate long GetIsoLoadingDelegate();
    public static GetIsoLoadingDelegate GetIsoLoading;

    public delegate long GetIsoProgressDelegate();
    public static GetIsoProgressDelegate GetIsoProgress;

    public delegate long AddItemIsoListDelegate(StringBuilder valore);
    public static AddItemIsoListDelegate AddItemIsoList;

    public delegate long GetARunningDelegate(int i);
    public static GetARunningDelegate GetARunning;

    public delegate long GetAInPosDelegate(int i);
    public static GetAInPosDelegate GetAInPos;

    public delegate long GetAInTolDelegate(int i);
    public static GetAInTolDelegate GetAInTol;

    public delegate long GetAPosDelegate(int i);
    public static GetAPosDelegate GetAPos;

    public delegate long GetAVelDelegate(int i);
    public static GetAVelDelegate GetAVel;

    public delegate long GetAAccDelegate(int i);
    public static GetAAccDelegate GetAAcc;

    public delegate long GetAErrDelegate(int i);
    public static GetAErrDelegate GetAErr;

    public delegate long GetAOutDelegate(int i);
    public static GetAOutDelegate GetAOut;

    public delegate long GetAdcDelegate(int i);
    public static GetAdcDelegate GetAdc;

    public delegate long GetAuxAdcDelegate(int i);
    public static GetAuxAdcDelegate GetAuxAdc;

    public delegate long GetAuxDacDelegate(int i);
    public static GetAuxDacDelegate GetAuxDac;

    public delegate long IsoBufferCountDelegate();
    public static IsoBufferCountDelegate IsoBufferCount;

    public delegate long IsoBufferMaxDelegate();
    public static IsoBufferMaxDelegate IsoBufferMax;

    public delegate long IsoBufferFreeDelegate();
    public static IsoBufferFreeDelegate IsoBufferFree;

    public delegate long ProgBufferCountDelegate();
    public static ProgBufferCountDelegate ProgBufferCount;

    public delegate long ProgBufferMaxDelegate();
    public static ProgBufferMaxDelegate ProgBufferMax;

    public delegate long ProgBufferFreeDelegate();
    public static ProgBufferFreeDelegate ProgBufferFree;

    public delegate long TrajBufferCountDelegate();
    public static TrajBufferCountDelegate TrajBufferCount;

    public delegate long TrajBufferMaxDelegate();
    public static TrajBufferMaxDelegate TrajBufferMax;

    public delegate long TrajBufferFreeDelegate();
    public static TrajBufferFreeDelegate TrajBufferFree;

    public delegate long GetInterpOnDelegate();
    public static GetInterpOnDelegate GetInterpOn;

    public delegate long GetInterpRunDelegate();
    public static GetInterpRunDelegate GetInterpRun;

    public delegate long GetInterpEndDelegate();
    public static GetInterpEndDelegate GetInterpEnd;

    public delegate long GetInterpEmptyDelegate();
    public static GetInterpEmptyDelegate GetInterpEmpty;

    public delegate long GetInterpHoldDelegate();
    public static GetInterpHoldDelegate GetInterpHold;

    public delegate long GetInterpUpDownDelegate();
    public static GetInterpUpDownDelegate GetInterpUpDown;

    public delegate long GetInterpBreakPointDelegate();
    public static GetInterpBreakPointDelegate GetInterpBreakPoint;

    public delegate long GetIsoErrorClassDelegate();
    public static GetIsoErrorClassDelegate GetIsoErrorClass;

    public delegate long GetIsoErrorCodeDelegate();
    public static GetIsoErrorCodeDelegate GetIsoErrorCode;

    public delegate long GetIsoErrorValueDelegate(int i);
    public static GetIsoErrorValueDelegate GetIsoErrorValue;

    public delegate long GetIsoErrorIsoLineDelegate();
    public static GetIsoErrorIsoLineDelegate GetIsoErrorIsoLine;

    public delegate long ReadInfoDelegate(int delta);
    public static ReadInfoDelegate ReadInfo;

    public delegate long ReadInfoExtendedDelegate(int delta);
    public static ReadInfoExtendedDelegate ReadInfoExtended;

    public delegate long ReadInfoAxisDelegate(int delta);
    public static ReadInfoAxisDelegate ReadInfoAxis;

    /// <summary>
    /// Converts in the opposite direction to LongToFloat, which is the only delegate here returning
    /// double.
    /// </summary>
    public delegate long FloatToLongDelegate(double val);
    public static FloatToLongDelegate FloatToLong;

    public delegate double LongToFloatDelegate(long val);
    public static LongToFloatDelegate LongToFloat;

    public delegate long TrajStartDelayDelegate(int time, StringBuilder text);
    public static TrajStartDelayDelegate TrajStartDelay;

    public delegate long TrajGetEntityDelegate();
    public static TrajGetEntityDelegate TrajGetEntity;

    public delegate long TrajSetCyclePollingDelegate();
    public static TrajSetCyclePollingDelegate TrajSetCyclePolling;

    public delegate long TrajSetCycleInterruptDelegate();
    public static TrajSetCycleInterruptDelegate TrajSetCycleInterrupt;

    public delegate long DEBUG_SetCalibrationStateDelegate(int state);
    public static DEBUG_SetCalibrationStateDelegate DEBUG_SetCalibrationState;

    public delegate long SelectZWDelegate(StringBuilder zw);
    public static SelectZWDelegate SelectZW;

    public delegate long GetErrorCodesDelegate(uint handle, int delta);
    public static GetErrorCodesDelegate GetErrorCodes;

    public delegate long SetOutputAxeDelegate(int axe, int i, int val);
    public static SetOutputAxeDelegate SetOutputAxe;

    public delegate long GetOutputAxeDelegate(int axe, int i, int val);
    public static GetOutputAxeDelegate GetOutputAxe;

    public delegate long SetOutputAxeMaskDelegate(int axe, int i, int val);
    public static SetOutputAxeMaskDelegate SetOutputAxeMask;

    public delegate long GetOutputAxeMaskDelegate(int axe, int i, int val);
    public static GetOutputAxeMaskDelegate GetOutputAxeMask;

    public delegate long GetInputAxeDelegate(int axe, int i, int val);
    public static GetInputAxeDelegate GetInputAxe;

    public delegate long SetInputAxeMaskDelegate(int axe, int i, int val);
    public static SetInputAxeMaskDelegate SetInputAxeMask;

    public delegate long GetInputAxeMaskDelegate(int axe, int i, int val);
    public static GetInputAxeMaskDelegate GetInputAxeMask;

    public delegate long GetVerMotLibDelegate();
    public static GetVerMotLibDelegate GetVerMotLib;

    public delegate long SetBlockedCmdDelegate(int value, int p);
    public static SetBlockedCmdDelegate SetBlockedCmd;

    public delegate long GetBlockedCmdDelegate(int p);
    public static GetBlockedCmdDelegate GetBlockedCmd;

    public delegate long GetInitDoneDelegate();
    public static GetInitDoneDelegate GetInitDone;

    public delegate long SetOverrideScaleDelegate(int i);
    public static SetOverrideScaleDelegate SetOverrideScale;

    public delegate long GetOverrideScaleDelegate();
    public static GetOverrideScaleDelegate GetOverrideScale;

    public delegate long SetAxisPhyDelegate(int axis, int i, float val);
    public static SetAxisPhyDelegate SetAxisPhy;

    public delegate long SetAxisIntDelegate(int axis, int i, float val);
    public static SetAxisIntDelegate SetAxisInt;

    public delegate long SetAxisOffsetDelegate(int axis, float val);
    public static SetAxisOffsetDelegate SetAxisOffset;

    public delegate long GetAxisOffsetDelegate(int axis);
    public static GetAxisOffsetDelegate GetAxisOffset;

    public delegate long ResetPLCMemoryDelegate();
    public static ResetPLCMemoryDelegate ResetPLCMemory;

    public delegate long PLCSetMemDelegate(int add, int val);
    public static PLCSetMemDelegate PLCSetMem;

    public delegate long PLCGetMemDelegate(int add, int val);
    public static PLCGetMemDelegate PLCGetMem;

    public delegate long PLCGetBitDelegate(int add, int val);
    public static PLCGetBitDelegate PLCGetBit;

    public delegate long PLCSetBitDelegate(int add, int i);
    public static PLCSetBitDelegate PLCSetBit;

    public delegate long PLCResetBitDelegate(int add, int i);
    public static PLCResetBitDelegate PLCResetBit;

    public delegate long PLCNotBitDelegate(int add, int i);
    public static PLCNotBitDelegate PLCNotBit;

    public delegate long GetFeedDelegate();
    public static GetFeedDelegate GetFeed;

    public delegate long SetInputEmergencyMaskDelegate(int i, int val);
    public static SetInputEmergencyMaskDelegate SetInputEmergencyMask;

    public delegate long GetEmergencyLatchDelegate(int i, int val);
    public static GetEmergencyLatchDelegate GetEmergencyLatch;

    public delegate long SetEmergencyLatchDelegate(int i, int val);
    public static SetEmergencyLatchDelegate SetEmergencyLatch;

    public delegate long SetACalibrationStopDelegate(int i);
    public static SetACalibrationStopDelegate SetACalibrationStop;

    public delegate long SetACalibrationTimeImpegnoDelegate(int i, float val);
    public static SetACalibrationTimeImpegnoDelegate SetACalibrationTimeImpegno;

    public delegate long SetACalibrationTimeRilascioDelegate(int i, float val);
    public static SetACalibrationTimeRilascioDelegate SetACalibrationTimeRilascio;

    public delegate long ResetErrorDelegate(int i);
    public static ResetErrorDelegate ResetError;

    public delegate long SetTastTabDelegate(int val);
    public static SetTastTabDelegate SetTastTab;

    public delegate long GetTastTabDelegate(int val);
    public static GetTastTabDelegate GetTastTab;

    public delegate long GetProbeZeroDelegate();
    public static GetProbeZeroDelegate GetProbeZero;

    public delegate long GetProbeZeroSyncDelegate();
    public static GetProbeZeroSyncDelegate GetProbeZeroSync;

    public delegate long Tastatura_SetDelegate();
    public static Tastatura_SetDelegate Tastatura_Set;

    public delegate long Tastatura_GetPosDelegate();
    public static Tastatura_GetPosDelegate Tastatura_GetPos;

    /// <summary>
    /// The struct is passed by value. Whatever the native function writes into probe_dat is not
    /// seen by the caller's copy.
    /// </summary>
    public delegate long GetProbeDelegate(ProbeTab_t probe_dat);
    public static GetProbeDelegate GetProbe;

    public delegate long GetProbeSyncDelegate(ProbeTab_t probe_dat);
    public static GetProbeSyncDelegate GetProbeSync;
    #endregion DELEGATE

    #region DEFINES
    /// <summary>
    /// board selects the PLC layout in Bit2Bit and Mem2Mem. _subBoard is consulted only when board
    /// is one of the two EXT_IP types.
    /// </summary>
    public static TBoardType board;
    public static TBoardType _subBoard;

    public static IntPtr module;
    public static IntPtr module1;

    public static System.Threading.Thread ISOThread;
    public static float XYacc;
    public static float XYdec;

    private static System.Threading.Thread PLC_Thread;

    /// <summary>
    /// Starts at 1.0f.
    /// </summary>
    private static float mmZ = 1.0f;

    #region FILE

    public static string APPLICATIONDIR = "";
    public static string REPORTDIR = @"Report";

    /// <summary>
    /// These names carry no directory part, so they resolve against whatever base the code that
    /// opens them supplies, or else the current directory.
    /// </summary>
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
    /// These start empty and are expected to be filled before any file is opened with them.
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
    /// All trace writers start null. Code that writes to them must check for null or open them
    /// first.
    /// </summary>
    private static System.IO.StreamWriter fpCmd = null;
    private static System.IO.StreamWriter fpInp = null;
    private static System.IO.StreamWriter fpOut = null;
    private static System.IO.StreamWriter fpDbg = null;
    /// <summary>
    /// Public writer, so it can be opened or closed from outside this class as well.
    /// </summary>
    public static System.IO.StreamWriter fpPoint = null;
    private static System.IO.StreamWriter fTrace = null;
    public static System.IO.StreamWriter fpQueue = null;
    #endregion FILESTREAM

    #region FILEINI
    /// <summary>
    /// One INI manager per section name. They are created when the class is first used, before any
    /// path is known.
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

    /// <summary>
    /// All three handles start as IntPtr.Zero, meaning not yet assigned.
    /// </summary>
    public static IntPtr h1 = IntPtr.Zero;
    public static IntPtr h_exp = IntPtr.Zero; //Task SCM
    public static IntPtr h_expIO1 = IntPtr.Zero; //Task IOMst

    /// <summary>
    /// Starts with every report bit cleared.
    /// </summary>
    private static UInt32 fReportMask = 0x00000000;

    private static string OldComando;
    private static bool fStartUp = false;
    private static bool fForceWrite = false; // Scrittura forzata

    /// <summary>
    /// Starts true.
    /// </summary>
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
    /// <summary>
    /// Starts true.
    /// </summary>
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
    /// 6000 × 166 = 996000.
    /// </summary>
    public static float Vxy = 6000.0f * 166.0f;

    public static int MaxIsoLenght = 0;
    public static int ProgressIsoLenght = 0;

    /// <summary>
    /// Fixed upper bound of 32, usable at compile time, for example as an array size.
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
    /// Resets the C runtime floating-point state through msvcr100. That DLL must be present at call
    /// time, or the call throws DllNotFoundException. Cdecl matches the C runtime export.
    /// </summary>
    [DllImport("msvcr100.dll", CallingConvention = CallingConvention.Cdecl)]
    public static extern int _fpreset();

    /// <summary>
    /// Returns IntPtr.Zero on failure. Because SetLastError is set, the reason can be read with
    /// Marshal.GetLastWin32Error straight after the call.
    /// </summary>
    [DllImport("kernel32.dll", SetLastError = true)]
    public static extern IntPtr LoadLibrary(String lib);

    [DllImport("kernel32.dll", SetLastError = true)]
    public static extern void FreeLibrary(IntPtr module);

    /// <summary>
    /// Returns IntPtr.Zero when the export name is not found. The proc name is marshalled as an
    /// ANSI string.
    /// </summary>
    [DllImport("kernel32.dll", SetLastError = true)]
    public static extern IntPtr GetProcAddress(IntPtr module, string proc);
    #endregion IMPORT-API-WIN-LIBRARY

    #region BINARY
    /// <summary>
    /// Swaps the two byte fields of an InvW overlay, so the result depends on how InvW lays b1 and
    /// b2 over tmp. Applying it twice gives back the input value.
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
    /// Reverses the four byte fields of an InvDW overlay: b1 and b4 trade places, and so do b2 and
    /// b3. Applying it twice gives back the input value.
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
    /// Opens Report//Log.txt in append mode, writes one line and closes the file on every call. No
    /// handle stays open between messages. The path is relative to the process's current directory.
    /// If the Report folder does not exist, or the write fails, the exception reaches the caller.
    /// Calls from several threads are not serialised here.
    /// </summary>
    public static void Log(String msg)
    {
      //Accorciato la creazione dell'istanza dove fare il log
      TextWriter tw = new StreamWriter(REPORTDIR + @"//Log.txt", true);
      // The timestamp uses DateTime.ToString with the current culture, so its format follows the
      // machine's regional settings.
      tw.WriteLine((DateTime.Now).ToString() + "-" + msg);
      tw.Close();
    }
    #endregion LOG

    #region BIT/MEM
    public static int GetBitV1(plcBit n)
    {
      switch (n)
      {
        case plcBit.B_INGRESSI: return (int)TPLCBit1.B_INGRESSI;
        case plcBit.B_TESTA_ALTA_1: return (int)TPLCBit1.B_TESTA_ALTA_1;
        case plcBit.B_TESTA_ALTA_2: return (int)TPLCBit1.B_TESTA_ALTA_2;
        case plcBit.B_BARRIERE: return (int)TPLCBit1.B_BARRIERE;
        case plcBit.B_PEDANA: return (int)TPLCBit1.B_PEDANA;
        case plcBit.B_SISTEMA: return (int)TPLCBit1.B_SISTEMA;
        case plcBit.B_FRESA: return (int)TPLCBit1.B_FRESA;
        case plcBit.B_GEMINUS: return (int)TPLCBit1.B_GEMINUS;
        case plcBit.B_STATUS_PAUSA: return (int)TPLCBit1.B_STATUS_PAUSA;
        case plcBit.B_MESSAGE: return (int)TPLCBit1.B_MESSAGE;
        case plcBit.B_RIC_PAUSA_FINE_PEZZO: return (int)TPLCBit1.B_RIC_PAUSA_FINE_PEZZO;
        case plcBit.B_PAUSA_FINE_PEZZO: return (int)TPLCBit1.B_PAUSA_FINE_PEZZO;
        case plcBit.B_TIME_COOL_SP_ON: return (int)TPLCBit1.B_TIME_COOL_SP_ON;
        case plcBit.B_TIME_COOL_SP_OFF: return (int)TPLCBit1.B_TIME_COOL_SP_OFF;
        case plcBit.B_ATTESA_TASTATURA: return (int)TPLCBit1.B_ATTESA_TASTATURA;
        case plcBit.B_SINK: return (int)TPLCBit1.B_SINK;
        case plcBit.B_STATUS_PAUSA_VUOTO: return (int)TPLCBit1.B_STATUS_PAUSA_VUOTO;
        case plcBit.B_M46: return (int)TPLCBit1.B_M46;
        case plcBit.B_2ND_POMPA: return (int)TPLCBit1.B_2ND_POMPA;
        case plcBit.B_SISTEMA_PLUS: return (int)TPLCBit1.B_SISTEMA_PLUS;
        case plcBit.B_CONFIG_CHANGE: return (int)TPLCBit1.B_CONFIG_CHANGE;
        case plcBit.B_CHECK_TPOMPA: return (int)TPLCBit1.B_CHECK_TPOMPA;
        case plcBit.B_CHECK_LIMIT_TRATTO: return (int)TPLCBit1.B_CHECK_LIMIT_TRATTO;
        case plcBit.B_VSERIES: return (int)TPLCBit1.B_VSERIES;
        case plcBit.B_DIS_INVERTER: return (int)TPLCBit1.B_DIS_INVERTER;
        // The logical B_COIL bit maps to the board's B_COIL12 entry. GetBitV2 does the same.
        case plcBit.B_COIL: return (int)TPLCBit1.B_COIL12;

        // Any logical bit not listed returns 0. A bit added to plcBit must be added here and in
        // GetBitV2.
        default: return 0;
      }
    }
    public static int GetBitV2(plcBit n)
    {
      switch (n)
      {
        case plcBit.B_INGRESSI: return (int)TPLCBit2.B_INGRESSI;
        case plcBit.B_TESTA_ALTA_1: return (int)TPLCBit2.B_TESTA_ALTA_1;
        case plcBit.B_TESTA_ALTA_2: return (int)TPLCBit2.B_TESTA_ALTA_2;
        case plcBit.B_BARRIERE: return (int)TPLCBit2.B_BARRIERE;
        case plcBit.B_PEDANA: return (int)TPLCBit2.B_PEDANA;
        case plcBit.B_SISTEMA: return (int)TPLCBit2.B_SISTEMA;
        case plcBit.B_FRESA: return (int)TPLCBit2.B_FRESA;
        case plcBit.B_GEMINUS: return (int)TPLCBit2.B_GEMINUS;
        case plcBit.B_STATUS_PAUSA: return (int)TPLCBit2.B_STATUS_PAUSA;
        case plcBit.B_MESSAGE: return (int)TPLCBit2.B_MESSAGE;
        case plcBit.B_RIC_PAUSA_FINE_PEZZO: return (int)TPLCBit2.B_RIC_PAUSA_FINE_PEZZO;
        case plcBit.B_PAUSA_FINE_PEZZO: return (int)TPLCBit2.B_PAUSA_FINE_PEZZO;
        case plcBit.B_TIME_COOL_SP_ON: return (int)TPLCBit2.B_TIME_COOL_SP_ON;
        case plcBit.B_TIME_COOL_SP_OFF: return (int)TPLCBit2.B_TIME_COOL_SP_OFF;
        case plcBit.B_ATTESA_TASTATURA: return (int)TPLCBit2.B_ATTESA_TASTATURA;
        case plcBit.B_SINK: return (int)TPLCBit2.B_SINK;
        case plcBit.B_STATUS_PAUSA_VUOTO: return (int)TPLCBit2.B_STATUS_PAUSA_VUOTO;
        case plcBit.B_M46: return (int)TPLCBit2.B_M46;
        case plcBit.B_2ND_POMPA: return (int)TPLCBit2.B_2ND_POMPA;
        case plcBit.B_SISTEMA_PLUS: return (int)TPLCBit2.B_SISTEMA_PLUS;
        case plcBit.B_CONFIG_CHANGE: return (int)TPLCBit2.B_CONFIG_CHANGE;
        case plcBit.B_CHECK_TPOMPA: return (int)TPLCBit2.B_CHECK_TPOMPA;
        case plcBit.B_CHECK_LIMIT_TRATTO: return (int)TPLCBit2.B_CHECK_LIMIT_TRATTO;
        case plcBit.B_VSERIES: return (int)TPLCBit2.B_VSERIES;
        case plcBit.B_DIS_INVERTER: return (int)TPLCBit2.B_DIS_INVERTER;
        case plcBit.B_COIL: return (int)TPLCBit2.B_COIL12;

        // Keep the case list identical to GetBitV1 so both layouts cover the same logical bits.
        default: return 0;
      }
    }

    public static int GetMemV1(plcMem n)
    {
      switch (n)
      {
        case plcMem.M_MESSAGE: return (int)TPLCMem1.M_MESSAGE;
        case plcMem.M_TIME_SPINDLE: return (int)TPLCMem1.M_TIME_SPINDLE;
        case plcMem.M_COUNT_PEZZI: return (int)TPLCMem1.M_COUNT_PEZZI;
        case plcMem.M_TIME_M46: return (int)TPLCMem1.M_TIME_M46;
        case plcMem.M_TIME_2ND_POMPA: return (int)TPLCMem1.M_TIME_2ND_POMPA;
        case plcMem.M_ING_TPOMPA: return (int)TPLCMem1.M_ING_TPOMPA;
        case plcMem.M_ING_SPOMPA: return (int)TPLCMem1.M_ING_SPOMPA;
        case plcMem.M_FREE8: return (int)TPLCMem1.M_FREE8;
        case plcMem.M_FREE9: return (int)TPLCMem1.M_FREE9;
        case plcMem.M_FREE10: return (int)TPLCMem1.M_FREE10;
        case plcMem.M_CONFIG_SUFFIX: return (int)TPLCMem1.M_CONFIG_SUFFIX;
        case plcMem.M_CONFIG_SUFFIX_1: return (int)TPLCMem1.M_CONFIG_SUFFIX_1;
        case plcMem.M_CONFIG_SUFFIX_2: return (int)TPLCMem1.M_CONFIG_SUFFIX_2;
        case plcMem.M_CONFIG_SUFFIX_3: return (int)TPLCMem1.M_CONFIG_SUFFIX_3;
        case plcMem.M_CONFIG_SUFFIX_4: return (int)TPLCMem1.M_CONFIG_SUFFIX_4;
        case plcMem.M_CONFIG_SUFFIX_5: return (int)TPLCMem1.M_CONFIG_SUFFIX_5;
        case plcMem.M_CONFIG_SUFFIX_6: return (int)TPLCMem1.M_CONFIG_SUFFIX_6;
        case plcMem.M_CONFIG_SUFFIX_7: return (int)TPLCMem1.M_CONFIG_SUFFIX_7;
        case plcMem.M_CONFIG_SUFFIX_8: return (int)TPLCMem1.M_CONFIG_SUFFIX_8;
        case plcMem.M_CONFIG_SUFFIX_9: return (int)TPLCMem1.M_CONFIG_SUFFIX_9;
        // Unlisted addresses, including M_TASTATURA_COIL, come back as 0.
        default: return 0;
      }
    }
    public static int GetMemV2(plcMem n)
    {
      switch (n)
      {
        case plcMem.M_MESSAGE: return (int)TPLCMem2.M_MESSAGE;
        case plcMem.M_TIME_SPINDLE: return (int)TPLCMem2.M_TIME_SPINDLE;
        case plcMem.M_COUNT_PEZZI: return (int)TPLCMem2.M_COUNT_PEZZI;
        case plcMem.M_TIME_M46: return (int)TPLCMem2.M_TIME_M46;
        case plcMem.M_TIME_2ND_POMPA: return (int)TPLCMem2.M_TIME_2ND_POMPA;
        case plcMem.M_ING_TPOMPA: return (int)TPLCMem2.M_ING_TPOMPA;
        case plcMem.M_ING_SPOMPA: return (int)TPLCMem2.M_ING_SPOMPA;
        case plcMem.M_FREE8: return (int)TPLCMem2.M_FREE8;
        case plcMem.M_FREE9: return (int)TPLCMem2.M_FREE9;
        case plcMem.M_FREE10: return (int)TPLCMem2.M_FREE10;
        case plcMem.M_CONFIG_SUFFIX: return (int)TPLCMem2.M_CONFIG_SUFFIX;
        case plcMem.M_CONFIG_SUFFIX_1: return (int)TPLCMem2.M_CONFIG_SUFFIX_1;
        case plcMem.M_CONFIG_SUFFIX_2: return (int)TPLCMem2.M_CONFIG_SUFFIX_2;
        case plcMem.M_CONFIG_SUFFIX_3: return (int)TPLCMem2.M_CONFIG_SUFFIX_3;
        case plcMem.M_CONFIG_SUFFIX_4: return (int)TPLCMem2.M_CONFIG_SUFFIX_4;
        case plcMem.M_CONFIG_SUFFIX_5: return (int)TPLCMem2.M_CONFIG_SUFFIX_5;
        case plcMem.M_CONFIG_SUFFIX_6: return (int)TPLCMem2.M_CONFIG_SUFFIX_6;
        case plcMem.M_CONFIG_SUFFIX_7: return (int)TPLCMem2.M_CONFIG_SUFFIX_7;
        case plcMem.M_CONFIG_SUFFIX_8: return (int)TPLCMem2.M_CONFIG_SUFFIX_8;
        case plcMem.M_CONFIG_SUFFIX_9: return (int)TPLCMem2.M_CONFIG_SUFFIX_9;
        // M_TASTATURA_COIL exists only in the V2 layout. GetMemV1 returns 0 for it through its
        // default branch.
        case plcMem.M_TASTATURA_COIL: return (int)TPLCMem2.M_TASTATURA_COIL;
        default: return 0;
      }
    }

    /// <summary>
    /// Translates a logical PLC bit into the bit number used by the current board. T1110 always
    /// uses the V1 layout. On the two EXT_IP boards the choice depends on _subBoard. Any other
    /// board or sub-board falls through and returns 0, the same value the V1 and V2 tables give for
    /// an unmapped bit. Callers therefore cannot tell "no mapping" from a real bit 0.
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
              // The layout switches at Livello 14: below it the V1 numbering is used, from 14
              // upward V2. Mem2Mem uses the same threshold, so change both together or bits and
              // memory will disagree.
              if (Livello < 14)
                return GetBitV1(n);
              else
                return GetBitV2(n);
            case TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD:
              return GetBitV1(n);
          }
          break;
      }

      return 0;
    }

    /// <summary>
    /// Same board and sub-board dispatch as Bit2Bit, applied to PLC memory addresses. Unknown
    /// boards return 0.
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
    /// reg is widened to int before the shift, so any n from 8 to 31 reads a zero bit and returns
    /// false. C# masks an int shift count to its low 5 bits, so n = 33 reads bit 1.
    /// </summary>
    public static Boolean read_bit(byte reg, byte n)
    {
      if ((((reg) >> (n)) & 1) == 1) return true; else return false;
    }

    /// <summary>
    /// Bits shifted above bit 7 are dropped by the byte cast. For example, n = 8 returns reg
    /// unchanged.
    /// </summary>
    public static byte set_bit(byte reg, byte n)
    {
      return (byte)((reg) | 1 << (n));
    }

    /// <summary>
    /// For n at 8 or above, the mask's low byte is all ones, so reg comes back unchanged.
    /// </summary>
    public static byte clear_bit(byte reg, byte n)
    {
      return (byte)((reg) & ~(1 << (n)));
    }

    public static Boolean read_bit(uint reg, byte n)
    {
      if ((((reg) >> (n)) & 1) == 1) return true; else return false;
    }

    /// <summary>
    /// 1 &lt;&lt; n is computed as an int, so the shift count wraps at 32: n = 32 sets bit 0. For n
    /// = 31 the negative int sign-extends when widened, but the final uint cast keeps only bit 31.
    /// </summary>
    private static uint set_bit(uint reg, byte n)
    {
      return (uint)((reg) | 1 << (n));
    }

    /// <summary>
    /// The shift count wraps at 32 as in set_bit, so n = 32 clears bit 0.
    /// </summary>
    private static uint clear_bit(uint reg, byte n)
    {
      return (uint)((reg) & ~(1 << (n)));
    }

    /// <summary>
    /// A ulong shift count is masked to 6 bits, so n = 64 reads bit 0.
    /// </summary>
    public static Boolean read_bit(UInt64 reg, byte n)
    {
      if ((((reg) >> (n)) & 1) == 1) return true; else return false;
    }

    /// <summary>
    /// The 1 is cast to UInt64 before shifting, so bits 32 to 63 are reachable. The int-based uint
    /// overload cannot reach them.
    /// </summary>
    private static UInt64 set_bit(UInt64 reg, byte n)
    {
      return (UInt64)((reg) | (UInt64)1 << (n));
    }

    private static UInt64 clear_bit(UInt64 reg, byte n)
    {
      return (UInt64)((reg) & ~((UInt64)1 << (n)));
    }

    /// <summary>
    /// Maps an input number to the T1110 input code. Return value 0 means "no code". Inputs 2 to 7
    /// are listed but deliberately fall to 0, the same as any unlisted number. The codes do not
    /// follow the input order: for example, 12 maps to 0x0B and 8 maps to 0x10.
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
    /// This table is identical to GetInputT1110 entry for entry. Change both together unless the
    /// two boards are meant to diverge.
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
    /// V-series mapping. Inputs 37 and 38 go to 0x11 and 0x12 here, not 0x01 and 0x02, and 28 to 31
    /// map to 0x09 to 0x0C. Unlisted inputs return 0.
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
    /// T1110 system inputs 1 to 24 map to the same number, for example 16 maps to 0x10. Anything
    /// outside that range returns 0.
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
    /// Unlike the T1110 system table, this mapping is not the identity. Inputs 12 to 16 shift down
    /// to 0x08 to 0x0C. Inputs 17 to 24 keep their number. Extra inputs 38 and 43 to 52 fill 0x0D,
    /// 0x0E and 0x19 to 0x1F. Unlisted inputs, including 8 to 11, return 0.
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
