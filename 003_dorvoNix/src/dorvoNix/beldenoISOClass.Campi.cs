/*
 * Declares the shared state of beldenoISOClass: axis indices and per-axis arrays, I/O images,
 * connection objects and locks, firmware, error, ISO, biarc, lookahead, machine, PLC and loading
 * settings, plus enums that give names to I/O numbers. It holds no methods, and every field is
 * static, so there is one copy per process, shared by all instances and threads. Each value is
 * only a starting default until other code assigns it. Static initializers run in textual order
 * before the class is first used, so every array, mutex, stopwatch and client here exists before
 * any method runs.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net.Sockets;
using System.Threading;

namespace dorvoNix
{
    /// <summary>
    /// The field block of beldenoISOClass that the other pieces use and none declares. Types and
    /// defaults come from 019_Vserverlib's copy of the class where it has them, from the accessors
    /// of LansaTra.SelnovelCFGClass, and otherwise from their use.
    /// </summary>
    public partial class beldenoISOClass
    {
        #region ASSI
        /// <summary>
        /// These indices are mutable static fields, not constants. They number the eight slots of
        /// the axis arrays below, from ASSEX = 0 to ASSEB = 7, and must keep the same numbers as
        /// TAxe.
        /// </summary>
        public static UInt16 ASSEX = 0;
        public static UInt16 ASSEY = 1;
        public static UInt16 ASSEZ = 2;
        public static UInt16 ASSEW = 3;
        public static UInt16 ASSEC = 4;
        public static UInt16 ASSEU = 5;
        public static UInt16 ASSEV = 6;
        public static UInt16 ASSEB = 7;

        /// <summary>
        /// Members count up from 0, so (int)TAxe.ASSEZ is 2, the same as the ASSEZ field; changing
        /// one list without the other makes the two namings disagree.
        /// </summary>
        public enum TAxe { ASSEX = 0, ASSEY, ASSEZ, ASSEW, ASSEC, ASSEU, ASSEV, ASSEB };

        /// <summary>
        /// Each axis array has eight slots, one per index 0 to 7, and starts at zero; index 8
        /// throws IndexOutOfRangeException.
        /// </summary>
        public static double[] Vmax = new double[8];
        public static Double[] Qzero = new Double[8];
        public static Double[] Qmin = new Double[8];
        public static Double[] Qmax = new Double[8];
        /// <summary>
        /// Pulse counts are unsigned 32-bit and millimetre values double, each kept per axis and
        /// zero until configured.
        /// </summary>
        public static UInt32[] Enc_imp = new UInt32[8];
        public static double[] Enc_mm = new double[8];
        /// <summary>
        /// Unlike the axis arrays, these hold only two slots, indices 0 and 1.
        /// </summary>
        public static UInt16[] OvrAdcMin = new UInt16[2];
        public static UInt16[] OvrAdcMax = new UInt16[2];
        /// <summary>
        /// All gain factors start at 0 until set.
        /// </summary>
        public static float Kpx = 0;
        public static float Kpy = 0;
        public static float KpxLama = 0;
        public static float KpyLama = 0;
        public static float KpxFresa = 0;
        public static float KpyFresa = 0;

        /// <summary>
        /// Eight slots per array, one per axis index; elements start at the default of
        /// TInfoAxisDataType.
        /// </summary>
        public static TInfoAxisDataType[] InfoAxis = new TInfoAxisDataType[8];
        public static TInfoAxisDataType[] InfoAxisExp = new TInfoAxisDataType[8];
        /// <summary>
        /// Byte arrays of eight entries hold 64 bits each; the exp and IO1 variants are separate
        /// buffers of the same size.
        /// </summary>
        public static byte[] inp = new byte[8];
        public static byte[] outp = new byte[8];
        public static int[] dacext = new int[8];
        public static byte[] inpexp = new byte[8];
        public static byte[] outpexp = new byte[8];
        public static int[] dacextexp = new int[8];
        public static byte[] inpexpIO1 = new byte[8];
        public static byte[] outpexpIO1 = new byte[8];
        /// <summary>
        /// Hold flags cover 256 entries each and all start false.
        /// </summary>
        public static bool[] inp_hold = new bool[256];
        public static bool[] out_hold = new bool[256];

        /// <summary>
        /// Declared without initializers, so every one of these doubles starts at 0.0.
        /// </summary>
        public static double xOld, yOld, zOld, wOld, cOld, uOld, vOld;
        public static double xTot, yTot, zTot, wTot, cTot, uTot, vTot;
        public static double xyTot_T1, xyTot_T2;
        #endregion ASSI

        #region COSTANTI
        /// <summary>
        /// Static readonly rather than const, so it is fixed at type initialization and cannot be
        /// reassigned.
        /// </summary>
        private static readonly bool DEF_OVRDLL = false;
        /// <summary>
        /// The four report codes are distinct single bits (1, 2, 4, 8), so they can be combined
        /// with | and tested with &amp;; for example 1 | 4 = 5 selects both CMD and INP.
        /// </summary>
        private const UInt32 DEF_REPORT_CMD = 1;
        private const UInt32 DEF_REPORT_OUT = 2;
        private const UInt32 DEF_REPORT_INP = 4;
        private const UInt32 DEF_REPORT_DBG = 8;
        private static readonly bool SELNOVEL2IN = true;
        private static readonly bool IN2SELNOVEL = false;
        public static readonly ushort IP_MAX_STR_ISO = 51;
        private static readonly UInt16 I_KEY_START = 22;
        /// <summary>Bit 31 of the emergency list ("Colloquio PC"): the link to the PC is lost.</summary>
        private const UInt32 CONNECTION = 0x80000000;
        /// <summary>
        /// Holds the powers of ten 10^0 to 10^4, so powerConst[3] is 1000. Being Int16, no entry
        /// can exceed 32767, and index 5 is out of range.
        /// </summary>
        private static Int16[] powerConst = new Int16[] { 1, 10, 100, 1000, 10000 };
        #endregion COSTANTI

        #region CONNESSIONE
        /// <summary>Blocks a second inOpenCnc: this instance is a TCP client of the one holding the board.</summary>
        public static bool GiaConnesso = false;
        /// <summary>
        /// Connection state flags all start false and the contact counter at 0.
        /// </summary>
        public static bool ConnessioneRifiutata = false;
        public static bool ConnectionCompleted = false;
        public static bool ConnectionStarted = false;
        public static bool chiudi = false;
        public static bool esci = false;
        public static long contatt = 0;
        /// <summary>
        /// The client is created once at type initialization, unconnected, and is shared by the
        /// whole process together with the 64 KiB receive buffer below.
        /// </summary>
        public static TcpClient client = new TcpClient();
        public static byte[] bufferrx = new byte[65536];
        /// <summary>
        /// Each Mutex is unnamed and not initially owned. A Mutex must be released by the thread
        /// that acquired it. The four report mutexes pair with the four report bits above.
        /// </summary>
        public static Mutex mut = new Mutex();
        public static Mutex mutReportCmd = new Mutex();
        public static Mutex mutReportInp = new Mutex();
        public static Mutex mutReportOut = new Mutex();
        public static Mutex mutReportDbg = new Mutex();
        public static string pathDll = "";
        public static int DebugMode = 0;
        public static bool fDebugConnect = false;
        public static bool emergency = false;
        public static bool er = false;
        public static bool fManuale = false;
        #endregion CONNESSIONE

        #region FIRMWARE
        /// <summary>
        /// Firmware levels start at 0; the two LivelliFW objects are created here so they are never
        /// null.
        /// </summary>
        public static int Livello = 0;
        public static int LivelloDll = 0;
        private static LivelliFW FirmWareLevel = new LivelliFW();
        private static LivelliFW InDLL_Level = new LivelliFW();
        #endregion FIRMWARE

        #region ERRORI
        /// <summary>Tells whether the board reported an error ("%81 Q0").</summary>
        public static string CodeErrorStr = "0";
        /// <summary>
        /// The error counters, flags and values start cleared, with fErrorStr empty.
        /// </summary>
        public static int CodeErrorCount = 0;
        public static int fError = 0;
        public static short fErrorVal1 = 0;
        public static short fErrorVal2 = 0;
        public static string fErrorStr = "";
        public static UInt32 normalSelnovel = 0;
        /// <summary>
        /// New string arrays hold null in every slot, so an alarm or input text read before it is
        /// filled gives null, not an empty string.
        /// </summary>
        public static string[] AlmStrCentrale = new string[32];
        public static string[] AlmStrConfig = new string[4];
        public static string[] AlmCanale = new string[8];
        public static string[] AlmFault = new string[4];
        public static string[] AlmLimit = new string[4];
        public static string[] TextInput = new string[32];
        #endregion ERRORI

        #region ISO
        /// <summary>
        /// PRECISION and fDEC are separate fields that both mean three decimals: 2.5.ToString("F3")
        /// gives "2.500". Changing one without the other makes them disagree.
        /// </summary>
        public static UInt16 PRECISION = 3;
        public static string fDEC = "F3";
        /// <summary>
        /// The input and output decimal separators both start as '.'.
        /// </summary>
        public static char nDecIn = '.';
        public static char nDecOut = '.';
        public static bool inISO = false;
        /// <summary>
        /// While an ISO program runs (inISO), its translated lines go to fileisodst and from there
        /// in chunk files (ISOTEMP\temp$N.iso) to the board, as ISOWorkThread sends them.
        /// </summary>
        public static bool isoFile = true;
        /// <summary>
        /// Starts as an empty array, not null, so its Length reads 0 before any program is loaded.
        /// </summary>
        public static string[] fisosrc = new string[0];
        public static int isoSink = 0;
        public static int isoCountIP = 0;
        public static int lineNum = 0;
        public static int lineISOStop = 0;
        public static int pezziISOStop = 0;
        public static long MAX_BUF_START = 0;
        /// <summary>
        /// Twenty command slots, each null until written, with the multicommand counter at 0.
        /// </summary>
        public static string[] mCommand = new string[20];
        public static int multicommand = 0;
        /// <summary>
        /// One List shared by the whole process; List&lt;T&gt; does not synchronize concurrent
        /// writers itself.
        /// </summary>
        public static List<string> ListCmd = new List<string>();
        public static string lastISO = string.Empty;
        public static string StrOldDeb = string.Empty;
        /// <summary>
        /// One last-acceleration value per axis index, eight in all.
        /// </summary>
        public static float[] lastAcc = new float[8];
        public static float lastAccSet = 0;
        public static float actualFeed = 0;
        public static int fCountPoint = 0;
        public static float fIsoLinePack = 0;
        public static bool fTestTotalFeed = false;
        /// <summary>
        /// Private wait value, default 10, not settable from outside the class.
        /// </summary>
        private static UInt32 tWaitCompareDato = 10;
        public static bool changeKvel = false;
        public static bool fSpeedMode = false;
        public static bool fSpeedModeAP = false;
        public static bool fHold = false;
        public static int qualeM = 0;
        public static int ttt = 0;
        /// <summary>
        /// A new Stopwatch is stopped with zero elapsed time; it measures nothing until Start or
        /// Restart is called.
        /// </summary>
        public static Stopwatch logTime = new Stopwatch();
        public static Stopwatch tWork = new Stopwatch();
        #endregion ISO

        #region BIARCO
        /// <summary>
        /// Biarc tuning defaults: a distance error of 0.05, a minimum length of 0.01, and a buffer
        /// of 1000 with a vision window of 4.
        /// </summary>
        public static double m_dErroreDistanza = 0.05;
        public static double m_dSogliaLungMin = 0.01;
        public static Int32 m_nDimVision = 4;
        public static Int32 m_nDimBuffer = 1000;
        /// <summary>
        /// The G1 threshold and its Norm variant both default to 10, while the Box variant defaults
        /// to 3.
        /// </summary>
        public static double m_dSogliaG1 = 10;
        public static double m_dSogliaG1Box = 3;
        public static double m_dSogliaG1Norm = 10;
        /// <summary>
        /// The radius limits default in rising order: 3, then 60, then 1000, with a lower floor of
        /// 1 in m_RaggioMinLimite.
        /// </summary>
        public static double m_RaggioMin = 3;
        public static double m_RaggioMaxCorre = 60;
        public static double m_RaggioMax = 1000;
        public static double m_FeedMin = 0.5;
        public static double m_G0Limit = 100;
        public static double m_G1Limit = 100;
        public static double m_RaggioMinLimite = 1;
        public static double m_dRapp = 20;
        public static double m_Angolo = 30;
        public static double m_AngoloMin = 5;
        public static double m_AngoloBiArc = 0;
        public static UInt32 m_attesaISO = 0;
        /// <summary>
        /// The feed and acceleration reduction factors default to 1 and the Z acceleration
        /// multiplier to 0.
        /// </summary>
        public static double m_FeedRed = 1;
        public static double m_AccRed = 1;
        public static double m_divBiarcAcc = 1;
        public static double m_mulBiarcAccZ = 0;
        public static int m_MaxPoint = 0;
        public static float m_TempoImpegnoMicro = 0;
        public static bool fLabelBiarc = false;
        /// <summary>
        /// The arc speed factor defaults to 10 and its Norm variant to 1000, while the M56 variants
        /// and the zero-speed values start at 0.
        /// </summary>
        public static float KVelG2G3 = 10;
        public static float KVelG2G3Norm = 1000;
        public static float KVelG2G3M56 = 0;
        public static float CoeffAccM56 = 0;
        public static float ZeroVelNorm = 0;
        public static float ZeroVelM56 = 0;
        #endregion BIARCO

        #region LOOKAHEAD
        /// <summary>
        /// All lookahead settings start at 0 or false, so lookahead starts off.
        /// </summary>
        public static int fEnableLookahead = 0;
        public static bool lookaheadMode = false;
        public static bool lookaheadModeSoft = false;
        public static int fLookaheadStep = 0;
        public static int fLookaheadAngle = 0;
        public static int fLookaheadAngleZero = 0;
        public static int fLookaheadArcMult = 0;
        public static int fLookaheadMinRap = 0;
        public static int fLookaheadPercMin = 0;
        public static int fLookaheadRagMin = 0;
        public static int fLookaheadTanMin = 0;
        public static float fLookaHeadG2G3Ang = 0;
        public static float fLookaHeadG2G3Len = 0;
        #endregion LOOKAHEAD

        #region MACCHINA
        /// <summary>
        /// Machine-type flags all start false.
        /// </summary>
        public static bool fSistema = false;
        public static bool fSistemaHiwin = false;
        public static bool fFresa = false;
        public static bool fGeminus = false;
        public static bool fVseries = false;
        public static bool fCoil = false;
        /// <summary>
        /// Starts at 255, which is byte.MaxValue, and not at 0 like the other machine fields.
        /// </summary>
        public static byte fTesta = 255;
        public static byte fUte45 = 0;
        public static int _zeroHiwinX = 0;
        public static int _zeroHiwinY = 0;
        public static float OffsetL = 0;
        public static float OffsetT = 0;
        public static float OffsetX = 0;
        public static float OffsetY = 0;
        public static float fLimiteOffsetLdinamico = 0;
        public static int NumAnalog = 0;
        public static float GiriMinFresa = 0;
        public static float GiriMaxFresa = 0;
        public static float PointMaxFresa = 0;
        public static float TempoAttesaFresa = 0;
        public static float TempoFresaOff = 0;
        public static float TempoRaffreddamentoOFF = 0;
        public static int fFresaOn = 0;
        public static float QtaTastatura = 0;
        public static float QtaAria = 0;
        public static float QtaLavoro = 0;
        public static int inTastatura = 0;
        /// <summary>
        /// Twenty flags, all false, with the previous value kept separately as an int.
        /// </summary>
        public static bool[] cmdTorretta = new bool[20];
        public static int cmdTorrettaOld = 0;
        public static int f2ndPompa = 0;
        public static int fTime2ndPompa = 0;
        public static int fPompaOn = 0;
        public static bool fTermicoPompa = false;
        public static int nTermicoPompa = 0;
        public static int selPompa = 0;
        public static bool inverterOkDisable = false;
        public static bool mandRiposoMask = false;
        public static bool fM3 = false;
        public static bool fM3StatoTesta1 = false;
        public static bool fM3StatoTesta2 = false;
        public static bool fReportHinstory = false;
        public static bool statAppend = false;
        /// <summary>
        /// One shared list that gathers statistics lines, with statAppend starting false.
        /// </summary>
        public static List<string> statisticheList = new List<string>();
        /// <summary>The configurations of several machines (config.xml, one per Matricola).</summary>
        public static SoltaTix.GlobalConfig globalConfig = new SoltaTix.GlobalConfig();
        #endregion MACCHINA

        #region PLC
        /// <summary>
        /// PLCTime defaults to 10. The stopwatches below start stopped and must be started before
        /// they time anything.
        /// </summary>
        public static int PLCTime = 10;
        public static Stopwatch tPLC = new Stopwatch();
        public static Stopwatch SampleTime = new Stopwatch();
        public static Stopwatch PlcDalay = new Stopwatch();
        public static Stopwatch tAbbassaTesta = new Stopwatch();
        public static Stopwatch tInvExtraScarico = new Stopwatch();
        /// <summary>
        /// The work and booking flags all start false.
        /// </summary>
        public static bool inWork = false;
        public static bool inWorkSX = false;
        public static bool inWorkDX = false;
        public static bool fEnablePrenotazione = false;
        public static bool fPrenotaSX = false;
        public static bool fPrenotaDX = false;
        public static bool fFoglioMaxi = false;
        public static bool fRiservaFogli = false;
        public static int fResetMag = 0;
        #endregion PLC

        #region CARICO/SCARICO
        /// <summary>
        /// Loading and unloading modes start at 0 and their flags at false.
        /// </summary>
        public static int fCarico = 0;
        public static int fScarico = 0;
        public static int fConveyorLenght = 0;
        public static bool fNoBascula = false;
        public static bool fExtraScarico = false;
        public static bool VuotoOff = false;
        /// <summary>
        /// Declared without initializers, so fM100 to fM111 all start at 0.
        /// </summary>
        public static int fM100, fM101, fM102, fM103, fM104, fM105, fM106, fM107, fM108, fM109, fM110, fM111;
        public static int fM200 = 0;
        public static bool fM200KO = false;
        public static int fM200Spia = 0;
        public static bool fM200Wait = false;
        public static long timeOutCicloCount = 0;

        /// <summary>
        /// Each line declares a value with XML and _corre companions. The initializer binds only to
        /// the first name, so QtaCarico starts at 850 while QtaCaricoXML and QtaCarico_corre start
        /// at 0.
        /// </summary>
        public static float QtaCarico = 850, QtaCaricoXML, QtaCarico_corre;
        public static float QtaScarico = 0, QtaScaricoXML, QtaScarico_corre;
        public static float QtaDeltaC = 400, QtaDeltaCXML, QtaDeltaC_corre;
        public static float DeltaQtaCarico, DeltaQtaCaricoXML, DeltaQtaCarico_corre;
        public static float VelCaricoX = 20, VelCaricoXXML, VelCaricoX_corre;
        public static float VelCaricoC = 20, VelCaricoCXML, VelCaricoC_corre;
        public static float VelScaricoC = 20, VelScaricoCXML, VelScaricoC_corre;
        /// <summary>
        /// The time triplets follow the same pattern: only the first field gets 500, and the XML
        /// and _corre copies start at 0.
        /// </summary>
        public static int TempoDiscesa = 500, TempoDiscesaXML, TempoDiscesa_corre;
        public static int TempoVuotoOn = 500, TempoVuotoOnXML, TempoVuotoOn_corre;
        public static int TempoVuotoOff = 500, TempoVuotoOffXML, TempoVuotoOff_corre;
        public static int InibitTime = 500, InibitTimeXML, InibitTime_corre;
        /// <summary>
        /// timeOutCiclo is a long that starts at 6000, and its counter timeOutCicloCount above
        /// starts at 0.
        /// </summary>
        public static long timeOutCiclo = 6000, timeOutCicloXML, timeOutCiclo_corre;
        /// <summary>
        /// The tM values are shorts; the largest default, 1500 for tM111, fits well under the short
        /// limit of 32767.
        /// </summary>
        public static short tM100 = 5, tM100XML, tM100_corre;
        public static short tM101 = 5, tM101XML, tM101_corre;
        public static short tM102 = 5, tM102XML, tM102_corre;
        public static short tM103 = 5, tM103XML, tM103_corre;
        public static short tM104 = 5, tM104XML, tM104_corre;
        public static short tM105 = 5, tM105XML, tM105_corre;
        public static short tM105b = 5, tM105bXML, tM105b_corre;
        public static short tM106 = 5, tM106XML, tM106_corre;
        public static short tM107 = 500, tM107XML, tM107_corre;
        public static short tM110 = 100, tM110XML, tM110_corre;
        public static short tM111 = 1500, tM111XML, tM111_corre;
        public static short tM200Inv = 0, tM200InvXML, tM200Inv_corre;
        /// <summary>
        /// Temporary load and unload values and the conveyor settings start at 0, except
        /// LunghTappeto at 500.
        /// </summary>
        public static float QtaCaricoTmp = 0;
        public static float QtaScaricoTmp = 0;
        public static float LunghTappeto = 500;
        public static int TipoTappeto = 0;
        public static float ParkTappeto = 0;
        public static float OffsetParkTappeto = 0;
        public static float OffsetParkTappetoXML = 0;
        public static float QtaStartTappeto = 0;
        public static float ExtraScarico = 0;
        public static float TempoInvExtraScarico = 0;
        #endregion CARICO/SCARICO

        /// <summary>Logical input numbers the code names by function (mapped to Input).</summary>
        public enum intInput
        {
            /// <summary>
            /// Takes its number from Input.I_FC_TESTA_ALTA2, so a change there changes this member
            /// too.
            /// </summary>
            inToolCarierClampingCheck = Input.I_FC_TESTA_ALTA2,
        }

        /// <summary>Logical output numbers the code names by function (mapped to Output).</summary>
        public enum intOutput
        {
            /// <summary>
            /// Both members take their numbers from the Output constants for the X and Y zero
            /// outputs.
            /// </summary>
            outMagMorseX = Output.O_ZEROX_HWIN,
            outMagMorseY = Output.O_ZEROY_HWIN,
        }

        /// <summary>The I/O named by the error handling of the T1100_6 board (mapped to Input/Output).</summary>
        public enum TBeldenoBoardIOType
        {
            /// <summary>
            /// Each name takes its number from an existing Output or Input member, so the two names
            /// stay bound to the same I/O number.
            /// </summary>
            OUT_XCLAMP = Output.O_SBLOCCA_CARTONE,
            OUT_YCLAMP = Output.O_SBLOCCA_CARTONE_DX,
            IN_FEEDARMBACK = Input.I_PRELIEVO_ALTO,
            IN_FEEDARMFRONT = Input.I_PRELIEVO_BASSO,
            IN_FEEDSUCKINGARMFRONT = Input.I_BASCULA_BASSO,
            IN_FEEDSUCKINGARMBACK = Input.I_BASCULA_ALTO,
        }
    }
}
