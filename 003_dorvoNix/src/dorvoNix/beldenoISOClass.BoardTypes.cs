/*
 * Declares, inside the partial beldenoISOClass, the delegate signatures, structs and enums used
 * for calls made on a board handle. Every delegate takes an IntPtr handle as its first argument,
 * so the caller has to hold that handle for each call, followed by axis, memory or file arguments.
 * The unsafe delegates pass raw pointers, which the caller must keep valid for the whole call. Two
 * explicit-layout structs split an int or a short into bytes, and TInfoAxisDataType is a plain
 * block of doubles that can sit behind a pointer. The enums fix numbers for inputs, outputs, board
 * types, link modes and error bits, with a separate numbering for each board variant, so a value
 * only has meaning together with its own enum.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace dorvoNix
{
    public partial class beldenoISOClass
    {

        /// <summary>
        ///definisco le funzioni DLL
        /// </summary>
        public delegate bool SetWorkDelegate(IntPtr handler, bool on);

        /// <summary>
        /// Carries a direction code where StartADelegate carries a target position, so a move begun
        /// through this shape has no end point among its own arguments; StopJogDelegate takes only
        /// the handle and the same axis index i.
        /// </summary>
        public delegate bool StartJogDelegate(IntPtr handler, ushort i, ushort dir, float vel, float acc, float dec, float jerk);

        public delegate bool StopJogDelegate(IntPtr handler, ushort i);

        /// <summary>
        /// All motion values are single-precision floats, while ReadInfoDelegate reports positions
        /// as doubles, so a value read back can differ from the one sent: 12345.678 stored as a
        /// float is 12345.677734375.
        /// </summary>
        public delegate bool StartADelegate(IntPtr handler, ushort i, float pos, float vel, float acc, float dec, float jerk);

        /// <summary>
        /// This stop, ResetAErrorDelegate and StopAEDelegate share one shape, the handle plus a
        /// ushort axis index, and StopAllDelegate drops the index; delegate types with matching
        /// signatures are still distinct types in C#, so an instance of one can't be assigned to a
        /// variable of another.
        /// </summary>
        public delegate bool StopADelegate(IntPtr handler, ushort i);

        public delegate bool ResetAErrorDelegate(IntPtr handler, ushort i);

        public delegate bool StopAEDelegate(IntPtr handler, ushort i);

        public delegate bool StopAllDelegate(IntPtr handler);

        /// <summary>
        /// Both axe and i are ushort and axe comes first; swapping the two arguments still
        /// compiles, so the order has to be checked by hand. SetInputAxeMaskDelegate and
        /// SetOutputAxeMaskDelegate use the same order.
        /// </summary>
        public delegate bool SetOutputAxeDelegate(IntPtr handler, ushort axe, ushort i, bool on);

        public delegate bool SetIsoListDelegate(IntPtr handler, string filename);

        /// <summary>
        /// size is a separate argument that the signature does not tie to line, so the caller must
        /// keep it in step with the text it passes; SetIsoListDelegate, by contrast, passes only a
        /// file name.
        /// </summary>
        public delegate bool SetIsoDelegate(IntPtr handler, string line, int size);

        public delegate bool ResetIsoListDelegate(IntPtr handler);

        public delegate bool ResetExecutedDelegate(IntPtr handler);

        public delegate bool ResetErrorDelegate(IntPtr handler);

        /// <summary>
        /// SuspendInterpDelegate and ResumeInterpDelegate form a pair with identical handle-only
        /// signatures, as do PauseOverrideDelegate and ResumeOverrideDelegate further down.
        /// </summary>
        public delegate bool SuspendInterpDelegate(IntPtr handler);

        public delegate bool ResumeInterpDelegate(IntPtr handler);

        public delegate bool ResetHoldDelegate(IntPtr handler);

        public delegate bool SetPVTDelegate(IntPtr handler, bool on);

        public delegate bool SetHwOverrideDelegate(IntPtr handler, ushort i, bool on);

        /// <summary>
        /// ovr is a ushort, so it covers 0 to 65535, and a negative int has to be range-checked
        /// before the cast; SetHwOverrideDelegate, just above, switches the same index i with a
        /// bool.
        /// </summary>
        public delegate bool SetOverrideValueDelegate(IntPtr handler, ushort i, ushort ovr);

        /// <summary>
        /// Returns int, unlike the bool-returning override calls around it, so its result can't be
        /// tested as a bool directly.
        /// </summary>
        public delegate int SetOverrideScaleDelegate(IntPtr handler, float scale);

        public delegate bool PresetADelegate(IntPtr handler, ushort i, float pos);

        public delegate bool SelectZWDelegate(IntPtr handler, ushort i);

        /// <summary>
        /// The three arrays carry no length argument, so the called code can't learn their sizes
        /// from this signature; the caller must allocate pos, inp and outp large enough for
        /// everything written into them.
        /// </summary>
        public delegate bool ReadInfoDelegate(
            IntPtr handler,
            double[] pos,
            byte[] inp,
            byte[] outp
            );

        /// <summary>
        /// tcamp and info are raw pointers, so the caller must pass a fixed, stackalloc or
        /// unmanaged address that stays valid for the whole call, while inp, outp and dacext are
        /// ordinary managed arrays. Each TInfoAxisDataType behind info is 64 bytes, so a buffer for
        /// several axes must be sized as a multiple of that.
        /// </summary>
        public unsafe delegate bool ReadInfoExtendedDelegate(
            IntPtr handler, 
            double* tcamp,
            TInfoAxisDataType* info,
            byte[] inp,
            byte[] outp,
            int[] dacext);

        /// <summary>
        /// nAxis is a short, while most axis indices in this file are ushort; an unchecked cast of
        /// a ushort above 32767 wraps to a negative number, for example (short)40000 is -25536.
        /// </summary>
        public unsafe delegate bool ReadInfoAxisDelegate(
            IntPtr handler,
            double* tcamp,
            TInfoAxisDataType* info,
                short nAxis
            );

        /// <summary>
        /// The bit state arrives through the pointer, not the return value: the caller declares a
        /// local bool, passes its address from an unsafe context and reads it after the call, and
        /// the int return is separate from that state. PLCGetMemDelegate works the same way with an
        /// int*.
        /// </summary>
        public unsafe delegate int PLCGetBitDelegate(IntPtr handler, int mem, bool* state);

        public unsafe delegate int PLCGetMemDelegate(IntPtr handler, int mem, int* value);

        /// <summary>
        /// PLCSetBitDelegate, PLCResetBitDelegate and PLCNotBitDelegate return int, while
        /// SetPLCBitDelegate and ResetPLCBitDelegate below take the same arguments and return bool,
        /// so the two families are not interchangeable even where they look alike.
        /// </summary>
        public delegate int PLCSetBitDelegate(IntPtr handler, int mem);

        public delegate int PLCResetBitDelegate(IntPtr handler, int mem);

        public delegate int PLCNotBitDelegate(IntPtr handler, int mem);

        public delegate int PLCSetMemDelegate(IntPtr handler, int mem, int value);

        public delegate int ResetPLCMemoryDelegate(IntPtr handler);

        public delegate bool ResetPLCBitDelegate(IntPtr handler, int mem);

        public delegate bool SetPLCBitDelegate(IntPtr handler, int mem);

        /// <summary>
        /// data is an untyped pointer and size is a count chosen by the caller; nothing in the
        /// signature ties size to the buffer behind data, so the caller must make sure that buffer
        /// is at least that large. SetDataMemDelegate has the same shape.
        /// </summary>
        public unsafe delegate bool SetDataUserDelegate(IntPtr handler, void* data, int offset, int size);

        public unsafe delegate bool SetDataMemDelegate(IntPtr handler, void* data, int offset, int size);

        public delegate bool ResetUserMemoryDelegate(IntPtr handler);

        /// <summary>
        /// Setup files and parameter files each have a load shape and a save shape that take only a
        /// file name; SetParamDelegate and SetSetupDelegate below take no file name at all.
        /// </summary>
        public delegate bool LoadSetupFileDelegate(IntPtr handler, string filename);

        public delegate bool LoadParamFileDelegate(IntPtr handler, string filename);

        public delegate bool SaveSetupFileDelegate(IntPtr handler, string filename);

        public delegate bool SaveParamFileDelegate(IntPtr handler, string filename);

        public delegate bool SetParamDelegate(IntPtr handler);

        public delegate bool SetSetupDelegate(IntPtr handler);

        /// <summary>
        /// Id is a short and the value comes back through a float pointer, so the caller passes the
        /// address of a local float from an unsafe context and reads it afterwards.
        /// </summary>
        public unsafe delegate bool Tastatura_GetPosDelegate(IntPtr handler, short Id, float* Value);

        public delegate bool PauseOverrideDelegate(IntPtr handler);

        public delegate bool ResumeOverrideDelegate(IntPtr handler);

        public delegate bool SetDecimalsDelegate(IntPtr handler, ushort decimals);

        /// <summary>
        /// Both axis-string calls return int rather than bool, and SetAxisOffsetDelegate below
        /// indexes its axis with a short, not with the ushort used by the jog and positioning
        /// calls.
        /// </summary>
        public delegate int SetAxisPhyDelegate(IntPtr handler, string str);

        public delegate int SetAxisIntDelegate(IntPtr handler, string str);

        public delegate int SetAxisOffsetDelegate(IntPtr handler, short i, float offset);
        
        public delegate bool SetStatsDelegate(IntPtr handler);

        /// <summary>
        /// nc is a per-index bool; SetOutputMaskDelegate and the Axe variants use the same name,
        /// while SetOutputDelegate names its index n and its state st.
        /// </summary>
        public delegate bool SetInputMaskDelegate(IntPtr handler, ushort i, bool nc);

        public delegate bool SetInputAxeMaskDelegate(IntPtr handler, ushort axe, ushort i, bool nc);

        public delegate bool SetOutputDelegate(IntPtr handler, ushort n, bool st);

        public delegate bool SetOutputMaskDelegate(IntPtr handler, ushort i, bool nc);

        public delegate bool SetOutputAxeMaskDelegate(IntPtr handler, ushort axe, ushort i, bool nc);

        /// <summary>
        /// The three ISO buffer counters and the three program buffer counters all return short, so
        /// any count they report lies between -32768 and 32767.
        /// </summary>
        public delegate short IsoBufferCountDelegate(IntPtr handler);

        public delegate short IsoBufferFreeDelegate(IntPtr handler);

        public delegate short IsoBufferMaxDelegate(IntPtr handler);

        public delegate short ProgBufferCountDelegate(IntPtr handler);

        public delegate short ProgBufferFreeDelegate(IntPtr handler);

        public delegate short ProgBufferMaxDelegate(IntPtr handler);

        /// <summary>
        /// Id is a short here and in SetInputEmergencyMaskDelegate, while the calibration time
        /// calls below take a ushort Id.
        /// </summary>
        public delegate bool SetEmergencyLatchDelegate(IntPtr handler, short Id);

        public delegate bool SetInputEmergencyMaskDelegate(IntPtr handler, short Id, bool enable);

        public delegate bool SetBlockedCmdDelegate(IntPtr handler, bool on);

        public delegate float LongToFloatDelegate(IntPtr handler, int x);

        public delegate bool SetACalibrationTimeRilascioDelegate(IntPtr handler, ushort Id, int Time);

        public delegate bool SetACalibrationTimeImpegnoDelegate(IntPtr handler, ushort Id, int Time);

        /// <summary>
        /// All four mask and input arguments are shorts; SetACalibrationStopDelegate also takes
        /// fRampa as a short rather than a bool.
        /// </summary>
        public delegate bool SetACalibrationParamDelegate(IntPtr handler, ushort i, short inp, short imsk, short tac, short tmsk);

        public delegate bool SetACalibrationStopDelegate(IntPtr handler, ushort i, short fRampa);

        public delegate bool SetAEnableDelegate(IntPtr handler, ushort i, bool on);

        public delegate bool SetACalibrationDelegate(IntPtr handler, ushort i, bool on);

        public delegate bool SetBoardResettingDelegate(IntPtr handler);

        public delegate bool SetBoardBootingDelegate(IntPtr handler);

        /// <summary>
        /// Takes six values as separate arguments; if they come from a ProbeTab_t, its double
        /// speeds need an explicit cast to float, which drops precision beyond about seven
        /// significant digits.
        /// </summary>
        public delegate bool SetTastTabDelegate(IntPtr handler, short i, short dirOn, float velOn, short dirOff, float velOff, short nInp, short nInpMask);

        /// <summary>
        /// With the default sequential layout, the four shorts fill 8 bytes and the two doubles
        /// follow at offsets 8 and 16, for 24 bytes with no padding.
        /// </summary>
        public struct ProbeTab_t
        {
            /// <summary>
            /// posizione matrice campo da abilitare (-1 se non esistente)
            /// </summary>
            public short inp;
            /// <summary>
            /// maschera posizione bit campo da abilitare
            /// </summary>
            public short mask;
            /// <summary>
            /// sensibilita' in sintonia su
            /// </summary>
            public short senso_on;
            /// <summary>
            /// sensibilita' in sintonia off
            /// </summary>
            public short senso_off;
            /// <summary>
            /// velocita' in sintonia su
            /// </summary>
            public double vel_on;
            /// <summary>
            /// velocita' in sintonia off
            /// </summary>
            public double vel_off;
        }

        public enum Input
        {
            I_DUMMY = 0,
            I_EMERGENZA = 1,
            I_TERMICOPOMPA = 2,
            I_PRESSOSTATO = 3,
            I_BASCULA_ALTO = 4,
            I_BASCULA_BASSO = 5,
            I_PRELIEVO_ALTO = 6,
            I_PRELIEVO_BASSO = 7,
            I_FC_ZERO_X = 8,
            I_FC_ZERO_Y = 9,
            I_FC_ZERO_Z = 10,
            I_FC_ZERO_W = 11,

            I_FC_TESTA_ALTA1 = 12,
            I_FC_TESTA_ALTA2 = 13,
            I_VUOTO_NO = 14,
            I_PEDANE = 15,
            I_FUNGO = 16,
            I_MAN_AUTO = 17,
            I_CARRELLO_UP = 18,
            I_CARRELLO_DW = 19,
            I_FOGLIO_ALTO_OK = 20,
            I_CARRELLO_ALTO = 21,
            I_CARRELLO_BASSO = 22,
            I_PRESENZA_FOGLI = 23,
            I_RISERVA_FOGLI = 24,
            I_INVERTER_OK = 25,
            I_INVERTER_SPEED_OK = 26,
            /// <summary>
            /// Go by the assigned value rather than the digits in a name: I_FREE8 is 27 and
            /// I_FREE31 is 45.
            /// </summary>
            I_FREE8 = 27,
            I_START_POMPA = 28,
            I_STOP_POMPA = 29,
            I_START_VUOTO = 30,
            I_STOP_VUOTO = 31,
            I_TASTATORE = 32,
            I_TASTATORE_EXTRACORSA = 33,
            I_MAND_RIP = 34,
            I_VUOTOSTATO1 = 35,
            I_VUOTOSTATO2 = 36,
            I_RIPRISTINO = 37,
            I_BARRIERE = 38,
            I_START_SX = 39,
            I_START_DX = 40,
            I_STOP_SX = 41,
            I_STOP_DX = 42,
            I_TERMICOMAGAZZINO = 43,
            I_POMPA_ON = 44,
            I_FREE31 = 45,
            I_FREE32 = 46,
            I_ZEROX_DONE_HWIN = 47,
            I_ZEROY_DONE_HWIN = 48,
            I_FCMINX_HWIN = 49,
            I_FCMAXX_HWIN = 50,
            I_FCMINY_HWIN = 51,
            I_FCMAXY_HWIN = 52
        }

        public enum Output
        {
            O_DUMMY = 0,
            O_ABBASSA_TESTA = 1,
            O_ABBASSA_TESTA2 = 2,
            O_ABBASSA_UTENSILE = 3,
            O_ABBASSA_UTENSILE2 = 4,
            O_PENNARELLO_EXTRA = 5,
            O_EV_VUOTO = 6,
            O_EV_ABBASSA_PRELIEVO = 7,
            O_EV_ABBASSA_BASCULA = 8,
            O_EV_VENTURI_VUOTO = 9,
            O_EV_VENTURI_SOFFIO = 10,
            O_EV_SOFFIO = 11,
            O_TORRETTA = 12,
            O_SBLOCCA_CARTONE = 13,
            O_DISCESA_LENTA = 14,
            O_FREE15 = 15,
            O_CNC_OK = 16,
            O_MAGAZZINO_UP = 17,
            O_MAGAZZINO_DW = 18,
            O_RESET_AZ = 19,
            O_FREE21 = 20,
            O_FREE22 = 21,
            O_FREE23 = 22,
            O_FREE24 = 23,
            O_TESTG = 24,
            O_TESTE = 25,
            O_TEST1 = 26,
            O_TEST2 = 27,
            O_LED_PWR = 28,
            O_LED_MAN = 29,
            O_FREE31 = 30,
            O_IN_CNC = 31,
            O_EV_POMPA_VUOTO = 32,
            O_MANDRINO = 33,
            O_AVARIA_POMPA = 34,
            O_EV_RAFFREDDAMENTO = 35,
            O_EV_PRESSURIZZAZIONE = 36,
            O_TESTA_ROT = 37,
            O_RESET_INV = 38,
            O_LEDCAM = 39,
            O_SBLOCCA_CARTONE_DX = 40,
            O_SPEGNIMENTO_POMPA = 41,
            O_SPIA_SX = 42,
            O_SPIA_DX = 43,
            O_ZEROX_HWIN = 44,
            O_ZEROY_HWIN = 45,
            O_EV_2ND_POMPA_VUOTO = 46,
            O_OSC_ELETTRICO = 47
        }

        public enum TBoardType
        {
            BOARDTYPE_NONE = 0,
            BOARDTYPE_UNUSED_1 = 1,
            BOARDTYPE_UNUSED_2 = 2,
            BOARDTYPE_T1110 = 3,
            BOARDTYPE_UNUSED_4 = 4,
            BOARDTYPE_UNUSED_5 = 5,
            BOARDTYPE_UNUSED_6 = 6,
            BOARDTYPE_UNUSED_7 = 7,
            BOARDTYPE_UNUSED_8 = 8,
            BOARDTYPE_T1100_6_IP = 9,
            BOARDTYPE_UNUSED_10 = 10,
            BOARDTYPE_UNUSED_11 = 11,
            BOARDTYPE_UNUSED_12 = 12,
            BOARDTYPE_T1100_6_EXT_IP = 13,
            BOARDTYPE_UNUSED_14 = 14,
            BOARDTYPE_EI0400_EXT_IP = 15,
            BOARDTYPE_EI0800_EXT_IP = 16,
            BOARDTYPE_T1100_6_EXT_IP_OLD = 17,
            /// <summary>
            /// Values 0 to 17 are all distinct, and this entry is one past the last of them, so
            /// value &lt; BOARDTYPE_END is true for every distinct board type.
            /// </summary>
            BOARDTYPE_END = 18,
            /// <summary>
            /// The five names from here down add no new values: BOARDTYPE_EI0400_60E and
            /// CARD_ISOMOTION_LIN equal 15, BOARDTYPE_EI0400_61E and CARD_ISOM6AXIS_CONCAT equal
            /// 16, and CARD_ISOM6AXIS equals 13. Two names with one value can't both be case labels
            /// in the same switch, and ToString on such a value may return any of its names.
            /// </summary>
            BOARDTYPE_EI0400_60E = BOARDTYPE_EI0400_EXT_IP,
            BOARDTYPE_EI0400_61E = BOARDTYPE_EI0800_EXT_IP,
            CARD_ISOM6AXIS = BOARDTYPE_T1100_6_EXT_IP,
            CARD_ISOM6AXIS_CONCAT = BOARDTYPE_EI0800_EXT_IP,
            CARD_ISOMOTION_LIN = BOARDTYPE_EI0400_EXT_IP
        }

        /// <summary>
        /// Matches InputT1110 value for value, 0 to 16. The zero switches run in reverse compared
        /// with Input, W at 13 up to X at 16.
        /// </summary>
        public enum InputT1006
        {
            I_DUMMY = 0,
            I_RIPRISTINO = 1,
            I_BARRIERE = 2,
            I_FREE02 = 3,
            I_FREE03 = 4,
            I_FREE04 = 5,
            I_FREE05 = 6,
            I_FREE06 = 7,
            I_EMERGENZA = 8,
            I_FREE08 = 9,
            I_FREE09 = 10,
            I_FC_TESTA_ALTA1 = 11,
            I_FC_TESTA_ALTA2 = 12,
            I_FC_ZERO_W = 13,
            I_FC_ZERO_Z = 14,
            I_FC_ZERO_Y = 15,
            I_FC_ZERO_X = 16
        }

        /// <summary>
        /// struct che utilizza union per overlappare i campi di memoria 
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        private struct InvDW
        {
            /// <summary>
            /// tmp shares its four bytes with b4, b3, b2 and b1 at offsets 0 to 3. On a
            /// little-endian machine, writing tmp = 0x11223344 gives b4 = 0x44, b3 = 0x33, b2 =
            /// 0x22 and b1 = 0x11, so reading b1 through b4 yields the bytes most significant
            /// first.
            /// </summary>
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
        /// struct che utilizza union per overlappare i campi di memoria 
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        private struct InvW
        {
            /// <summary>
            /// Same overlap for a 16-bit value: on a little-endian machine, tmp = 0x1234 gives b2 =
            /// 0x34 at offset 0 and b1 = 0x12 at offset 1.
            /// </summary>
            [FieldOffset(0)]
            public short tmp;

            [FieldOffset(0)]
            public byte b2;

            [FieldOffset(1)]
            public byte b1;
        }

        /// <summary>
        /// Declares no fields of its own and only nests Tab, whose two long arrays are private, so
        /// only code inside Tab can reach them.
        /// </summary>
        public struct TModVelDataType
        {
            public struct Tab
            {
                private long[] dac;
                private long[] um;
            };
        }

        /// <summary>
        /// ALINK_END, 6, is one past the last link mode, and TDevInterfaceType below follows the
        /// same pattern with DEVINTTYPE_END at 3.
        /// </summary>
        public enum TALinkType
        {
            ALINK_NONE = 0,
            ALINK_PRESET_SLAVE = 1,
            ALINK_PRESET_MASTER = 2,
            ALINK_MOVE_SLAVE = 3,
            ALINK_MOVE_MASTER = 4,
            ALINK_MOVE_MASTER_SLAVE = 5,
            ALINK_END = 6
        }

        public enum TDevInterfaceType
        {
            DEVINTTYPE_NONE = 0,
            DEVINTTYPE_COMPORT = 1,
            DEVINTTYPE_USB = 2,
            DEVINTTYPE_END = 3
        }

        /// <summary>
        /// Eight doubles and no reference fields make this an unmanaged type, which the read-info
        /// delegates can take by pointer; each instance is 64 bytes, so element n behind such a
        /// pointer starts 64 × n bytes in.
        /// </summary>
        public struct TInfoAxisDataType
        {
            public double pos;
            public double vel;
            public double acc;
            public double post;
            public double velt;
            public double acct;
            public double err;
            public double outp;
        }

        /// <summary>
        /// outputOnOffCounter is an array reference: it is null in a new STAT until assigned, and
        /// copying a STAT copies the reference, so both copies update one shared array. That field
        /// also keeps STAT from being used behind a pointer.
        /// </summary>
        public struct STAT
        {
            public bool startStop;
            public int workCounter;
            public long workXY_T1;
            public long workXY_T2;
            public long workX;
            public long workY;
            public long workZ;
            public long workW;
            public long workU;
            public long workV;
            public long workC;
            public long workTime;
            public int[] outputOnOffCounter;
        }

        /// <summary>
        /// Eight groups of eight consecutive values, 0 to 63. Groups 1 to 6 repeat ENABLED, LINKED,
        /// FAULT, ERRINS, ERRRIF, ERRTOL, ERRFC and ERRGEN in that order, so a value is (group − 1)
        /// × 8 + position: BOARD_ERRSPECIAL_FAULT_3 is 2 × 8 + 2 = 18, and 18 / 8 = 2 with
        /// remainder 2 recovers group 3 and FAULT.
        /// </summary>
        public enum TBoardErrorsSpecial
        {
            BOARD_ERRSPECIAL_ENABLED_1 = 0,
            BOARD_ERRSPECIAL_LINKED_1 = 1,
            BOARD_ERRSPECIAL_FAULT_1 = 2,
            BOARD_ERRSPECIAL_ERRINS_1 = 3,
            BOARD_ERRSPECIAL_ERRRIF_1 = 4,
            BOARD_ERRSPECIAL_ERRTOL_1 = 5,
            BOARD_ERRSPECIAL_ERRFC_1 = 6,
            BOARD_ERRSPECIAL_ERRGEN_1 = 7,
            BOARD_ERRSPECIAL_ENABLED_2 = 8,
            BOARD_ERRSPECIAL_LINKED_2 = 9,
            BOARD_ERRSPECIAL_FAULT_2 = 10,
            BOARD_ERRSPECIAL_ERRINS_2 = 11,
            BOARD_ERRSPECIAL_ERRRIF_2 = 12,
            BOARD_ERRSPECIAL_ERRTOL_2 = 13,
            BOARD_ERRSPECIAL_ERRFC_2 = 14,
            BOARD_ERRSPECIAL_ERRGEN_2 = 15,
            BOARD_ERRSPECIAL_ENABLED_3 = 16,
            BOARD_ERRSPECIAL_LINKED_3 = 17,
            BOARD_ERRSPECIAL_FAULT_3 = 18,
            BOARD_ERRSPECIAL_ERRINS_3 = 19,
            BOARD_ERRSPECIAL_ERRRIF_3 = 20,
            BOARD_ERRSPECIAL_ERRTOL_3 = 21,
            BOARD_ERRSPECIAL_ERRFC_3 = 22,
            BOARD_ERRSPECIAL_ERRGEN_3 = 23,
            BOARD_ERRSPECIAL_ENABLED_4 = 24,
            BOARD_ERRSPECIAL_LINKED_4 = 25,
            BOARD_ERRSPECIAL_FAULT_4 = 26,
            BOARD_ERRSPECIAL_ERRINS_4 = 27,
            BOARD_ERRSPECIAL_ERRRIF_4 = 28,
            BOARD_ERRSPECIAL_ERRTOL_4 = 29,
            BOARD_ERRSPECIAL_ERRFC_4 = 30,
            BOARD_ERRSPECIAL_ERRGEN_4 = 31,
            BOARD_ERRSPECIAL_ENABLED_5 = 32,
            BOARD_ERRSPECIAL_LINKED_5 = 33,
            BOARD_ERRSPECIAL_FAULT_5 = 34,
            BOARD_ERRSPECIAL_ERRINS_5 = 35,
            BOARD_ERRSPECIAL_ERRRIF_5 = 36,
            BOARD_ERRSPECIAL_ERRTOL_5 = 37,
            BOARD_ERRSPECIAL_ERRFC_5 = 38,
            BOARD_ERRSPECIAL_ERRGEN_5 = 39,
            BOARD_ERRSPECIAL_ENABLED_6 = 40,
            BOARD_ERRSPECIAL_LINKED_6 = 41,
            BOARD_ERRSPECIAL_FAULT_6 = 42,
            BOARD_ERRSPECIAL_ERRINS_6 = 43,
            BOARD_ERRSPECIAL_ERRRIF_6 = 44,
            BOARD_ERRSPECIAL_ERRTOL_6 = 45,
            BOARD_ERRSPECIAL_ERRFC_6 = 46,
            BOARD_ERRSPECIAL_ERRGEN_6 = 47,
            /// <summary>
            /// Groups 7 and 8 hold only FREE entries, values 48 to 63.
            /// </summary>
            BOARD_ERRSPECIAL_FREE01_7 = 48,
            BOARD_ERRSPECIAL_FREE02_7 = 49,
            BOARD_ERRSPECIAL_FREE03_7 = 50,
            BOARD_ERRSPECIAL_FREE04_7 = 51,
            BOARD_ERRSPECIAL_FREE05_7 = 52,
            BOARD_ERRSPECIAL_FREE06_7 = 53,
            BOARD_ERRSPECIAL_FREE07_7 = 54,
            BOARD_ERRSPECIAL_FREE08_7 = 55,
            BOARD_ERRSPECIAL_FREE01_8 = 56,
            BOARD_ERRSPECIAL_FREE02_8 = 57,
            BOARD_ERRSPECIAL_FREE03_8 = 58,
            BOARD_ERRSPECIAL_FREE04_8 = 59,
            BOARD_ERRSPECIAL_FREE05_8 = 60,
            BOARD_ERRSPECIAL_FREE06_8 = 61,
            BOARD_ERRSPECIAL_FREE07_8 = 62,
            BOARD_ERRSPECIAL_FREE08_8 = 63
        }

        /// <summary>
        /// Matches OutputT1110 value for value, 0 to 18.
        /// </summary>
        public enum OutputT1006
        {
            O_DUMMY = 0,
            O_ABBASSA_TESTA = 1,
            O_ABBASSA_UTENSILE = 2,
            O_SBLOCCA_CARTONE = 3,
            O_DISCESA_LENTA = 4,
            O_ABBASSA_TESTA2 = 5,
            O_ABBASSA_UTENSILE2 = 6,
            O_PENNARELLO_EXTRA = 7,
            O_FREE08 = 8,
            O_FREE09 = 9,
            O_FREE10 = 10,
            O_TESTG = 11,
            O_TESTE = 12,
            O_TEST1 = 13,
            O_TEST2 = 14,
            O_FREE15 = 15,
            O_SPEGNIMENTO_POMPA = 16,
            O_LED_PWR = 17,
            O_LED_MAN = 18
        }

        public enum InputT1110
        {
            I_DUMMY = 0,
            I_RIPRISTINO = 1,
            I_BARRIERE = 2,
            I_FREE02 = 3,
            I_FREE03 = 4,
            I_FREE04 = 5,
            I_FREE05 = 6,
            I_FREE06 = 7,
            I_EMERGENZA = 8,
            I_FREE08 = 9,
            I_FREE09 = 10,
            I_FC_TESTA_ALTA1 = 11,
            I_FC_TESTA_ALTA2 = 12,
            I_FC_ZERO_W = 13,
            I_FC_ZERO_Z = 14,
            I_FC_ZERO_Y = 15,
            I_FC_ZERO_X = 16
        }

        public enum OutputT1110
        {
            O_DUMMY = 0,
            O_ABBASSA_TESTA = 1,
            O_ABBASSA_UTENSILE = 2,
            O_SBLOCCA_CARTONE = 3,
            O_DISCESA_LENTA = 4,
            O_ABBASSA_TESTA2 = 5,
            O_ABBASSA_UTENSILE2 = 6,
            O_PENNARELLO_EXTRA = 7,
            O_FREE08 = 8,
            O_FREE09 = 9,
            O_FREE10 = 10,
            O_TESTG = 11,
            O_TESTE = 12,
            O_TEST1 = 13,
            O_TEST2 = 14,
            O_FREE15 = 15,
            O_SPEGNIMENTO_POMPA = 16,
            O_LED_PWR = 17,
            O_LED_MAN = 18
        }

        /// <summary>
        /// Matches Input from 0 to 24; from 25 to 32 every entry is FREE, where Input goes on with
        /// inverter and pump lines.
        /// </summary>
        public enum InputT1110Sistema
        {
            I_DUMMY = 0,
            I_EMERGENZA = 1,
            I_TERMICOPOMPA = 2,
            I_PRESSOSTATO = 3,
            I_BASCULA_ALTO = 4,
            I_BASCULA_BASSO = 5,
            I_PRELIEVO_ALTO = 6,
            I_PRELIEVO_BASSO = 7,
            I_FC_ZERO_X = 8,
            I_FC_ZERO_Y = 9,
            I_FC_ZERO_Z = 10,
            I_FC_ZERO_W = 11,
            I_FC_TESTA_ALTA1 = 12,
            I_FC_TESTA_ALTA2 = 13,
            I_VUOTO_NO = 14,
            I_PEDANE = 15,
            I_FUNGO = 16,
            I_MAN_AUTO = 17,
            I_CARRELLO_UP = 18,
            I_CARRELLO_DW = 19,
            I_FOGLIO_ALTO_OK = 20,
            I_CARRELLO_ALTO = 21,
            I_CARRELLO_BASSO = 22,
            I_PRESENZA_FOGLI = 23,
            I_RISERVA_FOGLI = 24,
            I_FREE25 = 25,
            I_FREE26 = 26,
            I_FREE27 = 27,
            I_FREE28 = 28,
            I_FREE29 = 29,
            I_FREE30 = 30,
            I_FREE31 = 31,
            I_FREE32 = 32
        }

        /// <summary>
        /// Shares 0 to 12 and 16 to 18 with Output, but 13 is free here where Output has
        /// O_SBLOCCA_CARTONE, and O_IN_CNC sits at 32 rather than 31.
        /// </summary>
        public enum OutputT1110Sistema
        {
            O_DUMMY = 0,
            O_ABBASSA_TESTA = 1,
            O_ABBASSA_TESTA2 = 2,
            O_ABBASSA_UTENSILE = 3,
            O_ABBASSA_UTENSILE2 = 4,
            O_PENNARELLO_EXTRA = 5,
            O_EV_VUOTO = 6,
            O_EV_ABBASSA_PRELIEVO = 7,
            O_EV_ABBASSA_BASCULA = 8,
            O_EV_VENTURI_VUOTO = 9,
            O_EV_VENTURI_SOFFIO = 10,
            O_EV_SOFFIO = 11,
            O_TORRETTA = 12,
            O_FREE13 = 13,
            O_FREE14 = 14,
            O_FREE15 = 15,
            O_CNC_OK = 16,
            O_MAGAZZINO_UP = 17,
            O_MAGAZZINO_DW = 18,
            O_FREE19 = 19,
            O_FREE20 = 20,
            O_FREE21 = 21,
            O_FREE22 = 22,
            O_FREE23 = 23,
            O_FREE24 = 24,
            O_FREE25 = 25,
            O_FREE26 = 26,
            O_FREE27 = 27,
            O_FREE28 = 28,
            O_FREE29 = 29,
            O_FREE30 = 30,
            O_FREE31 = 31,
            O_IN_CNC = 32
        }

        /// <summary>
        /// Runs from 0 to 33, one entry longer than InputT1110Sistema, and moves the limit
        /// switches: I_FC_TESTA_ALTA1 is 8 here but 12 there.
        /// </summary>
        public enum InputT1006Sistema
        {
            I_DUMMY = 0,
            I_EMERGENZA = 1,
            I_TERMICOPOMPA = 2,
            I_PRESSOSTATO = 3,
            I_BASCULA_ALTO = 4,
            I_BASCULA_BASSO = 5,
            I_PRELIEVO_ALTO = 6,
            I_PRELIEVO_BASSO = 7,
            I_FC_TESTA_ALTA1 = 8,
            I_FC_TESTA_ALTA2 = 9,
            I_VUOTO_NO = 10,
            I_PEDANE = 11,
            I_FUNGO = 12,
            I_POMPA_ON = 13,
            I_BARRIERE = 14,
            I_FREE15 = 15,
            I_FREE16 = 16,
            I_MAN_AUTO = 17,
            I_CARRELLO_UP = 18,
            I_CARRELLO_DW = 19,
            I_FOGLIO_ALTO_OK = 20,
            I_CARRELLO_ALTO = 21,
            I_CARRELLO_BASSO = 22,
            I_PRESENZA_FOGLI = 23,
            I_RISERVA_FOGLI = 24,
            I_TERMICOMAGAZZINO = 25,
            I_ZEROX_DONE_HWIN = 26,
            I_ZEROY_DONE_HWIN = 27,
            I_FCMINX_HWIN = 28,
            I_FCMAXX_HWIN = 29,
            I_FCMINY_HWIN = 30,
            I_FCMAXY_HWIN = 31,
            I_FREE31 = 32,
            I_FREE32 = 33
        }

        /// <summary>
        /// Agrees with OutputT1110Sistema on 0 to 12, 16 to 18 and O_IN_CNC at 32, and fills 13 to
        /// 15 and 19 to 22 with lines that OutputT1110Sistema leaves free.
        /// </summary>
        public enum OutputT1006Sistema{
            O_DUMMY = 0,
            O_ABBASSA_TESTA = 1,
            O_ABBASSA_TESTA2 = 2,
            O_ABBASSA_UTENSILE = 3,
            O_ABBASSA_UTENSILE2 = 4,
            O_PENNARELLO_EXTRA = 5,
            O_EV_VUOTO = 6,
            O_EV_ABBASSA_PRELIEVO = 7,
            O_EV_ABBASSA_BASCULA = 8,
            O_EV_VENTURI_VUOTO = 9,
            O_EV_VENTURI_SOFFIO = 10,
            O_EV_SOFFIO = 11,
            O_TORRETTA = 12,
            O_RESET_AZ = 13,
            O_SPEGNIMENTO_POMPA = 14,
            O_LEDCAM = 15,
            O_CNC_OK = 16,
            O_MAGAZZINO_UP = 17,
            O_MAGAZZINO_DW = 18,
            O_ZEROX_HWIN = 19,
            O_ZEROY_HWIN = 20,
            O_OSC_ELETTRICO = 21,
            O_DISCESA_LENTA = 22,
            O_FREE23 = 23,
            O_FREE24 = 24,
            O_FREE25 = 25,
            O_FREE26 = 26,
            O_FREE27 = 27,
            O_FREE28 = 28,
            O_FREE29 = 29,
            O_FREE30 = 30,
            O_FREE31 = 31,
            O_IN_CNC = 32
        }

        /// <summary>
        /// Private, unlike the other board enums, so only code within beldenoISOClass, in any of
        /// its partial files, can name it or its output counterpart below.
        /// </summary>
        private enum InputT1006Geminus
        {
            I_DUMMY = 0,
            I_START_SX = 1,
            I_STOP_SX = 2,
            I_START_DX = 3,
            I_STOP_DX = 4,
            I_FREE04 = 5,
            I_FREE05 = 6,
            I_FREE06 = 7,
            I_EMERGENZA = 8,
            I_FREE08 = 9,
            I_FREE09 = 10,
            I_FC_TESTA_ALTA1 = 11,
            I_FC_TESTA_ALTA2 = 12,
            I_FREE012 = 13,
            I_BARRIERE = 14,
            I_FREE014 = 15,
            I_FREE015 = 16
        }

        private enum OutputT1006Geminus
        {
            O_DUMMY = 0,
            O_ABBASSA_TESTA = 1,
            O_ABBASSA_UTENSILE = 2,
            O_SBLOCCA_CARTONE = 3,
            O_DISCESA_LENTA = 4,
            O_ABBASSA_TESTA2 = 5,
            O_ABBASSA_UTENSILE2 = 6,
            O_PENNARELLO_EXTRA = 7,
            O_LEDCAM = 8,
            O_SBLOCCA_CARTONE_DX = 9,
            O_FREE09 = 10,
            O_FREE10 = 11,
            O_TEST1 = 12,
            O_TEST2 = 13,
            O_SPIA_SX = 14,
            O_SPIA_DX = 15,
            O_SPEGNIMENTO_POMPA = 16
        }

        /// <summary>
        /// The InputEI800FresaVseries enum at the end of the file shares 0 to 15 with this one;
        /// only value 16 differs.
        /// </summary>
        public enum InputT1006Fresa
        {
            I_DUMMY = 0,
            I_EMERGENZA = 1,
            I_TERMICOPOMPA = 2,
            I_PRESSOSTATO = 3,
            I_FC_TESTA_ALTA1 = 4,
            I_FC_TESTA_ALTA2 = 5,
            I_INVERTER_OK = 6,
            I_INVERTER_SPEED_OK = 7,
            I_MAND_RIP = 8,
            I_START_POMPA = 9,
            I_STOP_POMPA = 10,
            I_START_VUOTO = 11,
            I_STOP_VUOTO = 12,
            I_TASTATORE = 13,
            I_TASTATORE_EXTRACORSA = 14,
            I_VUOTOSTATO1 = 15,
            I_VUOTOSTATO2 = 16
        }

        public enum OutputT1006Fresa
        {
            O_DUMMY = 0,
            O_ABBASSA_TESTA = 1,
            O_ABBASSA_TESTA2 = 2,
            O_ABBASSA_UTENSILE = 3,
            O_ABBASSA_UTENSILE2 = 4,
            O_PENNARELLO_EXTRA = 5,
            O_EV_VUOTO = 6,
            O_LED_FOTO = 7,
            O_EV_POMPA_VUOTO = 8,
            O_MANDRINO = 9,
            O_AVARIA_POMPA = 10,
            O_EV_RAFFREDDAMENTO = 11,
            O_EV_PRESSURIZZAZIONE = 12,
            O_SBLOCCA_CARTONE = 13,
            O_TESTA_ROT = 14,
            O_RESET_INV = 15,
            O_EV_2ND_POMPA_VUOTO = 16
        }

        /// <summary>
        /// I_RIPRISTINO and I_BARRIERE come last here, at 17 and 18, after a block of free lines.
        /// </summary>
        public enum InputEI400V_series
        {
            I_DUMMY = 0,
            I_EMERGENZA = 1,
            I_TERMICOPOMPA = 2,
            I_FREE03 = 3,
            I_FC_TESTA_ALTA1 = 4,
            I_FC_TESTA_ALTA2 = 5,
            I_FREE06 = 6,
            I_FREE07 = 7,
            I_FREE08 = 8,
            I_START_POMPA = 9,
            I_STOP_POMPA = 10,
            I_START_VUOTO = 11,
            I_STOP_VUOTO = 12,
            I_FREE13 = 13,
            I_FREE14 = 14,
            I_FREE15 = 15,
            I_FREE16 = 16,
            I_RIPRISTINO = 17,
            I_BARRIERE = 18
        }

        /// <summary>
        /// Keeps the same values as OutputT1006Fresa wherever the names match, such as
        /// O_AVARIA_POMPA at 10 and O_EV_2ND_POMPA_VUOTO at 16; 9, 11, 12 and 15 are free here, and
        /// 14 is O_PENNA_AP instead of O_TESTA_ROT.
        /// </summary>
        public enum OutputEI400V_series
        {
            O_DUMMY = 0,
            O_ABBASSA_TESTA = 1,
            O_ABBASSA_TESTA2 = 2,
            O_ABBASSA_UTENSILE = 3,
            O_ABBASSA_UTENSILE2 = 4,
            O_PENNARELLO_EXTRA = 5,
            O_EV_VUOTO = 6,
            O_LED_FOTO = 7,
            O_EV_POMPA_VUOTO = 8,
            O_FREE09 = 9,
            O_AVARIA_POMPA = 10,
            O_FREE11 = 11,
            O_FREE12 = 12,
            O_SBLOCCA_CARTONE = 13,
            O_PENNA_AP = 14,
            O_FREE15V = 15,
            O_EV_2ND_POMPA_VUOTO = 16
        }
        /// <summary>
        /// Identical to InputT1006Fresa except that 16 is I_FREE16 instead of I_VUOTOSTATO2.
        /// </summary>
        public enum InputEI800FresaVseries
        {
            I_DUMMY = 0,
            I_EMERGENZA = 1,
            I_TERMICOPOMPA = 2,
            I_PRESSOSTATO = 3,
            I_FC_TESTA_ALTA1 = 4,
            I_FC_TESTA_ALTA2 = 5,
            I_INVERTER_OK = 6,
            I_INVERTER_SPEED_OK = 7,
            I_MAND_RIP = 8,
            I_START_POMPA = 9,
            I_STOP_POMPA = 10,
            I_START_VUOTO = 11,
            I_STOP_VUOTO = 12,
            I_TASTATORE = 13,
            I_TASTATORE_EXTRACORSA = 14,
            I_VUOTOSTATO1 = 15,
            I_FREE16 = 16
        }
    }
}
