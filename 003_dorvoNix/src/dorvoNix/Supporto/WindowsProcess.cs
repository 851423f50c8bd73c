// WindowsProcess: raises or restores the priority of this process while the board is driven.
// Written from its callers (SetHightSpeed, SetHightSpeedBackGround, ResetHightSpeed).
using System;
using System.Diagnostics;

namespace dorvoNix
{
    public static class WindowsProcess
    {
        private static void SetPriority(ProcessPriorityClass p)
        {
            try { Process.GetCurrentProcess().PriorityClass = p; } catch { }
        }

        public static void SetHightSpeed() { SetPriority(ProcessPriorityClass.High); }

        public static void SetHightSpeedBackGround() { SetPriority(ProcessPriorityClass.AboveNormal); }

        public static void ResetHightSpeed() { SetPriority(ProcessPriorityClass.Normal); }
    }
}
