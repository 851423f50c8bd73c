/*
 * Loads the native library "inDLL.dll" from a caller-supplied folder prefix and binds its exports
 * to delegate fields of beldenoISOClass, which the rest of the class then calls. It resolves each
 * export by name with GetProcAddress and wraps the pointer with
 * Marshal.GetDelegateForFunctionPointer, in one fixed order inside a single try block. Because the
 * method is static, those delegate fields are static, so one call rebinds them for every instance.
 * A failed lookup stops the chain and reports through a message box instead of an exception. The
 * module handle is returned either way.
 */
namespace dorvoNix {
    public partial class beldenoISOClass {
    #region Interop

        /// <summary>
        /// Returns the handle from LoadLibrary, or Zero if the load step itself throws. Callers get
        /// no exception back, because every failure is caught below, and nothing here records how
        /// far binding got. Of the 129 delegate fields it assigns, 128 are in one chain where a
        /// failure stops all later assignments, and GetInitDone has its own guard. Calling this
        /// again reassigns each field in turn, so one field can briefly hold an older binding while
        /// an earlier one already holds the new one.
        /// </summary>
        private static nint LoadInDLL(string pathDll) {
            // Set to Zero before the try so the return after the catch always has a value. If
            // LoadLibrary throws before its result is stored, the caller receives Zero.
            nint moduleHandle = System.IntPtr.Zero;
            // Every binding below shares this one try, so their order matters. If a lookup throws,
            // the fields already assigned in this call keep their new delegates and every later
            // field keeps whatever it held before. For example, if "SetPVT" is not exported, the
            // 34 fields from GetVerDLL through GetWork are bound, while SetPVT and the 93 fields
            // after it in the chain, plus GetInitDone, are not.
            try {
                // pathDll is prefixed exactly as given and no separator is added. So "bin\\" gives
                // "bin\\inDLL.dll" while "bin" gives "bininDLL.dll", and a null pathDll
                // concatenates as nothing, leaving the bare "inDLL.dll". Callers must supply the
                // trailing separator themselves. The handle stored here is what every
                // GetProcAddress call below searches, and it is what the method returns.
                moduleHandle = LoadLibrary(pathDll + "inDLL.dll");
                // Each binding follows one pattern: look up the export by its exact string name,
                // then wrap the raw pointer in a delegate of the named type. The cast is needed
                // because GetDelegateForFunctionPointer returns the base Delegate type. A zero
                // pointer makes that call throw, which ends the chain here. The delegate type
                // alone fixes the argument and return layout used when the field is later invoked.
                // A mismatch with the native export is not detected at this point and only shows
                // up when the delegate is called.
                GetVerDLL = (GetVerDLLDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetVerDLL"), typeof(GetVerDLLDelegate));
                // In every binding, the string passed to GetProcAddress matches the field name.
                // Renaming a field does not rename the export it needs, so the string must stay as
                // the library spells it, or the lookup fails and the chain stops at that field.
                DelComHandler = (DelComHandlerDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "DelComHandler"), typeof(DelComHandlerDelegate));
                CheckComHandler = (CheckComHandlerDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "CheckComHandler"), typeof(CheckComHandlerDelegate));
                GetVerSoft = (GetVerSoftDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetVerSoft"), typeof(GetVerSoftDelegate));
                GetLastErrorCode = (GetLastErrorCodeDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetLastErrorCode"), typeof(GetLastErrorCodeDelegate));
                // SetStats and GetStats are bound as a pair, one after the other. If "SetStats" is
                // missing, GetStats also keeps its old value, because the throw happens before the
                // next assignment runs.
                SetStats = (SetStatsDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetStats"), typeof(SetStatsDelegate));
                GetStats = (GetStatsDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetStats"), typeof(GetStatsDelegate));
                SetBoardBooting = (SetBoardBootingDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetBoardBooting"), typeof(SetBoardBootingDelegate));
                SetBoardResetting = (SetBoardResettingDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetBoardResetting"), typeof(SetBoardResettingDelegate));
                GetBoardVersion = (GetBoardVersionDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetBoardVersion"), typeof(GetBoardVersionDelegate));
                // SetWork is bound here, but its counterpart GetWork comes much later in the
                // chain. A failure anywhere between them leaves SetWork freshly bound while
                // GetWork is not. Code that uses both cannot assume they come from the same load.
                SetWork = (SetWorkDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetWork"), typeof(SetWorkDelegate));
                ForceCom = (ForceComDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ForceCom"), typeof(ForceComDelegate));
                AddComHandler = (AddComHandlerDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "AddComHandler"), typeof(AddComHandlerDelegate));
                SetSetup = (SetSetupDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetSetup"), typeof(SetSetupDelegate));
                GetSetup = (GetSetupDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetSetup"), typeof(GetSetupDelegate));
                // The setup and parameter exports, including their file load and save variants,
                // sit in one contiguous run. A missing name in this run leaves the rest of the
                // run, and everything after it, unbound by this call.
                SetParam = (SetParamDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetParam"), typeof(SetParamDelegate));
                GetParam = (GetParamDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetParam"), typeof(GetParamDelegate));
                LoadSetupFile = (LoadSetupFileDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "LoadSetupFile"), typeof(LoadSetupFileDelegate));
                SaveSetupFile = (SaveSetupFileDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SaveSetupFile"), typeof(SaveSetupFileDelegate));
                LoadParamFile = (LoadParamFileDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "LoadParamFile"), typeof(LoadParamFileDelegate));
                SaveParamFile = (SaveParamFileDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SaveParamFile"), typeof(SaveParamFileDelegate));
                FormSetupParam = (FormSetupParamDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "FormSetupParam"), typeof(FormSetupParamDelegate));
                // SetDataMem, GetDataMem, SetDataUser and GetDataUser follow the same rule as the
                // rest: each pointer is only as valid as the module handle. If the caller frees
                // the module through the returned handle, every delegate bound here points into
                // unloaded code.
                SetDataMem = (SetDataMemDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetDataMem"), typeof(SetDataMemDelegate));
                GetDataMem = (GetDataMemDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetDataMem"), typeof(GetDataMemDelegate));
                SetDataUser = (SetDataUserDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetDataUser"), typeof(SetDataUserDelegate));
                GetDataUser = (GetDataUserDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetDataUser"), typeof(GetDataUserDelegate));
                GetVerSysLib = (GetVerSysLibDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetVerSysLib"), typeof(GetVerSysLibDelegate));
                // GetSerialNumber here and GetBoardSerial a few bindings later are separate
                // exports with separate fields. Each needs its own name in the library, and either
                // one missing stops the chain at that point.
                GetSerialNumber = (GetSerialNumberDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetSerialNumber"), typeof(GetSerialNumberDelegate));
                GetLinkParam = (GetLinkParamDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetLinkParam"), typeof(GetLinkParamDelegate));
                GetEmergency = (GetEmergencyDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetEmergency"), typeof(GetEmergencyDelegate));
                GetEmergencyList = (GetEmergencyListDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetEmergencyList"), typeof(GetEmergencyListDelegate));
                GetEmergencyListSpecial = (GetEmergencyListSpecialDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetEmergencyListSpecial"), typeof(GetEmergencyListSpecialDelegate));
                GetBoardSerial = (GetBoardSerialDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetBoardSerial"), typeof(GetBoardSerialDelegate));
                GetWork = (GetWorkDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetWork"), typeof(GetWorkDelegate));
                // This is the split point used in the worked example above. Reaching this line
                // means the 34 earlier fields in this call were all resolved without a throw.
                SetPVT = (SetPVTDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetPVT"), typeof(SetPVTDelegate));
                SetHwOverride = (SetHwOverrideDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetHwOverride"), typeof(SetHwOverrideDelegate));
                GetHwOverride = (GetHwOverrideDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetHwOverride"), typeof(GetHwOverrideDelegate));
                SetOverrideValue = (SetOverrideValueDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetOverrideValue"), typeof(SetOverrideValueDelegate));
                GetOverrideValue = (GetOverrideValueDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetOverrideValue"), typeof(GetOverrideValueDelegate));
                PauseOverride = (PauseOverrideDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "PauseOverride"), typeof(PauseOverrideDelegate));
                ResumeOverride = (ResumeOverrideDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ResumeOverride"), typeof(ResumeOverrideDelegate));
                // The output exports here and the input exports that follow are grouped by name,
                // but nothing ties their order to any call order. Their position only decides
                // which fields remain unbound when an earlier lookup fails.
                GetOutput = (GetOutputDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetOutput"), typeof(GetOutputDelegate));
                GetOutputByte = (GetOutputByteDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetOutputByte"), typeof(GetOutputByteDelegate));
                SetOutputMask = (SetOutputMaskDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetOutputMask"), typeof(SetOutputMaskDelegate));
                GetOutputMask = (GetOutputMaskDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetOutputMask"), typeof(GetOutputMaskDelegate));
                GetInput = (GetInputDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInput"), typeof(GetInputDelegate));
                SetOutput = (SetOutputDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetOutput"), typeof(SetOutputDelegate));
                // SetDecimals and GetVerKernel sit between the output and input groups. The input
                // group below therefore depends on both of these names resolving first.
                SetDecimals = (SetDecimalsDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetDecimals"), typeof(SetDecimalsDelegate));
                GetVerKernel = (GetVerKernelDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetVerKernel"), typeof(GetVerKernelDelegate));
                GetInputByte = (GetInputByteDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInputByte"), typeof(GetInputByteDelegate));
                SetInputMask = (SetInputMaskDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetInputMask"), typeof(SetInputMaskDelegate));
                GetInputMask = (GetInputMaskDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInputMask"), typeof(GetInputMaskDelegate));
                // From here to GetJog, each binding is again a single unchecked signature cast.
                // The delegate types must agree with the native parameter list, or calls through
                // these fields will corrupt arguments at run time rather than fail here.
                ResetAError = (ResetAErrorDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ResetAError"), typeof(ResetAErrorDelegate));
                SetAEnable = (SetAEnableDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetAEnable"), typeof(SetAEnableDelegate));
                GetAEnable = (GetAEnableDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAEnable"), typeof(GetAEnableDelegate));
                PresetA = (PresetADelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "PresetA"), typeof(PresetADelegate));
                SetACalibration = (SetACalibrationDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetACalibration"), typeof(SetACalibrationDelegate));
                GetACalibration = (GetACalibrationDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetACalibration"), typeof(GetACalibrationDelegate));
                GetACalibrationRunning = (GetACalibrationRunningDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetACalibrationRunning"), typeof(GetACalibrationRunningDelegate));
                SetACalibrationParam = (SetACalibrationParamDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetACalibrationParam"), typeof(SetACalibrationParamDelegate));
                // StartJog, StopJog and GetJog are bound consecutively. A missing "StopJog" would
                // leave StartJog bound by this call and StopJog and GetJog not, so a caller could
                // start with the new library yet fail to stop through it.
                StartJog = (StartJogDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "StartJog"), typeof(StartJogDelegate));
                StopJog = (StopJogDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "StopJog"), typeof(StopJogDelegate));
                GetJog = (GetJogDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetJog"), typeof(GetJogDelegate));
                // StartA, StopA, StopAE and StopAll are resolved in this order. Any of them
                // missing leaves all later exports, including the interpolation and buffer queries
                // below, as they were before this call.
                StartA = (StartADelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "StartA"), typeof(StartADelegate));
                StopA = (StopADelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "StopA"), typeof(StopADelegate));
                StopAE = (StopAEDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "StopAE"), typeof(StopAEDelegate));
                StopAll = (StopAllDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "StopAll"), typeof(StopAllDelegate));
                SuspendInterp = (SuspendInterpDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SuspendInterp"), typeof(SuspendInterpDelegate));
                ResumeInterp = (ResumeInterpDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ResumeInterp"), typeof(ResumeInterpDelegate));
                ResetExecuted = (ResetExecutedDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ResetExecuted"), typeof(ResetExecutedDelegate));
                ResetHold = (ResetHoldDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ResetHold"), typeof(ResetHoldDelegate));
                // The exports from SetIso through AddItemIsoList form one contiguous run.
                // ResetIsoList and AddItemIsoList are not adjacent, so a failure on GetIsoLoading
                // or GetIsoProgress separates them.
                SetIso = (SetIsoDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetIso"), typeof(SetIsoDelegate));
                SetIsoList = (SetIsoListDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetIsoList"), typeof(SetIsoListDelegate));
                ResetIsoList = (ResetIsoListDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ResetIsoList"), typeof(ResetIsoListDelegate));
                GetIsoLoading = (GetIsoLoadingDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetIsoLoading"), typeof(GetIsoLoadingDelegate));
                GetIsoProgress = (GetIsoProgressDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetIsoProgress"), typeof(GetIsoProgressDelegate));
                AddItemIsoList = (AddItemIsoListDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "AddItemIsoList"), typeof(AddItemIsoListDelegate));
                // The per-axis state and value queries start here and run through GetAuxDac. They
                // are ordinary bindings, and the same stop-on-first-failure rule applies.
                GetARunning = (GetARunningDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetARunning"), typeof(GetARunningDelegate));
                GetAInPos = (GetAInPosDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAInPos"), typeof(GetAInPosDelegate));
                GetAInTol = (GetAInTolDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAInTol"), typeof(GetAInTolDelegate));
                GetAPos = (GetAPosDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAPos"), typeof(GetAPosDelegate));
                GetAVel = (GetAVelDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAVel"), typeof(GetAVelDelegate));
                GetAAcc = (GetAAccDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAAcc"), typeof(GetAAccDelegate));
                GetAErr = (GetAErrDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAErr"), typeof(GetAErrDelegate));
                GetAOut = (GetAOutDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAOut"), typeof(GetAOutDelegate));
                GetAdc = (GetAdcDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAdc"), typeof(GetAdcDelegate));
                GetAuxAdc = (GetAuxAdcDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAuxAdc"), typeof(GetAuxAdcDelegate));
                GetAuxDac = (GetAuxDacDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetAuxDac"), typeof(GetAuxDacDelegate));
                // The buffer queries come in three triples, Iso, Prog and Traj, each bound in
                // Count, Max, Free order. A missing name in one triple leaves the rest of that
                // triple and the later triples unbound.
                IsoBufferCount = (IsoBufferCountDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "IsoBufferCount"), typeof(IsoBufferCountDelegate));
                IsoBufferMax = (IsoBufferMaxDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "IsoBufferMax"), typeof(IsoBufferMaxDelegate));
                IsoBufferFree = (IsoBufferFreeDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "IsoBufferFree"), typeof(IsoBufferFreeDelegate));
                ProgBufferCount = (ProgBufferCountDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ProgBufferCount"), typeof(ProgBufferCountDelegate));
                ProgBufferMax = (ProgBufferMaxDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ProgBufferMax"), typeof(ProgBufferMaxDelegate));
                ProgBufferFree = (ProgBufferFreeDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ProgBufferFree"), typeof(ProgBufferFreeDelegate));
                TrajBufferCount = (TrajBufferCountDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "TrajBufferCount"), typeof(TrajBufferCountDelegate));
                TrajBufferMax = (TrajBufferMaxDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "TrajBufferMax"), typeof(TrajBufferMaxDelegate));
                TrajBufferFree = (TrajBufferFreeDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "TrajBufferFree"), typeof(TrajBufferFreeDelegate));
                // The seven GetInterp exports are bound consecutively. Everything from here on
                // needs all 97 earlier lookups in this call to have succeeded.
                GetInterpOn = (GetInterpOnDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInterpOn"), typeof(GetInterpOnDelegate));
                GetInterpRun = (GetInterpRunDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInterpRun"), typeof(GetInterpRunDelegate));
                GetInterpEnd = (GetInterpEndDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInterpEnd"), typeof(GetInterpEndDelegate));
                GetInterpEmpty = (GetInterpEmptyDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInterpEmpty"), typeof(GetInterpEmptyDelegate));
                GetInterpHold = (GetInterpHoldDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInterpHold"), typeof(GetInterpHoldDelegate));
                GetInterpUpDown = (GetInterpUpDownDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInterpUpDown"), typeof(GetInterpUpDownDelegate));
                GetInterpBreakPoint = (GetInterpBreakPointDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInterpBreakPoint"), typeof(GetInterpBreakPointDelegate));
                // The four GetIsoError exports are resolved as a group. Code that reads them
                // together should expect all four to come from the same load only if the chain got
                // past GetIsoErrorIsoLine.
                GetIsoErrorClass = (GetIsoErrorClassDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetIsoErrorClass"), typeof(GetIsoErrorClassDelegate));
                GetIsoErrorCode = (GetIsoErrorCodeDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetIsoErrorCode"), typeof(GetIsoErrorCodeDelegate));
                GetIsoErrorValue = (GetIsoErrorValueDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetIsoErrorValue"), typeof(GetIsoErrorValueDelegate));
                GetIsoErrorIsoLine = (GetIsoErrorIsoLineDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetIsoErrorIsoLine"), typeof(GetIsoErrorIsoLineDelegate));
                // ReadInfo, ReadInfoExtended and ReadInfoAxis are separate exports. The library
                // must provide all three for binding to continue to the conversion helpers.
                ReadInfo = (ReadInfoDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ReadInfo"), typeof(ReadInfoDelegate));
                ReadInfoExtended = (ReadInfoExtendedDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ReadInfoExtended"), typeof(ReadInfoExtendedDelegate));
                ReadInfoAxis = (ReadInfoAxisDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "ReadInfoAxis"), typeof(ReadInfoAxisDelegate));
                // FloatToLong and LongToFloat are bound like every other export. Their delegate
                // types, not anything checked here, decide how values cross the native boundary.
                FloatToLong = (FloatToLongDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "FloatToLong"), typeof(FloatToLongDelegate));
                LongToFloat = (LongToFloatDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "LongToFloat"), typeof(LongToFloatDelegate));
                // TrajStartDelay and TrajGetEntity are the last exports before
                // DEBUG_SetCalibrationState and SelectZW.
                TrajStartDelay = (TrajStartDelayDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "TrajStartDelay"), typeof(TrajStartDelayDelegate));
                TrajGetEntity = (TrajGetEntityDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "TrajGetEntity"), typeof(TrajGetEntityDelegate));
                // This export sits in the main chain with no separate guard. A library that lacks
                // "DEBUG_SetCalibrationState" stops binding here, so SelectZW, GetErrorCodes, the
                // axe exports, the blocked-command pair and GetInitDone all keep their previous
                // values.
                DEBUG_SetCalibrationState = (DEBUG_SetCalibrationStateDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "DEBUG_SetCalibrationState"), typeof(DEBUG_SetCalibrationStateDelegate));

                // SelectZW is reached only after 116 successful bindings. If it is missing, those
                // 116 stay bound and the 12 chained fields after it, plus GetInitDone, are not.
                SelectZW = (SelectZWDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SelectZW"), typeof(SelectZWDelegate));

                // GetErrorCodes is still inside the outer try, so its absence is reported through
                // the message box like any earlier failure.
                GetErrorCodes = (GetErrorCodesDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetErrorCodes"), typeof(GetErrorCodesDelegate));

                // The bindings from here through GetVerMotLib are split over several lines, but
                // each one is the same single expression as the one-line form above. The layout
                // has no effect on lookup or order.
                SetOutputAxe = (SetOutputAxeDelegate)System.Runtime
                    .InteropServices
                    .Marshal
                    .GetDelegateForFunctionPointer(
                        GetProcAddress(moduleHandle, "SetOutputAxe"),
                        typeof(SetOutputAxeDelegate));
                // GetOutputAxe is bound after SetOutputAxe, and their mask counterparts follow. A
                // failure on any of the four output-axe names stops the input-axe bindings as
                // well.
                GetOutputAxe = (GetOutputAxeDelegate)System.Runtime
                    .InteropServices
                    .Marshal
                    .GetDelegateForFunctionPointer(
                        GetProcAddress(moduleHandle, "GetOutputAxe"),
                        typeof(GetOutputAxeDelegate));
                SetOutputAxeMask = (SetOutputAxeMaskDelegate)System.Runtime
                    .InteropServices
                    .Marshal
                    .GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetOutputAxeMask"),
                        typeof(SetOutputAxeMaskDelegate));
                GetOutputAxeMask = (GetOutputAxeMaskDelegate)System.Runtime
                    .InteropServices
                    .Marshal
                    .GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetOutputAxeMask"),
                        typeof(GetOutputAxeMaskDelegate));
                // GetInputAxe, SetInputAxeMask and GetInputAxeMask complete the axe group in this
                // order.
                GetInputAxe = (GetInputAxeDelegate)System.Runtime
                    .InteropServices
                    .Marshal
                    .GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInputAxe"),
                        typeof(GetInputAxeDelegate));
                SetInputAxeMask = (SetInputAxeMaskDelegate)System.Runtime
                    .InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetInputAxeMask"),
                        typeof(SetInputAxeMaskDelegate));
                GetInputAxeMask = (GetInputAxeMaskDelegate)System.Runtime
                    .InteropServices
                    .Marshal
                    .GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInputAxeMask"),
                        typeof(GetInputAxeMaskDelegate));
                // GetVerMotLib is the last export bound in the multi-line style. A missing name
                // here still ends the chain, with the same message box.
                GetVerMotLib = (GetVerMotLibDelegate)System.Runtime
                    .InteropServices
                    .Marshal
                    .GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetVerMotLib"),
                        typeof(GetVerMotLibDelegate));
                // SetBlockedCmd and GetBlockedCmd are the final two fields in the main chain. If
                // "GetBlockedCmd" is missing, 127 fields are bound and GetInitDone is not
                // attempted, because the throw skips the inner try below.
                SetBlockedCmd = (SetBlockedCmdDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "SetBlockedCmd"), typeof(SetBlockedCmdDelegate));
                GetBlockedCmd = (GetBlockedCmdDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetBlockedCmd"), typeof(GetBlockedCmdDelegate));
                // This nested try lets GetInitDone be absent without any effect on the result. It
                // is the last binding, so nothing after it depends on it succeeding.
                try {
                    // If this lookup throws, the empty catch swallows it: no message box, the
                    // outer handler is not reached, and GetInitDone keeps whatever value it had.
                    // Callers must not assume this field is bound just because the method
                    // returned.
                    GetInitDone = (GetInitDoneDelegate)System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(GetProcAddress(moduleHandle, "GetInitDone"), typeof(GetInitDoneDelegate));
                } catch { }
            } catch (System.Exception initderr) {
            // This is reached by the first throw in the main chain, for example when a zero
            // pointer from a missing export is passed to GetDelegateForFunctionPointer. The text
            // shown is "LoadDll:" followed by that exception's message. The box is modal, so the
            // method does not return until it is dismissed. The exception is not rethrown, so
            // execution continues to the return.
            System.Windows.Forms.MessageBox.Show("LoadDll:" + initderr.Message); }
            // After a binding failure this returns the nonzero handle that was already stored, not
            // Zero. A nonzero result only shows that the load step succeeded, not that every
            // delegate field was bound.
            return moduleHandle;
        }
        #endregion
    }
}
