/*
 * Binds exported functions of a native plugin library, either Plugin_IP.dll or Plugin_ISO.dll, to
 * static delegate fields of beldenoISOClass, and then prepares the main board handle h1 and the
 * expansion handle h_exp from setup and parameter files. DataForm stops the board scan with
 * SetWork and writes the files if they are absent. It then pushes them to the board with
 * FormSetupParam, parses axis limits, encoder data and interpolator settings into shared static
 * fields, restarts the scan and enables the axes that the board type and machine flags call for.
 * DataFormExp does the file step and one axis enable for the expansion board. AllarmiCodifica
 * polls error codes from h1 and formats them as indented text lines, and SetOffsetAxis forwards an
 * axis offset through a bound delegate.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using System.Windows.Forms;
using System.Runtime.InteropServices;

using LogMessage;

using Ionic.Zip;


namespace dorvoNix
{
    public partial class beldenoISOClass
    {

        #region "Funzioni interne per caricamento plugin e associazione delegate."

        //**************************************************
        // FUNZIONE per il caricamento della DLL ed il puntamento delle funzioni.
        //
        private static IntPtr LoadPluginIPDLL(string pathDll)
        {
            // Loads Plugin_IP.dll and rebinds every delegate field it exports. The handle stays
            // IntPtr.Zero if the load call itself throws, and that value is what the caller
            // receives.
            IntPtr hLibrary = IntPtr.Zero;

            try
            {
                // pathDll is joined directly to the file name, so it must already end with a
                // directory separator, or be empty to use the normal Windows DLL search.
                hLibrary = LoadLibrary(pathDll + "Plugin_IP.dll");

                // If an export is absent, GetProcAddress yields a null pointer and
                // GetDelegateForFunctionPointer throws. Binding then stops at that export, fields
                // further down keep whatever value they held before, and the catch below reports
                // the error.
                GetPLCBit = (GetPLCBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetPLCBit"), typeof(GetPLCBitDelegate));

                SetPLCBit = (SetPLCBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetPLCBit"), typeof(SetPLCBitDelegate));

                ResetPLCBit = (ResetPLCBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "ResetPLCBit"), typeof(ResetPLCBitDelegate));

                ResetUserMemory = (ResetUserMemoryDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "ResetUserMemory"), typeof(ResetUserMemoryDelegate));                

                ClearPLCMem = (ClearPLCMemDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "ClearPLCMem"), typeof(ClearPLCMemDelegate));


                SetOverrideScale = (SetOverrideScaleDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetOverrideScale"), typeof(SetOverrideScaleDelegate));

                GetOverrideScale = (GetOverrideScaleDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetOverrideScale"), typeof(GetOverrideScaleDelegate));

                SetAxisPhy = (SetAxisPhyDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetAxisPhy"), typeof(SetAxisPhyDelegate));

                SetAxisInt = (SetAxisIntDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetAxisInt"), typeof(SetAxisIntDelegate));

                SetAxisOffset = (SetAxisOffsetDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetAxisOffset"), typeof(SetAxisOffsetDelegate));

                GetAxisOffset = (GetAxisOffsetDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetAxisOffset"), typeof(GetAxisOffsetDelegate));

                ResetUserMemory = (ResetUserMemoryDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "ResetUserMemory"), typeof(ResetUserMemoryDelegate));

                // In this library the memory and bit accessors are exported as SetPLCMem,
                // GetPLCBit and so on, while Plugin_ISO.dll exports PLCSetMem, PLCGetBit and so
                // on. The same delegate fields serve both, so callers need not know which library
                // is loaded. Here PLCGetBit and GetPLCBit reach the same native export.
                PLCSetMem = (PLCSetMemDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetPLCMem"), typeof(PLCSetMemDelegate));

                PLCGetMem = (PLCGetMemDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetPLCMem"), typeof(PLCGetMemDelegate));

                PLCGetBit = (PLCGetBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetPLCBit"), typeof(PLCGetBitDelegate));

                PLCSetBit = (PLCSetBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetPLCBit"), typeof(PLCSetBitDelegate));

                PLCResetBit = (PLCResetBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "ResetPLCBit"), typeof(PLCResetBitDelegate));

                PLCNotBit = (PLCNotBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "NotPLCBit"), typeof(PLCNotBitDelegate));

                GetFeed = (GetFeedDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetFeed"), typeof(GetFeedDelegate));


                SetInputEmergencyMask = (SetInputEmergencyMaskDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetInputEmergencyMask"), typeof(SetInputEmergencyMaskDelegate));

                GetEmergencyLatch = (GetEmergencyLatchDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetEmergencyLatch"), typeof(GetEmergencyLatchDelegate));

                SetEmergencyLatch = (SetEmergencyLatchDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetEmergencyLatch"), typeof(SetEmergencyLatchDelegate));


                SetACalibrationStop = (SetACalibrationStopDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetACalibrationStop"), typeof(SetACalibrationStopDelegate));

                SetACalibrationTimeImpegno = (SetACalibrationTimeImpegnoDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetACalibrationTimeImpegno"), typeof(SetACalibrationTimeImpegnoDelegate));

                SetACalibrationTimeRilascio = (SetACalibrationTimeRilascioDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetACalibrationTimeRilascio"), typeof(SetACalibrationTimeRilascioDelegate));


                ResetError = (ResetErrorDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "ResetError"), typeof(ResetErrorDelegate));

                SetTastTab = (SetTastTabDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetTastTab"), typeof(SetTastTabDelegate));

                GetTastTab = (GetTastTabDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetTastTab"), typeof(GetTastTabDelegate));

                GetProbeZero = (GetProbeZeroDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetProbeZero"), typeof(GetProbeZeroDelegate));

                GetProbeZeroSync = (GetProbeZeroSyncDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetProbeZeroSync"), typeof(GetProbeZeroSyncDelegate));

                Tastatura_Set = (Tastatura_SetDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "Tastatura_Set"), typeof(Tastatura_SetDelegate));

                Tastatura_GetPos = (Tastatura_GetPosDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "Tastatura_GetPos"), typeof(Tastatura_GetPosDelegate));

                GetProbeSync = (GetProbeSyncDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetProbeSync"), typeof(GetProbeSyncDelegate));

                GetProbe = (GetProbeDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetProbe"), typeof(GetProbeDelegate));

            }
            catch (Exception Ex)
            {

                // A failure is only shown to the user. The caller still receives the handle, which
                // may be valid with only part of the delegates bound.
                MessageBox.Show("LoadDll:" + Ex.Message);
            }


            return hLibrary;

        }

        /// <summary>
        /// Loads Plugin_ISO.dll and binds only the delegates it exports. Fields that only the IP
        /// loader binds are left untouched, such as emergency, calibration, ResetError, Tastatura,
        /// GetProbeZeroSync, ClearPLCMem and the plain GetPLCBit/SetPLCBit/ResetPLCBit. Their
        /// values stay whatever was there before.
        /// </summary>
        private static IntPtr LoadPluginISODLL(string pathDll)
        {
            IntPtr hLibrary = IntPtr.Zero;

            try
            {
                hLibrary = LoadLibrary(pathDll + "Plugin_ISO.dll");


                ResetUserMemory = (ResetUserMemoryDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "ResetUserMemory"), typeof(ResetUserMemoryDelegate));


                SetOverrideScale = (SetOverrideScaleDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetOverrideScale"), typeof(SetOverrideScaleDelegate));

                GetOverrideScale = (GetOverrideScaleDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetOverrideScale"), typeof(GetOverrideScaleDelegate));

                SetAxisPhy = (SetAxisPhyDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetAxisPhy"), typeof(SetAxisPhyDelegate));

                SetAxisInt = (SetAxisIntDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetAxisInt"), typeof(SetAxisIntDelegate));

                SetAxisOffset = (SetAxisOffsetDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetAxisOffset"), typeof(SetAxisOffsetDelegate));

                GetAxisOffset = (GetAxisOffsetDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetAxisOffset"), typeof(GetAxisOffsetDelegate));

                ResetUserMemory = (ResetUserMemoryDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "ResetUserMemory"), typeof(ResetUserMemoryDelegate));


                // ResetPLCMemory is bound only from this library.
                ResetPLCMemory = (ResetPLCMemoryDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "ResetPLCMemory"), typeof(ResetPLCMemoryDelegate));

                // The PLC memory and bit delegates are looked up under the verb-after-PLC export
                // names used by this library.
                PLCSetMem = (PLCSetMemDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "PLCSetMem"), typeof(PLCSetMemDelegate));

                PLCGetMem = (PLCGetMemDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "PLCGetMem"), typeof(PLCGetMemDelegate));

                PLCGetBit = (PLCGetBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "PLCGetBit"), typeof(PLCGetBitDelegate));

                PLCSetBit = (PLCSetBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "PLCSetBit"), typeof(PLCSetBitDelegate));

                PLCResetBit = (PLCResetBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "PLCResetBit"), typeof(PLCResetBitDelegate));

                PLCNotBit = (PLCNotBitDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "PLCNotBit"), typeof(PLCNotBitDelegate));

                GetFeed = (GetFeedDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetFeed"), typeof(GetFeedDelegate));


                SetTastTab = (SetTastTabDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "SetTastTab"), typeof(SetTastTabDelegate));

                GetTastTab = (GetTastTabDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetTastTab"), typeof(GetTastTabDelegate));

                GetProbeZero = (GetProbeZeroDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetProbeZero"), typeof(GetProbeZeroDelegate));

                GetProbeSync = (GetProbeSyncDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetProbeSync"), typeof(GetProbeSyncDelegate));

                GetProbe = (GetProbeDelegate)Marshal.GetDelegateForFunctionPointer(
                    GetProcAddress(hLibrary, "GetProbe"), typeof(GetProbeDelegate));

            }
            catch (Exception Ex)
            {

                // As in the IP loader, an error here leaves the remaining delegates unbound but
                // still returns the handle.
                MessageBox.Show("LoadDll:" + Ex.Message);
            }


            return hLibrary;

        }

        /// <summary>
        /// Frees a module handle returned by either loader. Delegates bound from that module point
        /// into its code, so they must not be called once it is freed.
        /// </summary>
        private static void unLoadDLL(IntPtr _module)
        {
            FreeLibrary(_module);
        }

        #endregion

        /// <summary>
        /// Configures the main board; nothing happens when h1 is IntPtr.Zero. There is no try
        /// block, so a missing or malformed value makes a Parse call throw out of the method before
        /// SetWork(h1, true). That leaves the scan loop stopped and the later axis enables undone.
        /// </summary>
        public static void DataForm()
        {

            if (h1 != IntPtr.Zero)
            {
                //Mi assicuro che non veda assi abilitati
                SetWork(h1, false);


                // Creates the setup file through the board handle only when it is absent, so an
                // existing file is never overwritten.
                if (!File.Exists(cfgFile))
                    SaveSetupFile(h1, cfgFile);

                // Same for the parameter file; both files must exist before FormSetupParam reads
                // them.
                if (!File.Exists(parFile))
                    SaveParamFile(h1, parFile);

                //Funzione delle DLL per aggiornamento dei valori caricati da XML.
                FormSetupParam(h1, IntPtr.Zero, cfgFile, parFile, false, false);


                // PRECISION comes from the configuration reader rather than the parameter one. It
                // is an integer, so it is parsed without the separator swap.
                PRECISION = UInt16.Parse(pINI_CONFIG.ReadKey("GENERALI", "Decimals"));

                // Each real value from the parameter file has every nDecIn replaced with nDecOut
                // before Double.Parse. This lets a file written with one decimal separator parse
                // under a current culture that expects the other.
                Vmax[ASSEX] = Double.Parse(pINI_PARAM.ReadKey("PARAM A1", "VMax").Replace(nDecIn, nDecOut));
                Vmax[ASSEY] = Double.Parse(pINI_PARAM.ReadKey("PARAM A2", "VMax").Replace(nDecIn, nDecOut));
                Vmax[ASSEZ] = Double.Parse(pINI_PARAM.ReadKey("PARAM A3", "VMax").Replace(nDecIn, nDecOut));
                Vmax[ASSEW] = Double.Parse(pINI_PARAM.ReadKey("PARAM A4", "VMax").Replace(nDecIn, nDecOut));


                // The four extra axes are read only on the extended IP board. Their section name
                // is built from the axis constant plus one, so an axis constant of 4 reads section
                // PARAM A5.
                if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                {
                    Vmax[ASSEV] = Double.Parse(pINI_PARAM.ReadKey("PARAM A" + (ASSEV + 1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                    Vmax[ASSEU] = Double.Parse(pINI_PARAM.ReadKey("PARAM A" + (ASSEU + 1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                    Vmax[ASSEC] = Double.Parse(pINI_PARAM.ReadKey("PARAM A" + (ASSEC + 1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                    Vmax[ASSEB] = Double.Parse(pINI_PARAM.ReadKey("PARAM A" + (ASSEB + 1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                }

                // QZero, QMin and Qmax are loaded for the four base axes only, even on the
                // extended board.
                Qzero[ASSEX] = Double.Parse(pINI_PARAM.ReadKey("PARAM A1", "QZero").Replace(nDecIn, nDecOut));
                Qzero[ASSEY] = Double.Parse(pINI_PARAM.ReadKey("PARAM A2", "QZero").Replace(nDecIn, nDecOut));
                Qzero[ASSEZ] = Double.Parse(pINI_PARAM.ReadKey("PARAM A3", "QZero").Replace(nDecIn, nDecOut));
                Qzero[ASSEW] = Double.Parse(pINI_PARAM.ReadKey("PARAM A4", "QZero").Replace(nDecIn, nDecOut));

                Qmin[ASSEX] = Double.Parse(pINI_PARAM.ReadKey("PARAM A1", "QMin").Replace(nDecIn, nDecOut));
                Qmin[ASSEY] = Double.Parse(pINI_PARAM.ReadKey("PARAM A2", "QMin").Replace(nDecIn, nDecOut));
                Qmin[ASSEZ] = Double.Parse(pINI_PARAM.ReadKey("PARAM A3", "QMin").Replace(nDecIn, nDecOut));
                Qmin[ASSEW] = Double.Parse(pINI_PARAM.ReadKey("PARAM A4", "QMin").Replace(nDecIn, nDecOut));

                Qmax[ASSEX] = Double.Parse(pINI_PARAM.ReadKey("PARAM A1", "Qmax").Replace(nDecIn, nDecOut));
                Qmax[ASSEY] = Double.Parse(pINI_PARAM.ReadKey("PARAM A2", "Qmax").Replace(nDecIn, nDecOut));
                Qmax[ASSEZ] = Double.Parse(pINI_PARAM.ReadKey("PARAM A3", "Qmax").Replace(nDecIn, nDecOut));
                Qmax[ASSEW] = Double.Parse(pINI_PARAM.ReadKey("PARAM A4", "Qmax").Replace(nDecIn, nDecOut));

                // The KP and VMax values are parsed with the same separator swap as the values
                // above.
                Kpx = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "KP").Replace(nDecIn, nDecOut));
                Kpy = float.Parse(pINI_PARAM.ReadKey("PARAM A2", "KP").Replace(nDecIn, nDecOut));

                // Only slot 0 of the override ADC range is loaded, and these integer values still
                // go through the separator swap.
                OvrAdcMin[0] = UInt16.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMin0").Replace(nDecIn, nDecOut));
                OvrAdcMax[0] = UInt16.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMax0").Replace(nDecIn, nDecOut));

                // The upper bound is the larger of ASSEC and ASSEB plus one, so the loop covers
                // every axis index from ASSEX through the higher of the two. For example, with
                // ASSEC 6 and ASSEB 7 the bound is 8 and the last index read is 7. Unlike the
                // extra Vmax block, this runs on every board type, so the parameter file must hold
                // each of these sections.
                for (int i = (int)ASSEX; i < ((int)ASSEC > (int)ASSEB ? (int)ASSEC : (int)ASSEB) + 1; i++)
                {
                    // Encoder is parsed as an unsigned integer without the separator swap, while
                    // Sviluppo is a real number and gets the swap.
                    Enc_imp[i] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A" + (i + 1).ToString(), "Encoder"));
                    Enc_mm[i] = Double.Parse(pINI_PARAM.ReadKey("PARAM A" + (i + 1).ToString(), "Sviluppo").Replace(nDecIn, nDecOut));
                }

                // lastVel is shared state. It is reset here and pushed into the interpolator
                // before the accelerations are set.
                lastVel = 0;
                // XYacc and XYdec are both taken from the section of axis 1.
                XYacc = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc").Replace(nDecIn, nDecOut));
                XYdec = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Dec").Replace(nDecIn, nDecOut));

                InterIso.BIARC_SetVeloc(lastVel);

                // The second argument is the interpolator slot, 0 to 2, fed from sections PARAM A1
                // to PARAM A3; no acceleration is passed here for a fourth axis.
                InterIso.BIARC_SetAccel(Double.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc").Replace(nDecIn, nDecOut)), 0);
                InterIso.BIARC_SetAccel(Double.Parse(pINI_PARAM.ReadKey("PARAM A2", "Acc").Replace(nDecIn, nDecOut)), 1);
                InterIso.BIARC_SetAccel(Double.Parse(pINI_PARAM.ReadKey("PARAM A3", "Acc").Replace(nDecIn, nDecOut)), 2);

                // The tangent angle limit comes from the general section and is passed to the
                // interpolator as a single value.
                InterIso.BIARC_SetAngle(Double.Parse(pINI_PARAM.ReadKey("GENERALI", "AngoloTangMax").Replace(nDecIn, nDecOut)));

                // Builds a standard numeric format string from PRECISION. For PRECISION 3 the
                // result is "F3", which formats 1.23456 as 1.235 using the culture's decimal
                // separator.
                fDEC = "F" + PRECISION.ToString("0");

                //MEMO: SIAMO ALLA FINE DEL CARICAMENTO, ATTIVIAMO LOOP DI SCANSIONE SEGNALI
                SetWork(h1, true);


                //Abilitazioni assi (TEORICAMENTE SE CARICAMENTO CORRETTO SONO GIà abilitati..
                if (!GetAEnable(h1, ASSEX))
                    SetAEnable(h1, ASSEX, true);

                // As for X, each base axis is enabled only when GetAEnable reports it disabled.
                // These calls and all the enables below happen with the scan loop already running.
                if (!GetAEnable(h1, ASSEY))
                    SetAEnable(h1, ASSEY, true);

                if (!GetAEnable(h1, ASSEZ))
                    SetAEnable(h1, ASSEZ, true);

                if (!GetAEnable(h1, ASSEW))
                    SetAEnable(h1, ASSEW, true);

                // With fSistema, axis C is enabled through a different handle depending on the
                // board. On the T1110 it is enabled through the expansion handle h_exp, which
                // DataFormExp also enables, while on the extended IP board it is enabled through
                // h1.
                if (fSistema)
                {
                    if (board == TBoardType.BOARDTYPE_T1110)      //Se IP ESTESO (T1100) già abilitato default nella scheda!
                    {
                        if (!GetAEnable(h_exp, ASSEC))
                            SetAEnable(h_exp, ASSEC, true);
                    }
                    else if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                    {
                        if (!GetAEnable(h1, ASSEC))
                            SetAEnable(h1, ASSEC, true);

                        // X and Y pass 1 as the second value after the axis, while Z, W and C pass
                        // 0; the other values are the same for every axis.
                        SetACalibrationParam(h1, ASSEX, 0, 1, -1, 0);
                        SetACalibrationParam(h1, ASSEY, 0, 1, -1, 0);
                        SetACalibrationParam(h1, ASSEZ, 0, 0, -1, 0);
                        SetACalibrationParam(h1, ASSEW, 0, 0, -1, 0);
                        SetACalibrationParam(h1, ASSEC, 0, 0, -1, 0);


                        // The calibration state of the four base axes is cleared only on this
                        // board and only with fSistemaHiwin; axis C is not included.
                        if (fSistemaHiwin == true)
                        {
                            DEBUG_SetCalibrationState(h1, ASSEX, false);
                            DEBUG_SetCalibrationState(h1, ASSEY, false);
                            DEBUG_SetCalibrationState(h1, ASSEZ, false);
                            DEBUG_SetCalibrationState(h1, ASSEW, false);
                        }
                    }
                }
                if (fFresa)  //MEMO: fFresa già impostato da UPDATE_BIT..
                {
                    // When fSistema and fFresa are both set on this board, the X to W calibration
                    // calls run twice with identical values. U and V receive the same settings as
                    // Z and W.
                    if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                    {
                        if (!GetAEnable(h1, ASSEU))
                            SetAEnable(h1, ASSEU, true);

                        if (!GetAEnable(h1, ASSEV))
                            SetAEnable(h1, ASSEV, true);

                        //Disabilito volutamente i contatti Vmax per asse 4 e 5 che avrebbe messo IN EMERGENZA la console!
                        SetACalibrationParam(h1, ASSEX, 0, 1, -1, 0);
                        SetACalibrationParam(h1, ASSEY, 0, 1, -1, 0);
                        SetACalibrationParam(h1, ASSEZ, 0, 0, -1, 0);
                        SetACalibrationParam(h1, ASSEW, 0, 0, -1, 0);

                        SetACalibrationParam(h1, ASSEU, 0, 0, -1, 0);
                        SetACalibrationParam(h1, ASSEV, 0, 0, -1, 0);
                    }
                }

                //IP ESTESO
                if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                {
                    // Lookahead and the B axis are handled only when the sub-board is not the old
                    // variant. Lookahead is turned on only when fEnableLookahead equals exactly 1,
                    // and any other value turns it off.
                    if (!(_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD))
                    {
                        SetLookahead(fEnableLookahead == 1);

                        // Axis B is enabled only with fCoil, and only if GetAEnable reports it
                        // disabled.
                        if (fCoil)
                        {
                            if (!GetAEnable(h1, ASSEB))
                                SetAEnable(h1, ASSEB, true);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs the same file step for the expansion board; nothing happens when h_exp is
        /// IntPtr.Zero. It shares cfgFile and parFile with DataForm, so whichever of the two runs
        /// first while a file is missing creates it through its own handle, and the other then only
        /// reads it. Unlike DataForm it makes no SetWork calls and parses no values.
        /// </summary>
        public static void DataFormExp()
        {
            if (h_exp != IntPtr.Zero)
            {
                //MEMO: spindle viene impostato da GETVFOREALLOOP periodicamente (x hardware old)
                if (!File.Exists(cfgFile))
                    SaveSetupFile(h_exp, cfgFile);

                if (!File.Exists(parFile))
                    SaveParamFile(h_exp, parFile);

                //Funzione delle DLL per aggiornamento dei valori caricati da XML.
                FormSetupParam(h_exp, IntPtr.Zero, cfgFile, parFile, false, false);



                // Only axis C is enabled on the expansion board, and only if it is not already
                // enabled.
                if (!GetAEnable(h_exp, ASSEC))
                    SetAEnable(h_exp, ASSEC, true);
            }
        }

        /// <summary>
        /// Builds up to 50 display lines for the active alarms: a header per alarm source, followed
        /// by tab-indented detail lines. Unused slots stay as empty strings. The method is unsafe
        /// because the emergency latch query takes the address of a local bool.
        /// </summary>
        public unsafe string[] AllarmiCodifica()
        {
            string[] almStr = new string[50];
            string str = string.Empty;

            // j is the next free slot, shared across all sources. A 51st line would raise
            // IndexOutOfRangeException.
            short j = 0;

            for (int i = 0; i < 50; i++)
                almStr[i] = string.Empty;

            int[] param = new int[3];
            // Sources are polled in order: the central unit first as k = -1, then axes 0 to 6.
            for (short k = -1; k < 7; k++)
            {
                // GetErrorCodes returns the alarm code for source k, where 0 means no alarm, and
                // receives the same three-element param buffer on every pass.
                int alm = GetErrorCodes(h1, k, param);

                if (k < 0)
                {
                    if (alm != 0)
                    {
                        str = "Centrale : ";
                        almStr[j++] = str;

                        switch (alm)
                        {
                            case 1:
                                // param[0] is a 1-based index into AlmStrConfig, so a value of 1
                                // picks its first entry.
                                str = "\t" + AlmStrCentrale[alm] + AlmStrConfig[param[0] - 1];
                                break;
                            case 2:  //Input out of mask
                                str = "\t" + AlmStrCentrale[alm];
                                almStr[j++] = str;
                                str = "\t\t";
                                // Checks the 16 input latches and gives each latched input its own
                                // line, prefixed with two tabs.
                                for (int i = 0; i < 16; i++)
                                {
                                    bool bV;
                                    // The && short-circuit means bV is read only when
                                    // GetEmergencyLatch returns true, so a value from a failed
                                    // call is never used.
                                    if (GetEmergencyLatch(h1, (short)i, &bV) == true && bV == true)
                                    {
                                        str += "Ingresso " + i.ToString();
                                        almStr[j++] = str;
                                        str = "\t\t";
                                    }
                                }
                                break;
                            case 3:
                                str = "\t" + AlmStrCentrale[alm] + " n°" + param[0].ToString();
                                break;
                            case 4:
                                str = "\t" + AlmStrCentrale[alm];
                                // param[1] selects the link. A value of 0 means internal DMA, with
                                // param[0] choosing TX (1) or RX (2). A value of 1 or 2 means a
                                // transmit or receive fault on the axis board numbered by
                                // param[0]. Any other value adds no detail.
                                switch (param[1])
                                {
                                    case 0:
                                        switch (param[0])
                                        {
                                            case 1:
                                                str += "Errore interno gestione DMA TX FRAM";
                                                break;
                                            case 2:
                                                str += "Errore interno gestione DMA RX FRAM";
                                                break;
                                        }
                                        break;
                                    case 1:
                                        str += "TX scheda asse n°" + param[0].ToString();
                                        break;
                                    case 2:
                                        str += "RX scheda asse n°" + param[0].ToString();
                                        break;
                                }
                                break;
                            case 5:
                                str = "\t" + AlmStrCentrale[alm];

                                // Channels 1 to 6 each append AlmCanale at param[0] - 1; cases 5
                                // and 6 rebuild the same text from scratch. Any other channel
                                // leaves only the base string.
                                switch (param[0])
                                {
                                    case 1:
                                        str += AlmCanale[param[0] - 1];
                                        break;
                                    case 2:
                                        str += AlmCanale[param[0] - 1];
                                        break;
                                    case 3:
                                        str += AlmCanale[param[0] - 1];
                                        break;
                                    case 4:
                                        str += AlmCanale[param[0] - 1];
                                        break;

                                    case 5:
                                        str = "\t" + AlmStrCentrale[alm] + AlmCanale[param[0] - 1];
                                        break;

                                    case 6:
                                        str = "\t" + AlmStrCentrale[alm] + AlmCanale[param[0] - 1];
                                        break;
                                }
                                break;
                            default:
                                // Any central code other than 1 to 5 lands here without indexing
                                // AlmStrCentrale.
                                str = "\t Generic Error";
                                break;
                        }
                        almStr[j++] = str;
                    }

                }
                else
                {
                    if (alm != 0)
                    {
                        // Axis headers are numbered from 1, so k = 0 prints Asse n°1 and k = 6
                        // prints Asse n°7.
                        str = "Asse n°" + (k + 1).ToString();
                        almStr[j++] = str;

                        // Axis alarms index AlmStrCentrale with their own codes, 11 to 16, so
                        // central and axis messages share one table.
                        switch (alm)
                        {
                            case 11:
                                // param[0] is a 1-based index into AlmFault.
                                str = "\t" + AlmStrCentrale[alm] + AlmFault[param[0] - 1];
                                break;

                            case 12:
                                str = "\t" + AlmStrCentrale[alm];
                                // When read_bit reports bit 3 of param[0] set, the text says
                                // minimo and the index is param[0] - 9; otherwise it says massimo
                                // and the index is param[0] - 1. So a code of 10 in the first
                                // branch picks AlmLimit[1], the same entry a code of 2 picks in
                                // the second.
                                if (read_bit((byte)(param[0]), 3))
                                {
                                    str += "minimo ";
                                    str += " " + AlmLimit[param[0] - 9];
                                }
                                else
                                {
                                    str += "massimo ";
                                    str += " " + AlmLimit[param[0] - 1];
                                }
                                break;

                            case 13:
                            case 14:
                            case 15:
                                str = "\t" + AlmStrCentrale[alm];
                                break;

                            case 16:
                                str = "\t" + AlmStrCentrale[alm];
                                // param[0] values 1 to 3 name the subtype; any other value is
                                // reported as not supported.
                                switch (param[0])
                                {
                                    case 1:
                                        str += "(in tolleranza)";
                                        break;
                                    case 2:
                                        str += "(zero velocità)";
                                        break;
                                    case 3:
                                        str += "(fuori limiti)";
                                        break;
                                    default:
                                        str += "(non supportato)";
                                        break;
                                }
                                break;
                        }
                        almStr[j++] = str;
                    }

                }
            }

            // The whole 50-slot array is returned, so callers see empty strings in the slots after
            // the last alarm line.
            return almStr;
        }

        /// <summary>
        /// Forwards to the SetAxisOffset delegate with the main board handle. One of the plugin
        /// loaders must have bound that delegate, and h1 must be set, before this is called.
        /// </summary>
        public static void SetOffsetAxis(short asse, float value)
        {
            SetAxisOffset(h1, asse, value);
        }

    }
}
