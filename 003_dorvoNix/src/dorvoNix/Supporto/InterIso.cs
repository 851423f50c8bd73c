// InterIso: the declarations of the BIARC plug-in DLL (PlugIn_BIARC.dll, the native biarc
// smoothing of G1 points; a device-side library, not rebuilt). Signatures from the callers.
using System;
using System.Runtime.InteropServices;

namespace dorvoNix
{
    public unsafe class InterIso
    {
        private const string DLL = "PlugIn_BIARC.dll";

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern void BIARC_Init(double erroreDistanza, double sogliaLungMin, double sogliaG1, int dimVision, int dimBuffer, int decimals);

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl, EntryPoint = "BIARC_DeInit")]
        private static extern void BIARC_DeInitNative();

        /// <summary>Releases the plug-in; where it was never loaded (no DLL) there is nothing to release.</summary>
        public static void BIARC_DeInit()
        {
            try { BIARC_DeInitNative(); }
            catch (DllNotFoundException) { }
        }

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern void BIARC_Reset();

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr BIARC_GetVer();

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern void BIARC_SetAngle(double angle);

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern void BIARC_SetVeloc(double veloc);

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl, EntryPoint = "BIARC_SetAccel")]
        private static extern void BIARC_SetAccelDiv(double accel, int axis, double div);

        public static void BIARC_SetAccel(double accel, int axis) { BIARC_SetAccelDiv(accel, axis, 1); }

        public static void BIARC_SetAccel(double accel, int axis, double div) { BIARC_SetAccelDiv(accel, axis, div); }

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern void BIARC_SetTangenza([MarshalAs(UnmanagedType.I1)] bool on);

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern int BIARC_AddPoint(double x, double y, [MarshalAs(UnmanagedType.I1)] bool flag);

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern int BIARC_EmptyQueue();

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        [return: MarshalAs(UnmanagedType.I1)]
        public static extern bool BIARC_IsEmpty();

        [DllImport(DLL, CallingConvention = CallingConvention.Cdecl)]
        public static extern int BIARC_GetBiarcString(byte* str1, byte* str2);
    }
}
