/*
 * Finds, opens and closes controller boards on serial ports and updates their firmware. The
 * inOpen* routines bind inDLL.dll and a plugin at run time from a chosen folder and create a
 * handler. They accept a port only once the transmit and receive counters show traffic. SearchCNC
 * and SearchExt walk the port list through them. BootMessage and EIMessage write a 28-byte
 * CRC-checked frame straight to the port. The UpdateFirmware* routines reboot a board, copy files
 * to the removable drive it exposes, eject it and wait for it to vanish. All handles, modules and
 * delegates are static, so each open replaces the previous one.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.IO;
using System.IO.Ports;

namespace SybeTo
{
    /// <summary>
    /// Every member is static. pathDll is the folder prefix, ending in a backslash, that the
    /// loaders join directly to the library file names; it is relative, so LoadLibrary resolves it
    /// against the current directory. h1 holds the main-board handler that every inDLL call
    /// receives, and inCloseCnc treats IntPtr.Zero there as no connection. h_ext holds the
    /// external-board handle from AddBoardHandler, and the ARMDLL close paths skip DelBoardHandler
    /// while it is IntPtr.Zero.
    /// </summary>
    class eradll
    {
        //for old shared
        private static string pathDll = ".\\inDLL_12\\";
        //HANDLER
        public unsafe static IntPtr h1;
        //HANDLER EXT
        public unsafe static IntPtr h_ext;
        /// <summary>
        /// Handle of inDLL.dll from the last LoadLibrary, or IntPtr.Zero if LoadLibrary failed; it
        /// is freed through unLoadDLL together with module1.
        /// </summary>
        public static IntPtr module;
        /// <summary>
        /// Handle of the plugin loaded next to inDLL.dll: Plugin_ISO.dll on the T1110 path,
        /// Plugin_IP.dll on every other path.
        /// </summary>
        public static IntPtr module1;

        /// <summary>
        /// The values cross into the native AddComHandler call as integers, so a member's position
        /// is its code: T1110 is 3, T1100_6_EXT_IP is 13, EI0400_EXT_IP is 15, EI0800_EXT_IP is 16
        /// and T1100_6_EXT_IP_OLD is 17. The UNUSED members hold those numbers in place, and
        /// removing or reordering any member shifts every code after it.
        /// </summary>
        public enum TBoardType
        {
            BOARDTYPE_NONE = 0,     // Tipo Scheda Non Definito
            BOARDTYPE_UNUSED_1,     // Tipo Scheda Non Utilizzato
            BOARDTYPE_UNUSED_2,     // Tipo Scheda Non Utilizzato
            BOARDTYPE_T1110,        // Tipo Scheda T1110 Library BOARDLIB_ERA_BYTE
            BOARDTYPE_UNUSED_4,     // Tipo Scheda Non Utilizzato
            BOARDTYPE_UNUSED_5,     // Tipo Scheda Non Utilizzato
            BOARDTYPE_UNUSED_6,     // Tipo Scheda Non Utilizzato
            BOARDTYPE_UNUSED_7,     // Tipo Scheda Non Utilizzato
            BOARDTYPE_UNUSED_8,     // Tipo Scheda Non Utilizzato
            BOARDTYPE_T1100_6_IP,   // Tipo Scheda T1100 Library BOARDLIB_INTERPOLATION
            BOARDTYPE_UNUSED_10,    // Tipo Scheda Non Utilizzato
            BOARDTYPE_UNUSED_11,    // Tipo Scheda Non Utilizzato
            BOARDTYPE_UNUSED_12,    // Tipo Scheda Non Utilizzato
            BOARDTYPE_T1100_6_EXT_IP, // Tipo Scheda T1100 Library BOARDLIB_INTERPOLATION come esterna
            BOARDTYPE_UNUSED_14,    // Tipo Scheda Non Utilizzato
            BOARDTYPE_EI0400_EXT_IP,    // Tipo Scheda EI0400
            BOARDTYPE_EI0800_EXT_IP,     // Tipo Scheda EI0800
            BOARDTYPE_T1100_6_EXT_IP_OLD,  // Tipo Scheda EI0600
            BOARDTYPE_END           // Massimo Tipo Schede
        }

        public enum TDevInterfaceType
        {
            DEVINTTYPE_NONE = 0,
            DEVINTTYPE_COMPORT,
            DEVINTTYPE_USB,
            DEVINTTYPE_END
        }

        /// <summary>
        /// The codes run without gaps. Members 0 to 15 are set explicitly, the numbered
        /// placeholders take 16 to 28, and PARAM, SETUP and CONNECT follow as 29, 30 and 31.
        /// Inserting a member before them changes their values.
        /// </summary>
        public enum TBoardErrors                        //costanti errori scheda corrente
        {
            BOARD_ERR_FAULT1 = 0,                       //errore in fault ax 1
            BOARD_ERR_FAULT2 = 1,                       //errore in fault ax 2
            BOARD_ERR_FAULT3 = 2,                       //errore in fault ax 3
            BOARD_ERR_FAULT4 = 3,                       //errore in fault ax 4
            BOARD_ERR_ERRINS1 = 4,                      //errore inseguimento ax 1
            BOARD_ERR_ERRINS2 = 5,                      //errore inseguimento ax 2
            BOARD_ERR_ERRINS3 = 6,                      //errore inseguimento ax 3
            BOARD_ERR_ERRINS4 = 7,                      //errore inseguimento ax 4
            BOARD_ERR_ERRRIF1 = 8,                      //errore riferimento ax 1
            BOARD_ERR_ERRRIF2 = 9,                      //errore riferimento ax 2
            BOARD_ERR_ERRRIF3 = 10,                     //errore riferimento ax 3
            BOARD_ERR_ERRRIF4 = 11,                     //errore riferimento ax 4
            BOARD_ERR_ERRTOL1 = 12,                     //errore di tolleranza ax 1
            BOARD_ERR_ERRTOL2 = 13,                     //errore di tolleranza ax 2
            BOARD_ERR_ERRTOL3 = 14,                     //errore di tolleranza ax 3
            BOARD_ERR_ERRTOL4 = 15,                     //errore di tolleranza ax 4
            BOARD_ERR_16,
            BOARD_ERR_17,
            BOARD_ERR_18,
            BOARD_ERR_19,
            BOARD_ERR_20,
            BOARD_ERR_21,
            BOARD_ERR_22,
            BOARD_ERR_23,
            BOARD_ERR_24,
            BOARD_ERR_25,
            BOARD_ERR_26,
            BOARD_ERR_27,
            BOARD_ERR_28,
            BOARD_ERR_PARAM,                            //errore caricamento file param
            BOARD_ERR_SETUP,                            //errore caricamento file setup
            BOARD_ERR_CONNECT                           //errore connessione DLL
        };

        //ERRORI aggiuntivi scheda ext
        public enum TBoardErrorsExt
        {
            BOARD_ERREXT_ENABLED1 = 0,                //errore extenal input axis enable 1
            BOARD_ERREXT_ENABLED2 = 1,                //errore extenal input axis enable 2
            BOARD_ERREXT_ENABLED3 = 2,                //errore extenal input axis enable 3
            BOARD_ERREXT_ENABLED4 = 3,                //errore extenal input axis enable 4
            BOARD_ERREXT_LINKED1 = 4,                 //errore extenal input axis liked 1
            BOARD_ERREXT_LINKED2 = 5,                 //errore extenal input axis liked 2
            BOARD_ERREXT_LINKED3 = 6,                 //errore extenal input axis liked 3
            BOARD_ERREXT_LINKED4 = 7,                 //errore extenal input axis liked 4
            /// <summary>
            /// The explicit 8 continues straight after the eight named inputs. The rest follow
            /// implicitly, ending with BOARD_ERREXT_31 at 31.
            /// </summary>
            BOARD_ERREXT_8 = 8,
            BOARD_ERREXT_9,
            BOARD_ERREXT_10,
            BOARD_ERREXT_11,
            BOARD_ERREXT_12,
            BOARD_ERREXT_13,
            BOARD_ERREXT_14,
            BOARD_ERREXT_15,
            BOARD_ERREXT_16,
            BOARD_ERREXT_17,
            BOARD_ERREXT_18,
            BOARD_ERREXT_19,
            BOARD_ERREXT_20,
            BOARD_ERREXT_21,
            BOARD_ERREXT_22,
            BOARD_ERREXT_23,
            BOARD_ERREXT_24,
            BOARD_ERREXT_25,
            BOARD_ERREXT_26,
            BOARD_ERREXT_27,
            BOARD_ERREXT_28,
            BOARD_ERREXT_29,
            BOARD_ERREXT_30,
            BOARD_ERREXT_31
        };

        /// <summary>
        /// A plain value type of eight doubles under the default sequential layout, 64 bytes in
        /// declaration order.
        /// </summary>
        public struct TInfoAxisDataType
        {
            public double pos;
            public double vel;
            public double acc;
            public double post;                         //PosT
            public double velt;
            public double acct;
            public double err;
            public double outp;
        }

        /// <summary>
        /// Holds a reference to a managed array of Tab, and each Tab holds two more managed arrays.
        /// A default-constructed instance leaves tab, dac and um all null until they are allocated.
        /// </summary>
        unsafe public struct TModVelDataType                   //struttura per modifica velocita
        {
            public Tab[] tab;
        }

        unsafe public struct Tab
        {
            public int[] dac;
            public int[] um;    //in micron
        }

        /// <summary>
        /// A separate numbering for boards opened through ARMDLL. EI0100 is 3, EI1616 is 4 and
        /// EI0103 is 14; inOpenEI100, inOpenEI1616 and inOpenEI103 pass these values to
        /// AddBoardHandler. It does not line up with TBoardType: EI0400 is 10 here but 15 there.
        /// </summary>
        public enum eTBoardType
        {
            BOARDTYPE_NONE = 0,     // Tipo Scheda Non Definito o non rilevato
            BOARDTYPE_EI0010,       // Tipo Scheda EI0010
            BOARDTYPE_EI0020,       // Tipo Scheda EI0020
            BOARDTYPE_EI0100,       // Tipo Scheda EI0100    scheda entry base T1100
            BOARDTYPE_EI1616,       // Tipo Scheda EI1616
            BOARDTYPE_EI4A4A,       // Tipo Scheda EI4A4A
            BOARDTYPE_EI5002,       // Tipo Scheda EI5002
            BOARDTYPE_EI6001,
            BOARDTYPE_EI7001,
            BOARDTYPE_FREE09,
            BOARDTYPE_EI0400,       // Tipo Scheda EI0400
            BOARDTYPE_EI0800,       // Tipo Scheda EI0800
            BOARDTYPE_EI0101,
            BOARDTYPE_EI0102,
            BOARDTYPE_EI0103,
            BOARDTYPE_FREE15,
            BOARDTYPE_END           // Massimo Tipo Schede
        }


        //lettura DW inversa
        [StructLayout(LayoutKind.Explicit)]
        struct InvDW
        {
            /// <summary>
            /// Explicit layout overlays the 32-bit tmp with four single bytes, b1 at offset 0 up to
            /// b4 at offset 3. Writing tmp and reading b1..b4 therefore gives its bytes in memory
            /// order, lowest byte first on a little-endian machine.
            /// </summary>
            [FieldOffset(0)]
            public int tmp;
            [FieldOffset(3)]
            public byte b4;
            [FieldOffset(2)]
            public byte b3;
            [FieldOffset(1)]
            public byte b2;
            [FieldOffset(0)]
            public byte b1;
        }

        /// <summary>
        /// The same overlay for an unsigned 16-bit value, with b1 at offset 0 and b2 at offset 1.
        /// BootMessage and EIMessage store b2 before b1 in the frame, which on a little-endian
        /// machine puts the high byte first.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        struct InvUW
        {
            [FieldOffset(0)]
            public UInt16 tmp;
            [FieldOffset(1)]
            public byte b2;
            [FieldOffset(0)]
            public byte b1;
        }

        /// <summary>
        /// Signed 16-bit counterpart of InvUW, with the same byte positions.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        struct InvW
        {
            [FieldOffset(0)]
            public Int16 tmp;
            [FieldOffset(1)]
            public byte b2;
            [FieldOffset(0)]
            public byte b1;
        }



        /// <summary>
        /// Managed signatures for exports that are looked up by name in inDLL.dll and the plugins.
        /// The Load* helpers create the instances and store them in the static fields below, so
        /// those fields are null until a load has run. The types must match the native exports,
        /// because Marshal.GetDelegateForFunctionPointer has no way to check them.
        /// </summary>
        public unsafe delegate IntPtr GetVerDLLDelegate();
        /// <summary>
        /// The open routines pass idKey as the literal "T1110" or "T1006_PUM", and the library
        /// writes the new handle into handler.
        /// </summary>
        public unsafe delegate bool AddComHandlerDelegate(TBoardType t, String idKey, out IntPtr handler);
        public unsafe delegate bool CheckComHandlerDelegate(IntPtr handler);
        /// <summary>
        /// The handle is passed as out, so the field given, which is h1 in this class, is replaced
        /// by whatever value the library stores back.
        /// </summary>
        public unsafe delegate bool DelComHandlerDelegate(out IntPtr handler);
        public unsafe delegate IntPtr GetVerSoftDelegate(IntPtr handler);
        public unsafe delegate int GetLastErrorCodeDelegate(IntPtr handler);
        public unsafe delegate bool SetStatsDelegate(IntPtr handler);
        /// <summary>
        /// Reports the transmit, receive, timeout and CRC counters. The open routines use only the
        /// transmit and receive counts to judge that frames are flowing.
        /// </summary>
        public unsafe delegate bool GetStatsDelegate(IntPtr handler, out uint cntTX, out uint cntRX, out uint cntTO, out uint cntCRC);
        public unsafe delegate bool SetBoardBootingDelegate(IntPtr handler);
        public unsafe delegate bool SetBoardResettingDelegate(IntPtr handler);
        public unsafe delegate bool GetBoardVersionDelegate(IntPtr handler);
        public unsafe delegate bool SetWorkDelegate(IntPtr handler, bool on);
        /// <summary>
        /// Takes a port number and no handle, so it cannot address a particular handler. The open
        /// routines call it before AddComHandler.
        /// </summary>
        public unsafe delegate void ForceComDelegate(short com);
        public unsafe delegate bool SetSetupDelegate(IntPtr handler);
        public unsafe delegate bool GetSetupDelegate(IntPtr handler);
        public unsafe delegate bool SetParamDelegate(IntPtr handler);
        public unsafe delegate bool GetParamDelegate(IntPtr handler);
        public unsafe delegate bool LoadSetupFileDelegate(IntPtr handler, string filename);
        public unsafe delegate bool SaveSetupFileDelegate(IntPtr handler, string filename);
        public unsafe delegate bool LoadParamFileDelegate(IntPtr handler, string filename);
        public unsafe delegate bool SaveParamFileDelegate(IntPtr handler, string filename);
        public unsafe delegate bool FormSetupParamDelegate(IntPtr handler, IntPtr MainApp, string nameSetup, string nameParam, bool nocheck, bool ftouch);
        /// <summary>
        /// data is a raw pointer. The caller must keep at least size bytes there valid and unmoved
        /// for the whole call, and offset and size are forwarded as given.
        /// </summary>
        public unsafe delegate bool SetDataMemDelegate(IntPtr handler, void* data, int offset, int size);
        public unsafe delegate bool GetDataMemDelegate(IntPtr handler, void* data, int offset, int size);
        public unsafe delegate bool SetDataUserDelegate(IntPtr handler, void* data, int offset, int size);
        public unsafe delegate bool GetDataUserDelegate(IntPtr handler, void* data, int offset, int size);
        /// <summary>
        /// state points to a caller-owned bool that the library fills in; mem is passed through
        /// unchanged.
        /// </summary>
        public unsafe delegate bool GetPLCBitDelegate(IntPtr handler, int mem, bool* state);
        public unsafe delegate bool SetPLCBitDelegate(IntPtr handler, int mem);
        public unsafe delegate bool ResetPLCBitDelegate(IntPtr handler, int mem);
        public unsafe delegate bool ResetUserMemoryDelegate(IntPtr handler);
        public unsafe delegate bool ClearPLCMemDelegate(IntPtr handler);

        //dichiarazione funzioni DLL
        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern IntPtr LoadLibrary(string lib);
        /// <summary>
        /// FreeLibrary is declared void, so its success flag is dropped. Together with LoadLibrary
        /// and GetProcAddress it lets the code bind inDLL.dll and the plugins from a folder chosen
        /// at run time, which a fixed DllImport name cannot do.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern void FreeLibrary(IntPtr module);
        /// <summary>
        /// Returns IntPtr.Zero for an export it cannot find. Marshal.GetDelegateForFunctionPointer
        /// then throws ArgumentNullException, which the Load* helpers catch.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern IntPtr GetProcAddress(IntPtr module, string proc);

        //new shared
        public static GetVerDLLDelegate GetVerDLL;
        /// <summary>
        /// These delegate fields still point into the library after unLoadDLL frees it. Call them
        /// only between a successful load and the matching unload.
        /// </summary>
        public static DelComHandlerDelegate DelComHandler;
        public static CheckComHandlerDelegate CheckComHandler;
        public static GetVerSoftDelegate GetVerSoft;
        public static GetLastErrorCodeDelegate GetLastErrorCode;
        public static SetStatsDelegate SetStats;
        public static GetStatsDelegate GetStats;
        public static SetBoardBootingDelegate SetBoardBooting;
        public static SetBoardResettingDelegate SetBoardResetting;
        public static GetBoardVersionDelegate GetBoardVersion;
        public static SetWorkDelegate SetWork;
        public static ForceComDelegate ForceCom;
        public static AddComHandlerDelegate AddComHandler;
        //per setup e param
        public static SetSetupDelegate SetSetup;
        public static GetSetupDelegate GetSetup;
        public static SetParamDelegate SetParam;
        public static GetParamDelegate GetParam;

        public static LoadSetupFileDelegate LoadSetupFile;
        public static SaveSetupFileDelegate SaveSetupFile;
        public static LoadParamFileDelegate LoadParamFile;
        public static SaveParamFileDelegate SaveParamFile;
        public static FormSetupParamDelegate FormSetupParam;

        public static SetDataMemDelegate SetDataMem;
        public static GetDataMemDelegate GetDataMem;
        public static SetDataUserDelegate SetDataUser;
        public static GetDataUserDelegate GetDataUser;


        //PLUGIN IP PROTOCOL
        // PLC
        public static GetPLCBitDelegate GetPLCBit;
        /// <summary>
        /// The PLC delegates come from Plugin_IP.dll through LoadPluginIPDLL. The T1110 path binds
        /// only ResetUserMemory, from Plugin_ISO.dll, so the other PLC fields keep whatever an
        /// earlier IP load assigned, or null.
        /// </summary>
        public static SetPLCBitDelegate SetPLCBit;
        public static ResetPLCBitDelegate ResetPLCBit;
        public static ResetUserMemoryDelegate ResetUserMemory;
        public static ClearPLCMemDelegate ClearPLCMem;



        //Istruzioni DLL SCHEDA EXT *************************************************************************************
        [DllImport("ARMDLL.dll")]
        public static extern bool AddBoardHandler(eTBoardType boardType, string idKey, out IntPtr handler);
        /// <summary>
        /// The ARMDLL functions are bound statically. The runtime finds ARMDLL.dll through the
        /// normal DLL search on the first call, independent of pathDll, and throws
        /// DllNotFoundException if the DLL is absent.
        /// </summary>
        [DllImport("ARMDLL.dll")]
        public static extern bool DelBoardHandler(out IntPtr handler);

        [DllImport("ARMDLL.dll")]
        public static extern bool SetBoardBoot(IntPtr handler);
        /// <summary>
        /// Takes the port as UInt16; the inOpenEI* routines narrow their int port with an unchecked
        /// cast.
        /// </summary>
        [DllImport("ARMDLL.dll")]
        public static extern void ForceVcpPort(UInt16 Com);
        /// <summary>
        /// infoString is a byte buffer the caller provides; the signature does not express the
        /// length it needs.
        /// </summary>
        [DllImport("ARMDLL.dll")]
        public static extern unsafe bool GetBoardInfo(IntPtr handler, UInt16 boardAddr, byte* infoString);

        [DllImport("ARMDLL.dll")]
        public static extern bool CheckConnect(IntPtr handler);
        [DllImport("ARMDLL.dll")]
        public static extern Byte GetAddress(IntPtr handler);
        [DllImport("ARMDLL.dll")]
        public static extern Byte GetAddressHW(IntPtr handler);
        /// <summary>
        /// Takes no handle and is read right after a failed AddBoardHandler.
        /// </summary>
        [DllImport("ARMDLL.dll")]
        public static extern int  ErrBoardHandler();

        public static string[] MyArgs = new string[5];
        public static byte[] TABAUX = new byte[80];
        /// <summary>
        /// Frame sequence number shared by BootMessage and EIMessage. It is pre-incremented before
        /// each send, so the first frame carries 1, and the unchecked UInt16 increment wraps from
        /// 65535 to 0.
        /// </summary>
        public static UInt16 PackCount = 0 ;
        public static uint cntTX = 0;
        public static uint cntRX = 0;

        /// <summary>
        /// Log file path used by log(); it must be set before anything is logged.
        /// </summary>
        public static string fileLog;
        /// <summary>
        /// Holds the Environment.TickCount value taken at the start of a wait, not its end. The
        /// open routines and BootMessage overwrite it each time they wait.
        /// </summary>
        public static int tWaitEnd;
        //tipo scheda
        public static eradll.TBoardType board;
        /// <summary>
        /// boardExt picks the routine SearchExt probes with; any value other than EI0100, EI1616
        /// and EI0103 makes SearchExt probe nothing. The board field above selects the routine
        /// inOpenCnc dispatches to and the ports SearchCNC tries, and SearchCNC and BootMessage
        /// write it when they identify a board.
        /// </summary>
        public static eradll.eTBoardType boardExt;
        public static uint cntTO = 0, cntCRC = 0, emergencyExt, EmergencyList;

        /// <summary>
        /// Appends one timestamped line to fileLog, writing a five-line banner first when the file
        /// does not exist yet. Every exception is swallowed, including those from a null or
        /// unwritable fileLog, so logging never interrupts the caller.
        /// </summary>
        public static void log(string mex)
        {
            try
            {
                if (File.Exists(fileLog) == false)
                {
                    File.AppendAllText(fileLog, " ***********************************" + Environment.NewLine);
                    File.AppendAllText(fileLog, " ****     iPUM     Ver 1.00     ***" + Environment.NewLine);
                    File.AppendAllText(fileLog, " ****       Selnovel srl         ***" + Environment.NewLine);
                    File.AppendAllText(fileLog, " ****                           ***" + Environment.NewLine);
                    File.AppendAllText(fileLog, " ***********************************" + Environment.NewLine);
                }
                string txt;
                // The date and time use the current culture's long formats, and Today and Now are
                // read separately.
                txt = DateTime.Today.ToLongDateString() + " - " + DateTime.Now.ToLongTimeString() + " -> ";
                txt = txt + mex + Environment.NewLine;
                File.AppendAllText(fileLog, txt);
            }
            catch (Exception)
            { }
        }

        //private functions for open and close CNC*************************************************************
        //******************************************************************************************************
        private static IntPtr LoadInDLL(String pathDll)
        {
            // This local shadows the static module field; the caller stores the returned value
            // into the field.
            IntPtr module;

            module = IntPtr.Zero;

            // Binds each inDLL export to its delegate field in sequence. If an export cannot be
            // resolved, GetDelegateForFunctionPointer throws and a message box reports it. Fields
            // before the failing one are already updated; fields after it keep their earlier
            // values, or null on a first load.
            try
            {
                // The pathDll here is the parameter, which callers take from the static field. It
                // must end with a separator because the file name is appended directly, e.g.
                // ".\\inDLL_11\\" + "inDLL.dll".
                module = LoadLibrary(pathDll + "inDLL.dll");

                GetVerDLL = (GetVerDLLDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "GetVerDLL"), typeof(GetVerDLLDelegate));
                DelComHandler = (DelComHandlerDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "DelComHandler"), typeof(DelComHandlerDelegate));
                CheckComHandler = (CheckComHandlerDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "CheckComHandler"), typeof(CheckComHandlerDelegate));
                GetVerSoft = (GetVerSoftDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "GetVerSoft"), typeof(GetVerSoftDelegate));
                GetLastErrorCode = (GetLastErrorCodeDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "GetLastErrorCode"), typeof(GetLastErrorCodeDelegate));
                SetStats = (SetStatsDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SetStats"), typeof(SetStatsDelegate));
                GetStats = (GetStatsDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "GetStats"), typeof(GetStatsDelegate));
                SetBoardBooting = (SetBoardBootingDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SetBoardBooting"), typeof(SetBoardBootingDelegate));
                SetBoardResetting = (SetBoardResettingDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SetBoardResetting"), typeof(SetBoardResettingDelegate));
                GetBoardVersion = (GetBoardVersionDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "GetBoardVersion"), typeof(GetBoardVersionDelegate));
                SetWork = (SetWorkDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SetWork"), typeof(SetWorkDelegate));
                ForceCom = (ForceComDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "ForceCom"), typeof(ForceComDelegate));
                AddComHandler = (AddComHandlerDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "AddComHandler"), typeof(AddComHandlerDelegate));
                SetSetup = (SetSetupDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SetSetup"), typeof(SetSetupDelegate));
                GetSetup = (GetSetupDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "GetSetup"), typeof(GetSetupDelegate));
                SetParam = (SetParamDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SetParam"), typeof(SetParamDelegate));
                GetParam = (GetParamDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "GetParam"), typeof(GetParamDelegate));
                LoadSetupFile = (LoadSetupFileDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "LoadSetupFile"), typeof(LoadSetupFileDelegate));
                SaveSetupFile = (SaveSetupFileDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SaveSetupFile"), typeof(SaveSetupFileDelegate));
                LoadParamFile = (LoadParamFileDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "LoadParamFile"), typeof(LoadParamFileDelegate));
                SaveParamFile = (SaveParamFileDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SaveParamFile"), typeof(SaveParamFileDelegate));
                FormSetupParam = (FormSetupParamDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "FormSetupParam"), typeof(FormSetupParamDelegate));
                SetDataMem = (SetDataMemDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SetDataMem"), typeof(SetDataMemDelegate));
                GetDataMem = (GetDataMemDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "GetDataMem"), typeof(GetDataMemDelegate));
                SetDataUser = (SetDataUserDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SetDataUser"), typeof(SetDataUserDelegate));
                GetDataUser = (GetDataUserDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "GetDataUser"), typeof(GetDataUserDelegate));
            }
            catch (Exception Err)
            {
                MessageBox.Show("LoadDll:" + Err.Message);
            }

            // The library handle is returned even when binding stopped part way, so the caller can
            // still free it.
            return module;
        }

        /// <summary>
        /// Loads Plugin_IP.dll and binds the five PLC delegates. The path is built from the static
        /// pathDll field, which the open routines set just before calling.
        /// </summary>
        private static IntPtr LoadPluginIPDLL(String patnDll)
        {
            IntPtr module;

            module = IntPtr.Zero;
            try
            {
                module = LoadLibrary(pathDll + "Plugin_IP.dll");

                GetPLCBit = (GetPLCBitDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "GetPLCBit"), typeof(GetPLCBitDelegate));
                SetPLCBit = (SetPLCBitDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "SetPLCBit"), typeof(SetPLCBitDelegate));
                ResetPLCBit = (ResetPLCBitDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "ResetPLCBit"), typeof(ResetPLCBitDelegate));
                ResetUserMemory = (ResetUserMemoryDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "ResetUserMemory"), typeof(ResetUserMemoryDelegate));
                ClearPLCMem = (ClearPLCMemDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "ClearPLCMem"), typeof(ClearPLCMemDelegate));
            }
            catch (Exception Err)
            {
                MessageBox.Show("LoadDll:" + Err.Message);
            }

            return module;
        }

        /// <summary>
        /// Used on the T1110 path. It loads Plugin_ISO.dll from the static pathDll and binds only
        /// ResetUserMemory, replacing any binding made from Plugin_IP.dll.
        /// </summary>
        private static IntPtr LoadPluginISODLL(String patnDll)
        {
            IntPtr module;

            module = IntPtr.Zero;
            try
            {
                module = LoadLibrary(pathDll + "Plugin_ISO.dll");

                ResetUserMemory = (ResetUserMemoryDelegate)Marshal.GetDelegateForFunctionPointer(GetProcAddress(module, "ResetUserMemory"), typeof(ResetUserMemoryDelegate));
            }
            catch (Exception Err)
            {
                MessageBox.Show("LoadDll:" + Err.Message);
            }

            return module;
        }

        /// <summary>
        /// Releases a library handle. Any handler created through that library must be deleted
        /// first, because the delegates point into its code. A zero handle makes FreeLibrary fail
        /// without any visible effect here.
        /// </summary>
        private static void unLoadDLL(IntPtr _module)
        {
            bool Success;

            Success = true;
            FreeLibrary(_module);
        }

        //apre la comunicazione con CNC
        public static int inOpenCnc(int Com)
        {
            // Dispatches on the static board field and returns the chosen routine's code, 0
            // meaning success. Returns -2 for NONE, T1100_6_IP, T1100_6_EXT_IP_OLD and every other
            // unlisted type.
            switch (eradll.board)
            {
                case TBoardType.BOARDTYPE_T1110:
                    return inOpenCncT1110(Com);
                case TBoardType.BOARDTYPE_T1100_6_EXT_IP:
                    return inOpenCncT1006(Com);
                case TBoardType.BOARDTYPE_EI0400_EXT_IP:
                    return inOpenCncEI400(Com);
                case TBoardType.BOARDTYPE_EI0800_EXT_IP:
                    return inOpenCncEI800(Com);
            }
            return -2;
        }


        //T1110 apre la comunicazione con CNC
        public static int inOpenCncT1110(int Com)
        {
            // These locals shadow the static counters of the same names, so the statistics read
            // here stay local to the call.
            UInt32 cntTX, cntRX, cntTO, cntCRC;

            // T1110 always uses the inDLL_12 folder and pairs inDLL with Plugin_ISO.dll. module
            // and module1 are overwritten, so libraries from an earlier open are released only if
            // inCloseCnc ran before this.
            pathDll = ".\\inDLL_12\\";
            module = LoadInDLL(pathDll);
            module1 = LoadPluginISODLL(pathDll);
            // Any exception from ForceCom is ignored, for example from a delegate left unbound by
            // a failed load, and the open continues.
            try
            {
                ForceCom((Int16)Com);
            }
            catch (Exception Err)
            {
            }

            // A failed AddComHandler is logged and reported as 1. The libraries stay loaded and
            // remain recorded in module and module1.
            if (AddComHandler(TBoardType.BOARDTYPE_T1110, "T1110", out h1) == false)
            {
                eradll.log("No Handler T1110");
                return 1;
            }

            // SetStats is called before the first GetStats. The loop then polls until at least two
            // frames went out and two came back, or until 1500 ms pass. The int difference of
            // TickCount values stays correct across its wraparound because it is computed
            // unchecked.
            SetStats(h1);
            GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            tWaitEnd = Environment.TickCount;
            do
            {
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            } while ((Environment.TickCount - tWaitEnd < 1500) && (cntTX < 2 || cntRX < 2));

            // Success needs both the library's own check and the traffic counts; for example,
            // cntTX 3 with cntRX 1 at the timeout fails. On failure the handler is deleted before
            // the libraries are freed, because DelComHandler runs inside inDLL.
            if ((CheckComHandler(h1) == true) && (cntTX >= 2) && (cntRX >= 2))
            {
                // The return value is not checked, so the open reports success even if reading the
                // version fails.
                GetBoardVersion(h1);   //Lettura Versione Scheda
                return 0;
            }
            else
            {
                DelComHandler(out h1);
                unLoadDLL(module);
                unLoadDLL(module1);
                return -2;
            }
        }
        //T1006 apre la comunicazione con CNC
        public static int inOpenCncT1006(int Com)
        {
            UInt32 cntTX, cntRX, cntTO, cntCRC;

            // T1006 uses inDLL_12 with Plugin_IP.dll and a 500 ms traffic window. It registers the
            // handler as BOARDTYPE_T1100_6_EXT_IP_OLD (17), while the board value that selects
            // this routine is BOARDTYPE_T1100_6_EXT_IP (13).
            pathDll = ".\\inDLL_12\\";
            module = LoadInDLL(pathDll);
            module1 = LoadPluginIPDLL(pathDll);
            try
            {
                ForceCom((Int16)Com);
            }
            catch (Exception Err)
            {
            }

            // Unlike the T1110 path, a failed AddComHandler returns 1 without logging. The
            // libraries stay loaded.
            if (AddComHandler(TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD, "T1006_PUM", out h1) == false)
            {
                return 1;
            }

            // The same handshake as T1110, but the loop gives up after 500 ms.
            SetStats(h1);
            GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            tWaitEnd = Environment.TickCount;
            do
            {
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
            } while ((Environment.TickCount - tWaitEnd < 500) && (cntTX < 2 || cntRX < 2));

            if ((CheckComHandler(h1) == true) && (cntTX >= 2) && (cntRX >= 2))
            {
                GetBoardVersion(h1);   //Lettura Versione Scheda
                return 0;
            }
            else
            {
                DelComHandler(out h1);
                unLoadDLL(module);
                unLoadDLL(module1);
                return -2;
            }
        }

 
        /// <summary>
        /// Tries inDLL_11 first, then inDLL_12. The first folder that talks decides the result.
        /// Success on inDLL_11 (i == 0) returns 1, which SearchCNC reads as "board in boot".
        /// Success on inDLL_12 returns 0. -2 means neither answered or no handler could be
        /// created.
        /// </summary>
        public static int inOpenCncEI400(int Com)
        {
            UInt32 cntTX, cntRX, cntTO, cntCRC;

            // Each pass loads the libraries from one folder. When a pass returns, pathDll, module
            // and module1 still point at that folder's pair, so a later inCloseCnc frees the right
            // libraries.
            for (int i = 0; i < 2; i++)
            {
                if (i == 0)
                    pathDll = ".\\inDLL_11\\";
                else
                    pathDll = ".\\inDLL_12\\";

                module = LoadInDLL(pathDll);
                module1 = LoadPluginIPDLL(pathDll);
                try
                {
                    ForceCom((Int16)Com);
                }
                catch (Exception Err)
                {
                }

                // The EI0400 handler uses the same "T1006_PUM" key as the T1006 path; only the
                // board type differs.
                if (AddComHandler(TBoardType.BOARDTYPE_EI0400_EXT_IP, "T1006_PUM", out h1) == false)
                {
                    // The error code is read while the library is still mapped, before both
                    // modules are freed and the loop moves on to the next folder.
                    int code = GetLastErrorCode(h1);
                    unLoadDLL(module);
                    unLoadDLL(module1);
                    continue;
                }

                // The same 500 ms traffic check as inOpenCncT1006.
                SetStats(h1);
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                tWaitEnd = Environment.TickCount;
                do
                {
                    GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                } while ((Environment.TickCount - tWaitEnd < 500) && (cntTX < 2 || cntRX < 2));

                if ((CheckComHandler(h1) == true) && (cntTX >= 2) && (cntRX >= 2))
                {
                    GetBoardVersion(h1);   //Lettura Versione Scheda
                    if (i == 0) return 1;
                    return 0;
                }

                // A pass that created a handler but saw no traffic deletes it and frees both
                // libraries before the next folder is tried. A failed pass therefore leaves
                // nothing loaded.
                DelComHandler(out h1);
                unLoadDLL(module);
                unLoadDLL(module1);
            }
            return -2;
        }

        /// <summary>
        /// The same two-folder probe as inOpenCncEI400, for the EI0800 board. A success through
        /// inDLL_11 returns 1, a success through inDLL_12 returns 0, and -2 means neither folder
        /// gave a handler with traffic. A failed AddComHandler here frees the modules without
        /// reading GetLastErrorCode.
        /// </summary>
        public static int inOpenCncEI800(int Com)
        {
            UInt32 cntTX, cntRX, cntTO, cntCRC;

            for (int i = 0; i < 2; i++)
            {
                if (i == 0)
                    pathDll = ".\\inDLL_11\\";
                else
                    pathDll = ".\\inDLL_12\\";

                module = LoadInDLL(pathDll);
                module1 = LoadPluginIPDLL(pathDll);
                try
                {
                    ForceCom((Int16)Com);
                }
                catch (Exception Err)
                {
                }

                if (AddComHandler(TBoardType.BOARDTYPE_EI0800_EXT_IP, "T1006_PUM", out h1) == false)
                {
                    unLoadDLL(module);
                    unLoadDLL(module1);
                    continue;
                }

                SetStats(h1);
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                tWaitEnd = Environment.TickCount;
                do
                {
                    GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                } while ((Environment.TickCount - tWaitEnd < 500) && (cntTX < 2 || cntRX < 2));

                // When i is 0 the board answered through the inDLL_11 libraries. SearchCNC turns
                // that 1 into an extra 1000 on top of the port code.
                if ((CheckComHandler(h1) == true) && (cntTX >= 2) && (cntRX >= 2))
                {
                    GetBoardVersion(h1);   //Lettura Versione Scheda
                    if (i == 0) return 1;
                    return 0;
                }

                DelComHandler(out h1);
                unLoadDLL(module);
                unLoadDLL(module1);
            }
            return -2;
        }


        //apre la comunicazione scheda extern
        public static int inOpenEI1616(int Com)
        {
            UInt32 ua, ub, uc, ud;

            // Opens the external EI1616 board through ARMDLL. Port-forcing errors are ignored,
            // AddBoardHandler must succeed or the result is -2, and after a 100 ms pause
            // CheckConnect chooses between 0 and -1. Both failure paths delete any handle left in
            // h_ext, so no handle from this attempt stays open.
            try
            {
                ForceVcpPort((UInt16)Com);
            }
            catch (Exception Err)
            {
            }

            if (AddBoardHandler(eTBoardType.BOARDTYPE_EI1616, "DRVERA", out h_ext) == false)
            {
                // ErrBoardHandler is read before the leftover handle is deleted.
                int ret = ErrBoardHandler();
                // A handle the failed open left behind is released.
                if (h_ext != IntPtr.Zero)
                {
                    DelBoardHandler(out h_ext);
                }
                return -2;
            }

            // Gives the board 100 ms after the handler is created before CheckConnect is asked.
            Thread.Sleep(100);
            if (CheckConnect(h_ext) == true)
                return 0;
            if (h_ext != IntPtr.Zero)
            {
                DelBoardHandler(out h_ext);
            }
            return -1;
        }
        //apre la comunicazione scheda extern
        public static int inOpenEI100(int Com)
        {
            UInt32 ua, ub, uc, ud;

            // The same sequence as inOpenEI1616 with board type EI0100 (3), except that
            // ErrBoardHandler is not read on failure. Returns 0 when connected, -1 when a handler
            // exists but does not connect, and -2 when there is no handler.
            try
            {
                ForceVcpPort((UInt16)Com);
            }
            catch (Exception Err)
            {
            }

            if (AddBoardHandler(eTBoardType.BOARDTYPE_EI0100, "DRVERA", out h_ext) == false)
            {
                if (h_ext != IntPtr.Zero)
                {
                    DelBoardHandler(out h_ext);
                }
                return -2;
            }

            Thread.Sleep(100);
            if (CheckConnect(h_ext) == true)
                return 0;
            if (h_ext != IntPtr.Zero)
            {
                DelBoardHandler(out h_ext);
            }
            return -1;
        }
        //apre la comunicazione scheda extern
        public static int inOpenEI103(int Com)
        {
            UInt32 ua, ub, uc, ud;

            // The same sequence again for board type EI0103 (14), with the same 0, -1 and -2
            // results.
            try
            {
                ForceVcpPort((UInt16)Com);
            }
            catch (Exception Err)
            {
            }

            if (AddBoardHandler(eTBoardType.BOARDTYPE_EI0103, "DRVERA", out h_ext) == false)
            {
                if (h_ext != IntPtr.Zero)
                {
                    DelBoardHandler(out h_ext);
                }
                return -2;
            }

            Thread.Sleep(100);
            if (CheckConnect(h_ext) == true)
                return 0;
            if (h_ext != IntPtr.Zero)
            {
                DelBoardHandler(out h_ext);
            }
            return -1;
        }

        //close extern board
        public static int inCloseExt()
        {
            // Returns 0 when there is no external handle or it was deleted, and 1 only when
            // DelBoardHandler reports failure.
            if (h_ext != IntPtr.Zero)
            {
                if (DelBoardHandler(out h_ext) == false)
                {
                    return 1;
                }
            }
            return 0;
        }


        //CLOSE BOARD
        public static int inCloseCnc()
        {
            // Returns -1 without freeing anything when h1 is IntPtr.Zero. Otherwise the handler is
            // deleted first and both libraries are freed whatever DelComHandler reports; its
            // result only sets the code, 1 for a failed delete and 0 for success.
            if (h1 != IntPtr.Zero)
            {
                if (DelComHandler(out h1) == false)
                {
                    unLoadDLL(module);
                    unLoadDLL(module1);
                    return 1;
                }
                else
                {
                    unLoadDLL(module);
                    unLoadDLL(module1);
                    return 0;
                }
            }
            else return -1;
        }

        //******************************************************************************************+
        static unsafe UInt16 Crc16(byte[] buff, UInt16 len)
        {
            // CRC-16 in the Modbus form. Start at 0xFFFF, XOR each byte into the low bits, then
            // shift right eight times, XORing the reflected polynomial 0xA001 whenever a 1 falls
            // out. Example: the single byte 0x01 gives 0xFFFE after the XOR and 0x807E after the
            // eight steps; len 0 returns 0xFFFF.
            UInt16 i, j, init, tmp;
            // The buffer is pinned and read through a pointer, so no bounds check applies: len
            // must not exceed buff.Length.
            fixed (byte* pbuff = buff)
            {
                init = 0xFFFF;
                for (i = 0; i < len; i++)
                {
                    init ^= pbuff[i];
                    for (j = 0; j < 8; j++)
                    {
                        // tmp keeps the bit about to be shifted out; when it was 1, the polynomial
                        // is applied after the shift.
                        tmp = (ushort)(init & 1);
                        init >>= 1;
                        if (tmp != 0)
                            init ^= 0xA001;
                    }
                }
            }
            return init;
        }

        //riavvio CNC in boot
        public static int BootMessage(string com)
        {
            // Sends the boot frame on port com, then waits for a board to appear as a removable
            // drive. Returns 100 for a T1006 label, 200 for EI0400, 300 for EI0800, and -1 if no
            // such drive appears within 10 s.
            int ret = -1;
            // Frame layout: byte 0 is the command, bytes 1 to 23 stay zero, bytes 24 and 25 hold
            // the sequence number, and bytes 26 and 27 hold the CRC of the first 26 bytes. Both
            // 16-bit fields are written b2 first, then b1.
            byte[] buff = new byte[28];
            int len = 28;
            // com is used directly as the port name at 1,000,000 baud. Open throws if the port is
            // missing or busy, and nothing here catches that.
            SerialPort sp = new SerialPort(com, 1000000);
            sp.Open();
            // Command byte 0x4 selects the boot request; EIMessage uses 0x2 with the same layout.
            buff[0] = 0x4;
            InvUW u = new InvUW();
            u.tmp = ++PackCount;
            buff[24] = u.b2;
            buff[25] = u.b1;
            // The CRC is computed after the sequence number is stored, so bytes 24 and 25 are
            // covered. len - 2 = 26 leaves the two CRC bytes themselves out.
            u.tmp = Crc16(buff, (ushort)(len - 2));
            buff[26] = u.b2;
            buff[27] = u.b1;
            sp.Write(buff, 0, len);
            // The port is closed right after writing and no reply is read; the result comes from
            // the drive scan below.
            sp.Close();
            bool found = false;
            int cnt = 0;
            // board is cleared before the scan, so after a timeout it stays BOARDTYPE_NONE.
            board = eradll.TBoardType.BOARDTYPE_NONE;
            tWaitEnd = System.Environment.TickCount;
            while (found == false)
            {
                cnt++;
                DriveInfo[] allDrives = DriveInfo.GetDrives();
                // Every ready removable drive is checked. If several labels match, the last match
                // in the scan wins, and a T1006 label also triggers Eject at once.
                foreach (DriveInfo drive in allDrives)
                {
                    if (drive.IsReady && drive.DriveType == DriveType.Removable)
                    {
                        if (drive.VolumeLabel.Contains("EI0400"))
                        {
                            board = eradll.TBoardType.BOARDTYPE_EI0400_EXT_IP;
                            ret = 200;
                            found = true;
                        }
                        if (drive.VolumeLabel.Contains("EI0800"))
                        {
                            board = eradll.TBoardType.BOARDTYPE_EI0800_EXT_IP;
                            ret = 300;
                            found = true;
                        }
                        if (drive.VolumeLabel.Contains("T1006"))
                        {
                            board = eradll.TBoardType.BOARDTYPE_T1100_6_EXT_IP;
                            ret = 100;
                            found = true;
                            Eject();
                        }
                    }
                }
                // The limit is checked once per scan pass, so the real wait can run past 10 s by
                // one drive scan.
                if ((System.Environment.TickCount - tWaitEnd) > 10000)
                {
                    return ret;
                }
                Thread.Sleep(1);
                // DoEvents keeps the window responsive, which also lets other UI event handlers
                // run in the middle of this method.
                System.Windows.Forms.Application.DoEvents();
            }
            return ret;
        }
        /// <summary>
        /// Sends the boot frame on each port from GetFullUSBComPortDevices in turn and stops at the
        /// first port where a board drive appears, i.e. a result above 0. With no ports, or no
        /// drive after every port's wait, the result is -1 and an error box is shown. n ports can
        /// block for about n times 10 s.
        /// </summary>
        public static int BootCNC()
        {
            int ret = -1;

            string[] ColSerial = UpdateManager.Form1.GetFullUSBComPortDevices();
            for (int i = 0; i < ColSerial.Length; i++)
            {
                ret = BootMessage(ColSerial[i]);
                if (ret > 0)
                {
                    break;
                }
            }
            if (ret == -1)
            {
                MessageBox.Show("EI400/EI800/T1006/T1100 not found!", "ERROR...1", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return ret;
        }


        /// <summary>
        /// Finds a ready removable drive labeled EI0400, EI0800 or T1006, taking the last one if
        /// several match, and passes its drive letter to EjectUSB.EjectDrive. Does nothing when no
        /// such drive is present.
        /// </summary>
        public static void Eject()
        {
            string pathUSB = string.Empty;
            DriveInfo[] allDrives = DriveInfo.GetDrives();
            foreach (DriveInfo drive in allDrives)
            {
                if (drive.IsReady && drive.DriveType == DriveType.Removable)
                {
                    if (drive.VolumeLabel.Contains("EI0400") || drive.VolumeLabel.Contains("EI0800") || drive.VolumeLabel.Contains("T1006"))
                    {
                        // RootDirectory gives a string such as "F:\\"; its first character is the
                        // drive letter.
                        pathUSB = drive.RootDirectory.ToString();
                    }
                }
            }
            if (pathUSB.Length > 0)
            {
                char[] dest = new char[2];
                // Copies only the first character, so "F:\\" yields 'F'.
                pathUSB.CopyTo(0, dest, 0, 1);
                char drive = dest[0];
                dorvoNix.EjectUSB.EjectDrive(drive);
            }
        }

        /// <summary>
        /// Sends the boot frame through BootCNC, then scans again for a board drive to eject. A
        /// T1006 drive found by BootMessage has already been ejected there.
        /// </summary>
        public static void ResetCNC()
        {
            BootCNC();
            Eject();
        }

        //get message version from CNC
        public static String EIMessage(string com)
        {
            // Sends the version command and returns the reply as text. The port stays open during
            // the wait: first a fixed 2 s sleep, then up to 10 s more for the first byte to
            // arrive.
            byte[] buff = new byte[28];
            String s;
            int len = 28;
            SerialPort sp = new SerialPort(com, 1000000);
            sp.Open();
            buff[0] = 0x2;              //versione
            InvUW u = new InvUW();
            u.tmp = ++PackCount;
            buff[24] = u.b2;
            buff[25] = u.b1;
            u.tmp = Crc16(buff, (ushort)(len - 2));
            buff[26] = u.b2;
            buff[27] = u.b1;
            sp.Write(buff, 0, len);
            // The fixed sleep gives the reply time to arrive before the buffer is read.
            Thread.Sleep(2000);
            int tStart = Environment.TickCount;
            while (sp.BytesToRead == 0 && (Environment.TickCount - tStart < 10000))
            {
                Thread.Sleep(1);
            }
            byte[] buffr = new byte[2000];
            // Reads only what is buffered at this moment, so a reply still arriving is cut short.
            // More than 2000 buffered bytes would exceed buffr and make Read throw.
            int i = sp.Read(buffr, 0, sp.BytesToRead);
            ASCIIEncoding enc = new ASCIIEncoding();
            // ASCII decoding turns every byte above 0x7F into '?'.
            s = enc.GetString(buffr, 0, i);
            sp.Close();
            return s;
        }

        /// <summary>
        /// Forwards to SearchCNC(true).
        /// </summary>
        public static int SearchCNC()
        {
            return SearchCNC(true);
        }

        //apre CNC di servizio 
        public static int SearchCNC(bool boot)
        {
            // The return value packs the port number and the board family: the port for T1110,
            // port + 100 for T1006, + 200 for EI0400 and + 300 for EI0800. An EI board that
            // answered through inDLL_11 adds a further 1000; for example, EI0800 on COM4 through
            // inDLL_11 gives 4 + 300 + 1000 = 1304. 0 means nothing answered.
            int Com = 0;
            // Each entry must be a three-character prefix followed by the port number, as "COM12"
            // gives 12; Int32.Parse throws on anything else.
            string[] ColSerial = UpdateManager.Form1.GetFullUSBComPortDevices();
            // A known board type probes only its own routine across every port. Any other value,
            // including NONE, tries EI0400, then EI0800, then T1006, then T1110, each over the
            // full port list, and records the type that answered in board.
            switch (board)
            {
                case eradll.TBoardType.BOARDTYPE_T1110:
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        if (inOpenCncT1110(Com) == 0)
                        {
                            return Com;
                        }
                        // Each failed port is followed by a 500 ms pause before the next one.
                        System.Threading.Thread.Sleep(500);
                    }
                    break;
                case eradll.TBoardType.BOARDTYPE_T1100_6_EXT_IP:
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        if (inOpenCncT1006(Com) == 0)
                        {
                            return Com + 100;
                        }
                        System.Threading.Thread.Sleep(500);
                    }
                    break;
                case eradll.TBoardType.BOARDTYPE_EI0400_EXT_IP:
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        int ret = inOpenCncEI400(Com);
                        if (ret == 0)
                        {
                            board = eradll.TBoardType.BOARDTYPE_EI0400_EXT_IP;
                            return Com + 200;
                        }
                        if (ret == 1)
                        {
                            board = eradll.TBoardType.BOARDTYPE_EI0400_EXT_IP;
                            return Com + 200 + 1000;    //1200 indica in boot
                       }
                        System.Threading.Thread.Sleep(500);
                    }
                    break;
                case eradll.TBoardType.BOARDTYPE_EI0800_EXT_IP:
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        int ret = inOpenCncEI800(Com);
                        if (ret == 0)
                        {
                            board = eradll.TBoardType.BOARDTYPE_EI0800_EXT_IP;
                            return Com + 300;
                        }
                        if (ret == 1)
                        {
                            board = eradll.TBoardType.BOARDTYPE_EI0800_EXT_IP;
                            return Com + 300 + 1000;    //1300 indica in boot
                        }
                        System.Threading.Thread.Sleep(500);
                    }
                    break;
                default:
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        int ret = inOpenCncEI400(Com);
                        if (ret == 0)
                        {
                            board = eradll.TBoardType.BOARDTYPE_EI0400_EXT_IP;
                            return Com + 200;
                        }
                        if (ret == 1)
                        {
                            board = eradll.TBoardType.BOARDTYPE_EI0400_EXT_IP;
                            return Com + 200 + 1000;    //1200 indica in boot
                        }
                        System.Threading.Thread.Sleep(500);
                    }
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        int ret = inOpenCncEI800(Com);
                        if (ret == 0)
                        {
                            board = eradll.TBoardType.BOARDTYPE_EI0800_EXT_IP;
                            return Com + 300;
                        }
                        if (ret == 1)
                        {
                            board = eradll.TBoardType.BOARDTYPE_EI0800_EXT_IP;
                            return Com + 300 + 1000;    //1300 indica in boot
                        }
                        System.Threading.Thread.Sleep(500);
                    }
                    // T1006 and T1110 are tried only after both EI passes have failed on every
                    // port. A complete miss on n ports therefore costs four passes, with a 500 ms
                    // pause after every failed attempt.
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        if (inOpenCncT1006(Com) == 0)
                        {
                            board = eradll.TBoardType.BOARDTYPE_T1100_6_EXT_IP;
                            return Com + 100;
                        }
                        System.Threading.Thread.Sleep(500);
                    }
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        if (inOpenCncT1110(Com) == 0)
                        {
                            board = eradll.TBoardType.BOARDTYPE_T1110;
                            return Com;
                        }
                        System.Threading.Thread.Sleep(500);
                    }
                    break;
            }

            return 0;
        }

        /// <summary>
        /// Probes every port with the open routine chosen by boardExt and returns the first port
        /// number that connects, or 0. Each failed port is followed by a 2 s pause. Unlike
        /// SearchCNC, the result carries no type offset.
        /// </summary>
        public static int SearchExt()
        {
            int Com=0;
            string[] ColSerial = UpdateManager.Form1.GetFullUSBComPortDevices();

            switch (boardExt)
            {
                case eradll.eTBoardType.BOARDTYPE_EI0100:
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        if (inOpenEI100(Com) == 0)
                        {
                            return Com;
                        }
                        System.Threading.Thread.Sleep(2000);
                    }
                    break;
                case eradll.eTBoardType.BOARDTYPE_EI1616:
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        if (inOpenEI1616(Com) == 0)
                        {
                            return Com;
                        }
                        System.Threading.Thread.Sleep(2000);
                    }
                    break;
                case eradll.eTBoardType.BOARDTYPE_EI0103:
                    for (int i = 0; i < ColSerial.Length; i++)
                    {
                        string _value = ColSerial[i];
                        Com = Int32.Parse(_value.Substring(3));
                        if (inOpenEI103(Com) == 0)
                        {
                            return Com;
                        }
                        System.Threading.Thread.Sleep(2000);
                    }
                    break;

            }
            return 0;
        }



        //Aggiorna il firmware
        public static int UpdateFirmwareT1006(string pathFirmware, bool update, bool boot)
        {
            // Updates firmware by file copy. It optionally asks the board to boot and closes the
            // connection, then waits for a removable drive labeled T1006. It replaces
            // firmware.era, axis.era and SETUP.INI, ejects the drive and waits until the label
            // disappears. Returns 0 only after that last wait. Every failure shows a message box
            // and returns -1, and update == false returns -1 even when the boot request was sent.
            string pathUSB = string.Empty;
            bool bUTC = false;
            int cnt = 0;
            int ret = -1;

            // SetBoardBooting goes out on the still-open handle, and only then does inCloseCnc
            // delete it; the reverse order would leave no handle to send the request on.
            if (boot)
            {
                SetBoardBooting(h1);
                inCloseCnc();
            }

            if (update)
            {

                // The limit counts passes, not milliseconds. 30000 passes, each sleeping at least
                // 1 ms plus a drive scan, make the wait last at least 30 s.
                while (bUTC == false)
                {
                    cnt++;
                    DriveInfo[] allDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo drive in allDrives)
                    {
                        if (drive.IsReady && drive.DriveType == DriveType.Removable)
                        {
                            if (drive.VolumeLabel.Contains("T1006"))
                            {
                                // pathUSB ends with a separator, e.g. "F:\\", so file names are
                                // appended directly.
                                pathUSB = drive.RootDirectory.ToString();
                                bUTC = true;
                            }
                        }
                    }
                    if (cnt > 30000)
                    {
                        MessageBox.Show("T1006 not found!", "ERROR...1", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return ret;
                    }
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                System.Windows.Forms.Application.DoEvents();

                if (pathUSB.Length > 0)
                {
                    //elimina file se presenti
                    if (File.Exists(pathUSB + "firmware.era")) File.Delete(pathUSB + "firmware.era");
                    if (File.Exists(pathUSB + "axis.era")) File.Delete(pathUSB + "axis.era");
                    if (File.Exists(pathUSB + "SETUP.INI")) File.Delete(pathUSB + "SETUP.INI");
                    //wait
                    for (Int16 i = 0; i < 500; i++)
                    {
                        // About 500 passes of Sleep(1) with DoEvents leave time after the
                        // deletions while keeping the UI live.
                        Thread.Sleep(1);
                        System.Windows.Forms.Application.DoEvents();
                    }

                    // Each copy shows the standard Windows copy dialogs, and cancelling one
                    // throws. Any exception shows a message and returns -1, possibly after only
                    // some of the files were written. pathFirmware is expected without a trailing
                    // separator, because "\\" is added here.
                    try
                    {
                        //copia dei file
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\firmware.era", pathUSB + "firmware.era", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 100; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\axis.era", pathUSB + "axis.era", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 100; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\SETUP.INI", pathUSB + "SETUP.INI", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 100; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }
                    }
                    catch
                    {
                        MessageBox.Show("T1006 Copy file", "ERROR...", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return ret;
                    }
                }
                else
                {
                    MessageBox.Show("T1006 not found!", "ERROR...2", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return ret;
                }
                System.Windows.Forms.Application.DoEvents();

                for (Int16 i = 0; i < 50; i++)
                {
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }

                // The drive letter is taken from the first character of pathUSB, as in Eject, and
                // handed to EjectUSB.EjectDrive.
                char[] dest = new char[2];
                pathUSB.CopyTo(0, dest, 0, 1);
                char driveLetter = dest[0];
                dorvoNix.EjectUSB.EjectDrive(driveLetter);
               
                for (Int16 i = 0; i < 50; i++)
                {
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }

                //wait end update
                cnt = 0;
                // Inverted check: each pass starts as gone, and any drive still labeled T1006 sets
                // it back to false. The loop ends once the label has vanished or after 30000
                // passes.
                bUTC = false;
                while (bUTC == false)
                {
                    bUTC = true;
                    cnt++;
                    DriveInfo[] allDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo drive1 in allDrives)
                    {
                        if (drive1.IsReady && drive1.DriveType == DriveType.Removable)
                        {
                            if (drive1.VolumeLabel.Contains("T1006"))
                            {
                                bUTC = false;
                            }
                        }
                    }
                    if (cnt > 30000)
                    {
                        MessageBox.Show("T1006 not found!", "ERROR...3", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return ret;
                    }
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                // Success is reported only after the drive has disappeared.
                ret = 0;
            }
            return ret;
        }

        /// <summary>
        /// The same file-copy sequence for EI0400, using PROGRAM.BIN, MOTION.BIN and CONFIG.INI.
        /// The boot step differs: the library connection is closed first, and BootCNC then sends
        /// the serial boot frame port by port instead of asking an open handle to boot.
        /// </summary>
        public static int UpdateFirmwareEI400(string pathFirmware, bool update, bool boot)
        {
            string pathUSB = string.Empty;
            bool bUTC = false;
            int cnt = 0;
            int ret = -1;

            if (boot)
            {
                inCloseCnc();
                // BootCNC's result is not checked; the drive wait below decides whether the board
                // appeared.
                BootCNC();
            }

            if (update)
            {
                while (bUTC == false)
                {
                    cnt++;
                    DriveInfo[] allDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo drive in allDrives)
                    {
                        if (drive.IsReady && drive.DriveType == DriveType.Removable)
                        {
                            if (drive.VolumeLabel.Contains("EI0400"))
                            {
                                pathUSB = drive.RootDirectory.ToString();
                                bUTC = true;
                            }
                        }
                    }
                    if (cnt > 30000)
                    {
                        MessageBox.Show("EI400 not found!", "ERROR...1", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return ret;
                    }
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                System.Windows.Forms.Application.DoEvents();

                if (pathUSB.Length > 0)
                {
                    //elimina file se presenti
                    if (File.Exists(pathUSB + "program.bin")) File.Delete(pathUSB + "program.bin");
                    // Old files are deleted under lowercase names while the copies use uppercase
                    // ones. Windows matches file names without regard to case, so both names refer
                    // to the same files.
                    if (File.Exists(pathUSB + "motion.bin")) File.Delete(pathUSB + "motion.bin");
                    if (File.Exists(pathUSB + "CONFIG.INI")) File.Delete(pathUSB + "CONFIG.INI");
                    //wait
                    for (Int16 i = 0; i < 500; i++)
                    {
                        Thread.Sleep(1);
                        System.Windows.Forms.Application.DoEvents();
                    }

                    try
                    {
                        //copia dei file
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\PROGRAM.BIN", pathUSB + "PROGRAM.BIN", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 100; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }
                        //per scrittura ritardata
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\MOTION.BIN", pathUSB + "MOTION.BIN", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 100; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\CONFIG.INI", pathUSB + "CONFIG.INI", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 100; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }

                    }
                    catch (Exception e)
                    {
                       // Unlike the T1006 routine, the exception text itself is shown.
                       MessageBox.Show(e.Message);
                        return ret;
                    }

                }
                else
                {
                    MessageBox.Show("EI400 not found!", "ERROR...2", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return ret;
                }
                System.Windows.Forms.Application.DoEvents();

                for (Int16 i = 0; i < 50; i++)
                {
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                char[] dest = new char[2];
                pathUSB.CopyTo(0, dest, 0, 1);
                char driveLetter = dest[0];
                dorvoNix.EjectUSB.EjectDrive(driveLetter);

                for (Int16 i = 0; i < 50; i++)
                {
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }

                //wait end update
                cnt = 0;
                // Waits for the EI0400 label to disappear, with the same inverted loop and
                // 30000-pass limit as the T1006 routine.
                bUTC = false;
                while (bUTC == false)
                {
                    bUTC = true;
                    cnt++;
                    DriveInfo[] allDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo drive1 in allDrives)
                    {
                        if (drive1.IsReady && drive1.DriveType == DriveType.Removable)
                        {
                            if (drive1.VolumeLabel.Contains("EI0400"))
                            {
                                bUTC = false;
                            }
                        }
                    }
                    if (cnt > 30000)
                    {
                        MessageBox.Show("EI400 not found!", "ERROR...3", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return ret;
                    }
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                ret = 0;
            }
            return ret;
        }

        /// <summary>
        /// The same file set and timing as UpdateFirmwareEI400, but for the EI0800 label. As in the
        /// T1006 routine, the boot request goes out through SetBoardBooting on h1 before
        /// inCloseCnc.
        /// </summary>
        public static int UpdateFirmwareEI800(string pathFirmware, bool update, bool boot)
        {
            string pathUSB = string.Empty;
            bool bUTC = false;
            int cnt = 0;
            int ret = -1;

            if (boot)
            {
                SetBoardBooting(h1);
                inCloseCnc();
            }

            if (update)
            {
                while (bUTC == false)
                {
                    cnt++;
                    DriveInfo[] allDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo drive in allDrives)
                    {
                        if (drive.IsReady && drive.DriveType == DriveType.Removable)
                        {
                            if (drive.VolumeLabel.Contains("EI0800"))
                            {
                                pathUSB = drive.RootDirectory.ToString();
                                bUTC = true;
                            }
                        }
                    }
                    if (cnt > 30000)
                    {
                        MessageBox.Show("EI800 not found!", "ERROR...1", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return ret;
                    }
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                System.Windows.Forms.Application.DoEvents();

                if (pathUSB.Length > 0)
                {
                    //elimina file se presenti
                    if (File.Exists(pathUSB + "program.bin")) File.Delete(pathUSB + "program.bin");
                    if (File.Exists(pathUSB + "motion.bin")) File.Delete(pathUSB + "motion.bin");
                    if (File.Exists(pathUSB + "CONFIG.INI")) File.Delete(pathUSB + "CONFIG.INI");
                    //wait
                    for (Int16 i = 0; i < 500; i++)
                    {
                        Thread.Sleep(1);
                        System.Windows.Forms.Application.DoEvents();
                    }

                    try
                    {
                        //copia dei file
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\PROGRAM.BIN", pathUSB + "PROGRAM.BIN", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 100; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }
                        //per scrittura ritardata
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\MOTION.BIN", pathUSB + "MOTION.BIN", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 100; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\CONFIG.INI", pathUSB + "CONFIG.INI", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 100; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }

                    }
                    catch (Exception e)
                    {
                        MessageBox.Show(e.Message);
                        return ret;
                    }

                }
                else
                {
                    MessageBox.Show("EI800 not found!", "ERROR...2", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return ret;
                }
                System.Windows.Forms.Application.DoEvents();

                for (Int16 i = 0; i < 50; i++)
                {
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                char[] dest = new char[2];
                pathUSB.CopyTo(0, dest, 0, 1);
                char driveLetter = dest[0];
                dorvoNix.EjectUSB.EjectDrive(driveLetter);

                for (Int16 i = 0; i < 50; i++)
                {
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }

                //wait end update
                cnt = 0;
                bUTC = false;
                while (bUTC == false)
                {
                    bUTC = true;
                    cnt++;
                    DriveInfo[] allDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo drive1 in allDrives)
                    {
                        if (drive1.IsReady && drive1.DriveType == DriveType.Removable)
                        {
                            if (drive1.VolumeLabel.Contains("EI0800"))
                            {
                                bUTC = false;
                            }
                        }
                    }
                    if (cnt > 30000)
                    {
                        MessageBox.Show("EI800 not found!", "ERROR...3", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return ret;
                    }
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                ret = 0;
            }
            return ret;
        }

        /// <summary>
        /// File-copy update for an external board opened through ARMDLL. nome is matched as a
        /// substring of the volume label, so a short name can match several boards. Boot uses
        /// SetBoardBoot on h_ext and then inCloseExt. Only PROGRAM.BIN and CONFIG.INI are copied,
        /// the pauses are shorter, and both drive waits stop after 15000 passes.
        /// </summary>
        public static int UpdateFirmwareEIxx(string pathFirmware, bool update, bool boot,string nome)
        {
            string pathUSB = string.Empty;
            bool bUTC = false;
            int cnt = 0;
            int ret = -1;
            


            if (boot)
            {
                // The boot request needs h_ext still open, so it comes before inCloseExt.
                SetBoardBoot(h_ext);
                inCloseExt();
            }

            if (update)
            {
                while (bUTC == false)
                {
                    cnt++;
                    DriveInfo[] allDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo drive in allDrives)
                    {
                        if (drive.IsReady && drive.DriveType == DriveType.Removable)
                        {
                            if (drive.VolumeLabel.Contains(nome))
                            {
                                pathUSB = drive.RootDirectory.ToString();
                                bUTC = true;
                            }
                        }
                    }
                    if (cnt > 15000)
                    {
                        MessageBox.Show(nome + " not found!", "ERROR...1", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return ret;
                    }
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                System.Windows.Forms.Application.DoEvents();

                if (pathUSB.Length > 0)
                {
                    //elimina file se presenti
                    try
                    {
                        // Each deletion has its own empty catch, so a file that cannot be removed
                        // does not stop the update.
                        if (File.Exists(pathUSB + "PROGRAM.BIN")) File.Delete(pathUSB + "PROGRAM.BIN");
                    }
                    catch { }
                    try
                    {
                        if (File.Exists(pathUSB + "CONFIG.INI")) File.Delete(pathUSB + "CONFIG.INI");
                    }
                    catch { }
                    //wait
                    for (Int16 i = 0; i < 50; i++)
                    {
                        Thread.Sleep(1);
                        System.Windows.Forms.Application.DoEvents();
                    }

                    try
                    {
                        //copia dei file
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\PROGRAM.BIN", pathUSB + "PROGRAM.BIN", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 10; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(pathFirmware + "\\CONFIG.INI", pathUSB + "CONFIG.INI", Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException);
                        for (Int16 i = 0; i < 10; i++)
                        {
                            Thread.Sleep(1);
                            System.Windows.Forms.Application.DoEvents();
                        }

                    }
                    catch (Exception e)
                    {
                        MessageBox.Show(e.Message);
                        return ret;
                    }

                }
                else
                {
                    MessageBox.Show(nome + " not found!", "ERROR...2", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return ret;
                }
                System.Windows.Forms.Application.DoEvents();

                for (Int16 i = 0; i < 50; i++)
                {
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                char[] dest = new char[2];
                pathUSB.CopyTo(0, dest, 0, 1);
                char driveLetter = dest[0];
                dorvoNix.EjectUSB.EjectDrive(driveLetter);

                for (Int16 i = 0; i < 50; i++)
                {
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }


                //wait end update
                cnt = 0;
                bUTC = false;
                // Without the boot request, a blocking message asks the operator to remove DIP 8
                // first. The 15000-pass limit starts counting only after that message is
                // dismissed.
                if(boot==false)
                    MessageBox.Show("Togliere DIP 8!");
                while (bUTC == false)
                {
                    bUTC = true;
                    cnt++;
                    DriveInfo[] allDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo drive1 in allDrives)
                    {
                        if (drive1.IsReady && drive1.DriveType == DriveType.Removable)
                        {
                            if (drive1.VolumeLabel.Contains(nome))
                            {
                                bUTC = false;
                            }
                        }
                    }
                    if (cnt > 15000)
                    {
                        MessageBox.Show(nome + " not found!", "ERROR...3", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return ret;
                    }
                    Thread.Sleep(1);
                    System.Windows.Forms.Application.DoEvents();
                }
                ret = 0;
            }
            return ret;
        }

        /// <summary>
        /// Reverses the four bytes of a 32-bit value through two InvDW overlays, so 0x11223344
        /// becomes 0x44332211. The result does not depend on machine byte order, because the method
        /// only mirrors offsets 0 to 3.
        /// </summary>
        public static int ReverseBytes(Int32 buff)
        {
            InvDW v1 = new InvDW(), v2 = new InvDW();

            v1.tmp = buff;
            v2.b4 = v1.b1;
            v2.b3 = v1.b2;
            v2.b2 = v1.b3;
            v2.b1 = v1.b4;
            return v2.tmp;
        }

        /// <summary>
        /// Tests bit n of a 16-bit register: read_bitw(0x0005, 2) is true and read_bitw(0x0005, 1)
        /// is false. reg is sign-extended before the shift, so a negative reg gives true for any n
        /// from 16 to 31. The shift uses only the low five bits of n.
        /// </summary>
        public static bool read_bitw(short reg, byte n)
        {
            return ((reg >> n) & 0x1) == 1;
        }

        /// <summary>
        /// Byte version: the register is widened to int first, so any n from 8 to 31 gives false.
        /// </summary>
        static bool read_bit(byte reg, byte n)
        {
            return ((reg >> n) & 0x1) == 1;
        }

        /// <summary>
        /// Returns reg with bit n set: set_bit(0x01, 3) gives 0x09. The mask is cut to a byte, so
        /// any n from 8 to 31 leaves reg unchanged.
        /// </summary>
        static byte set_bit(byte reg, byte n)
        {
            return (byte)(reg | (byte)(1 << n));
        }

        /// <summary>
        /// Returns reg with bit n cleared: clear_bit(0x0F, 1) gives 0x0D. The mask is cut to a byte
        /// before it is inverted, so any n from 8 to 31 produces 0xFF and reg comes back unchanged.
        /// </summary>
        static byte clear_bit(byte reg, byte n)
        {
            return (byte)(reg & (byte)(~(byte)(1 << n)));
        }

        // DLL per PLC ********************************************************
        //nuova struttura

        public struct ProbePos
        {
            /// <summary>
            /// Sequential layout: five doubles for the first group and six for the diameter group,
            /// 11 doubles or 88 bytes in all.
            /// </summary>
            public double posX, posY, posZ;
            public double offset_mand;
            public double accostamento;
            //diametro luce
            public double posXD, posYD, posZD, posBD;
            public double offset_diam, accostamento_diam;
        }

        /// <summary>
        /// The four Int16 fields fill exactly 8 bytes, so under sequential layout vel_on starts at
        /// offset 8 with no padding and the struct is 24 bytes.
        /// </summary>
        public struct ProbeTab_t
        {
            public Int16 inp, axe, senso_on, senso_off;
            public double vel_on, vel_off;
        }
    }
}
