/*
 * Defines, inside beldenoISOClass, the integer code sets for PLC bits and memory words in three
 * layouts, the keypad light commands and several error-code families, plus native delegate
 * signatures for keypad and trajectory calls. Nothing here holds state or runs logic. Enums only
 * bind names to numbers, so the numbering is what must agree with raw values, and a cast between
 * two enums matches by value, not by name. The delegates fix the calling convention and the
 * marshalling of each parameter.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace dorvoNix
{
    public partial class beldenoISOClass
    {
        #region enum

        /// <summary>
        /// Members count up from 0, so B_COIL is 26 and B_CONFIG_CHANGE is 21.
        /// </summary>
        public enum plcBit { B_DUMMY = 0, B_INGRESSI, B_TESTA_ALTA_1, B_TESTA_ALTA_2, B_BARRIERE, B_PEDANA, B_SISTEMA, B_FRESA, B_GEMINUS, B_STATUS_PAUSA, B_MESSAGE, B_RIC_PAUSA_FINE_PEZZO, B_PAUSA_FINE_PEZZO, B_TIME_COOL_SP_ON, B_TIME_COOL_SP_OFF, B_ATTESA_TASTATURA, B_SINK, B_STATUS_PAUSA_VUOTO, B_M46, B_2ND_POMPA, B_SISTEMA_PLUS, B_CONFIG_CHANGE, B_CHECK_TPOMPA, B_CHECK_LIMIT_TRATTO, B_VSERIES, B_DIS_INVERTER, B_COIL, };
        /// <summary>
        /// Same names in the same order as plcBit, so the two enums agree value for value. Editing
        /// one without the other breaks that match.
        /// </summary>
        public enum plcBit_V1 { B_DUMMY = 0, B_INGRESSI, B_TESTA_ALTA_1, B_TESTA_ALTA_2, B_BARRIERE, B_PEDANA, B_SISTEMA, B_FRESA, B_GEMINUS, B_STATUS_PAUSA, B_MESSAGE, B_RIC_PAUSA_FINE_PEZZO, B_PAUSA_FINE_PEZZO, B_TIME_COOL_SP_ON, B_TIME_COOL_SP_OFF, B_ATTESA_TASTATURA, B_SINK, B_STATUS_PAUSA_VUOTO, B_M46, B_2ND_POMPA, B_SISTEMA_PLUS, B_CONFIG_CHANGE, B_CHECK_TPOMPA, B_CHECK_LIMIT_TRATTO, B_VSERIES, B_DIS_INVERTER, B_COIL, };
        /// <summary>
        /// The first thirteen members keep 0–12, so B_COIL is 12 here but 26 in plcBit. A numeric
        /// cast from plcBit would land on a different member or an unnamed value, so converting
        /// between layouts has to go by member name.
        /// </summary>
        public enum plcBit_V2 
            { 
                B_DUMMY = 0, B_INGRESSI,
                B_TESTA_ALTA_1, B_TESTA_ALTA_2,
                B_BARRIERE, B_PEDANA, B_SISTEMA, B_FRESA, B_GEMINUS,
                B_SISTEMA_PLUS, B_VSERIES, B_DIS_INVERTER, B_COIL,              // Ex M6-M13

                // BIT DUMMY
                B_CONFIG_CHANGE = 300,  B_STATUS_PAUSA, B_MESSAGE, 
                /// <summary>
                /// Counting on from 300, B_RIC_PAUSA_FINE_PEZZO is 303 and B_CHECK_LIMIT_TRATTO
                /// closes the block at 313.
                /// </summary>
                B_RIC_PAUSA_FINE_PEZZO, B_PAUSA_FINE_PEZZO, 
                B_TIME_COOL_SP_ON, B_TIME_COOL_SP_OFF, 
                B_ATTESA_TASTATURA, B_SINK, B_STATUS_PAUSA_VUOTO, B_M46, B_2ND_POMPA, B_CHECK_TPOMPA, B_CHECK_LIMIT_TRATTO,
            };
        public enum plcMem
            {
                M_DUMMY = 0,
                M_MESSAGE ,
                M_TIME_SPINDLE ,   // tempo funzionamento mandrino (minuti/100)
                M_COUNT_PEZZI ,
                M_TIME_M46 ,        // (secondi/100)
                M_TIME_2ND_POMPA ,  // (secondi/100)
                M_ING_TPOMPA ,      // dimensione teorica del tratto (appena prima dell'inversione)
                M_ING_SPOMPA ,      // dimensione teorica dello zero

                M_FREE8 ,   // (priq+i2)/TICKms (right now)
                M_FREE9 ,   // (priq+i3)/TICKms (right now)
                M_FREE10 ,   // (priq/TICKms) (right now)


                /// <summary>
                /// The ten suffix members are consecutive, 11 to 20, so suffix n is M_CONFIG_SUFFIX
                /// + n; for example, 11 + 4 = 15 is M_CONFIG_SUFFIX_4.
                /// </summary>
                M_CONFIG_SUFFIX , 
                M_CONFIG_SUFFIX_1,
                M_CONFIG_SUFFIX_2,
                M_CONFIG_SUFFIX_3,
                M_CONFIG_SUFFIX_4,
                M_CONFIG_SUFFIX_5,
                M_CONFIG_SUFFIX_6,
                M_CONFIG_SUFFIX_7,
                M_CONFIG_SUFFIX_8,
                M_CONFIG_SUFFIX_9,

                /// <summary>
                /// Placed last, at 21, so every earlier value still matches plcMem_V1, which lacks
                /// only this member.
                /// </summary>
                M_TASTATURA_COIL,
            };

        public enum plcMem_V1 
            {
                M_DUMMY = 0,
                M_MESSAGE ,
                M_TIME_SPINDLE ,   // tempo funzionamento mandrino (minuti/100)
                M_COUNT_PEZZI ,
                M_TIME_M46 ,        // (secondi/100)
                M_TIME_2ND_POMPA ,  // (secondi/100)
                M_ING_TPOMPA ,      // dimensione teorica del tratto (appena prima dell'inversione)
                M_ING_SPOMPA ,      // dimensione teorica dello zero

                M_FREE8 ,   // (priq+i2)/TICKms (right now)
                M_FREE9 ,   // (priq+i3)/TICKms (right now)
                M_FREE10 ,   // (priq/TICKms) (right now)


                M_CONFIG_SUFFIX , 
                M_CONFIG_SUFFIX_1,
                M_CONFIG_SUFFIX_2,
                M_CONFIG_SUFFIX_3,
                M_CONFIG_SUFFIX_4,
                M_CONFIG_SUFFIX_5,
                M_CONFIG_SUFFIX_6,
                M_CONFIG_SUFFIX_7,
                M_CONFIG_SUFFIX_8,
                M_CONFIG_SUFFIX_9,
            };
        /// <summary>
        /// From M_MESSAGE on, each value is the plcMem value plus 130: M_FREE8 goes from 8 to 138,
        /// and M_CONFIG_SUFFIX_9 goes from 20 to 150. M_TASTATURA_COIL drops to 2, which is
        /// M_TIME_SPINDLE in plcMem, so a raw 2 means different things per layout. There is no
        /// M_DUMMY, so 0 has no name.
        /// </summary>
        public enum plcMem_V2 
            {
                // OBSOLETI
                M_TASTATURA_COIL = 2,

                M_MESSAGE = 131,
                M_TIME_SPINDLE = 132,   // tempo funzionamento mandrino (minuti/100)
                M_COUNT_PEZZI = 133,
                M_TIME_M46 = 134,        // (secondi/100)
                M_TIME_2ND_POMPA = 135,  // (secondi/100)
                M_ING_TPOMPA = 136,      // ex dimensione teorica del tratto (appena prima dell'inversione) - ORA COMPENSAZIONE DELL'INGRESSO SPOMPA
                M_ING_SPOMPA = 137,      // ex dimensione teorica dello zero - ORA COMPENSAZIONE DELL'INGRESSO TPOMPA

                M_FREE8 = 138,   // (priq+i2)/TICKms (right now)
                M_FREE9 = 139,   // (priq+i3)/TICKms (right now)
                M_FREE10 = 140,   // (priq/TICKms) (right now)


                /// <summary>
                /// The suffix block stays consecutive at 141–150, so base-plus-n arithmetic still
                /// works in this layout.
                /// </summary>
                M_CONFIG_SUFFIX = 141,
                M_CONFIG_SUFFIX_1 = 142,
                M_CONFIG_SUFFIX_2 = 143,
                M_CONFIG_SUFFIX_3 = 144,
                M_CONFIG_SUFFIX_4 = 145,
                M_CONFIG_SUFFIX_5 = 146,
                M_CONFIG_SUFFIX_6 = 147,
                M_CONFIG_SUFFIX_7 = 148,
                M_CONFIG_SUFFIX_8 = 149,
                M_CONFIG_SUFFIX_9 = 150,
            };
        /// <summary>
        /// After C_OFF come four blocks with the same red, orange, green, blue order: 1–4, 5–8,
        /// 9–12 and 13–16. The block is (value − 1) / 4 and the colour is (value − 1) % 4;
        /// C_BLINKGREEN is 11, giving block 2, colour 2. C_RESET_CARICO, at 17, falls outside that
        /// pattern.
        /// </summary>
        public enum t_cmd {       // stato spie keypad
			C_OFF = 0,
			C_RED, C_ORANGE, C_GREEN, C_BLUE,
            C_3RED, C_3ORANGE, C_3GREEN, C_3BLUE,
			C_BLINKRED, C_BLINKORANGE, C_BLINKGREEN, C_BLINKBLUE,
			C_ROTRED, C_ROTORANGE, C_ROTGREEN, C_ROTBLUE,
			C_RESET_CARICO,
		};
        /// <summary>
        /// Real codes run 0–28 and ERR_MAX is 29, one past the last. The three lower-case aliases
        /// come after ERR_MAX, so they don't shift it. They share values 1, 5 and 11, so
        /// Enum.ToString on those values may give either name.
        /// </summary>
        public enum e_errors {
			ERR_NONE = 0,
			ERR_CONFIG, ERR_EMERGENCY, ERR_BOARD, 
			ERR_MESSAGEDMA, ERR_LINNETWORK, ERR_BOARD_EXT, ERR_FREE7, ERR_FREE8, ERR_FREE9, ERR_FREE10,
			ERR_FAULT, ERR_LIMITRUN, ERR_LIMITDRV, ERR_LIMITPOS, ERR_LIMITTOL, ERR_STARTCMD,
			ERR_TESTA_ALTA_1, ERR_TESTA_ALTA_2, ERR_BARRIERE, ERR_TERMICO, ERR_ARIA, ERR_FUNGO, ERR_AUX, ERR_PRELIEVO_BASSO,
			ERR_TASTATORE, ERR_INVERTER, ERR_TERMICO2, ERR_SPEED_MAND, 
			ERR_MAX,
			error_bad_config = ERR_CONFIG, error_network_status = ERR_LINNETWORK, error_card_generic = ERR_FAULT };
        /// <summary>
        /// No member is 0, so an unset variable of this type has no name. ERRCONFIG_MAX is 4.
        /// </summary>
        public enum e_errors_config {
			ERRCONFIG_GEN = 1,
			ERRCONFIG_USR, ERRCONFIG_PLC, 
			ERRCONFIG_MAX };
        /// <summary>
        /// USB is 1 and ETH is 2 here, but e_communication_errors_lin has ETH 1 and USB 2, so a
        /// numeric cast between the two swaps those transports.
        /// </summary>
        public enum e_errors_network {
			ERRNETWORK_USB = 1,
			ERRNETWORK_ETH, ERRNETWORK_CAN, ERRNETWORK_485_1, ERRNETWORK_485_2, ERRNETWORK_232, 
			ERRNETWORK_MAX };
        public enum e_errors_lin {			// VERSIONE NON INSTALLATA CABINET (TRU_FAULT)
			LIN_ERR_NONE = 0,
			LIN_ERR_CONFIG, LIN_ERR_MASTER, LIN_ERR_SLAVE, LIN_ERR_FRAME, LIN_ERR_DMA, LIN_ERR_COMMUNICATION, 
			LIN_ERR_EMERGENCY,
			/// <summary>
			/// Numbering jumps from 7 to 10, leaving 8 and 9 unnamed. The aliases reuse 10 and 16.
			/// LIN_ERR_MAX is fixed at 100 rather than following LIN_ERR_PESO at 20, so it is not a
			/// count of codes.
			/// </summary>
			LIN_ERR_FAULT = 10, LIN_ERR_LIMIT_MIN, LIN_ERR_LIMIT_MAX, LIN_ERR_LIMIT_DRV, LIN_ERR_LIMIT_INS, LIN_ERR_LIMIT_TOL, 
			LIN_ERR_MOTION_CMD, LIN_ERR_CALIBRA, LIN_ERR_TASTA, LIN_FREE19, LIN_ERR_PESO,
			error_lin_driver = LIN_ERR_FAULT, error_lin_programmingprogram = LIN_ERR_MOTION_CMD,
			LIN_ERR_MAX = 100 };
        public enum e_communication_errors_lin {
			ERR_COMMUNICATION_NONE = 0,
			ERR_COMMUNICATION_ETH, ERR_COMMUNICATION_USB, ERR_COMMUNICATION_CAN, ERR_COMMUNICATION_485, ERR_COMMUNICATION_232,
			ERR_COMMUNICATION_MAX };
        public enum e_motion_errors_lin {
			SB_MOTION_ERR_NONE = 0,
			SB_MOTION_ERR_ZERO_POS, SB_MOTION_ERR_ZERO_VEL, SB_MOTION_ERR_ZERO_ACC, SB_MOTION_ERR_ZERO_DEC, SB_MOTION_ERR_ZERO_JRK,
			SB_MOTION_ERR_FUORI_LIMITI,
			/// <summary>
			/// The buffer codes restart at 50, so 7–49 are unnamed and SB_MOTION_ERR_MAX is 52.
			/// </summary>
			SB_MOTION_ERR_BUFFER_OVF = 50, SB_MOTION_ERR_BUFFER_ADD,
			SB_MOTION_ERR_MAX };
        public enum e_fault_errors {			// FAULT INSTALLATI (VERSIONE CABINET)
			ERR_FAULT_NONE = 0,
			ERR_FAULT_DRIVER, ERR_FAULT_ENCODER, 
			ERR_FAULT_MAX };
        /// <summary>
        /// The values are explicit from 0 to 17. Value 0 is ERR_Power_VM, so a default instance
        /// reads as that fault, not as none. ERR_MAX here is 18, while e_errors.ERR_MAX is 29, so
        /// the name must always be qualified with its enum.
        /// </summary>
        public enum e_errors_DriverFaults {
			ERR_Power_VM = 0,
			ERR_Power_VM_correctly =   1,
			ERR_Communication_SPI =    2,
			ERR_Undervoltage_lockout = 3,
			ERR_Charge_pump_Undervoltage = 4,
			ERR_Overcurrent_low_side_bridge_BOUT2 = 5,
			ERR_Overcurrent_high_side_bridge_BOUT2 = 6,
			ERR_Overcurrent_low_side_bridge_BOUT1 =  7,
			ERR_Overcurrent_high_side_bridge_BOUT1 = 8,
			ERR_Overcurrent_low_side_bridge_AOUT2 =  9,
			ERR_Overcurrent_high_side_bridge_AOUT2 = 10,
			ERR_Overcurrent_low_side_bridge_AOUT1 = 11,
			ERR_Overcurrent_high_side_bridge_AOUT1 = 12,
			ERR_Motor_stalled =       13,
			ERR_Overtemperature_warning = 14,
			ERR_Overtemperature_shutdown = 15,
			ERR_Open_load_BOUT =      16,
			ERR_Open_load_AOUT =      17, 
			ERR_MAX };
        /// <summary>
        /// As in e_tasta_errors, the NONE member is 0 and MAX is one past the last code: 6 here, 7
        /// there.
        /// </summary>
        public enum e_calibra_errors {			// TOM (TOM_CALIBRA)
			ERRCALIBRA_NONE = 0, 
			ERRCALIBRA_SETUP, ERRCALIBRA_START, ERRCALIBRA_CNTINP, ERRCALIBRA_CNTOUT, ERRCALIBRA_SIGNAL,
			ERRCALIBRA_MAX };
        public enum e_tasta_errors {			// TOM (TOM_TASTA)
			ERRTASTA_NONE = 0, 
			ERRTASTA_SETUP, ERRTASTA_START, ERRTASTA_SET, ERRTASTA_RESET, ERRTASTA_SIGNAL, ERRTASTA_RUN,
			ERRTASTA_MAX };

        #endregion enum

        #region DELEGATE for Dll function

        /// <summary>
        /// With Cdecl the caller removes the arguments, so each declared size must match the native
        /// signature exactly: short is 16 bits and uint is 32. bActive is sent as one byte, while
        /// the unattributed bool return uses the default 4-byte BOOL marshalling. CharSet has no
        /// effect, as no strings are passed.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
		public delegate bool Tastatura_SetDelegate(IntPtr handler, short Id, [MarshalAs(UnmanagedType.U1)] bool bActive, uint nTab);
		[UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
		public delegate short TrajBufferCountDelegate(IntPtr handler);
		[UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
		public delegate short TrajBufferFreeDelegate(IntPtr handler);
		[UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        public delegate short TrajBufferMaxDelegate(IntPtr handler);
		[UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
		public delegate uint TrajGetEntityDelegate(IntPtr handler);
		[UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
		public delegate bool TrajSetCycleInterruptDelegate(IntPtr handler, uint cycle, IntPtr parm);
		[UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        public delegate bool TrajSetCyclePollingDelegate(IntPtr handler, uint cycle, IntPtr parm);
		/// <summary>
		/// op goes out as a single byte because of U1, and the call returns nothing to check.
		/// </summary>
		[UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        public delegate void TrajStartDelayDelegate(IntPtr handler, [MarshalAs(UnmanagedType.U1)] bool op);

        #endregion DELEGATE for Dll function
    }
}
