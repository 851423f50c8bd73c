using System;
using System.Collections.Generic;

namespace dorvoNix
{
    /// <summary>
    /// The fields ISOtraslate uses and no piece declares (it was split out of beldenoISOClass and
    /// keeps its own command list, extra-command buffer and axis numbers).
    /// </summary>
    public partial class ISOtraslate
    {
        private static UInt16 ASSEX { get { return beldenoISOClass.ASSEX; } }
        private static UInt16 ASSEY { get { return beldenoISOClass.ASSEY; } }
        private static UInt16 ASSEZ { get { return beldenoISOClass.ASSEZ; } }
        private static UInt16 ASSEW { get { return beldenoISOClass.ASSEW; } }
        private static UInt16 ASSEU { get { return beldenoISOClass.ASSEU; } }
        private static UInt16 ASSEV { get { return beldenoISOClass.ASSEV; } }

        public static List<string> ListCmd = new List<string>();
        public static string[] mCommand = new string[20];
        public static int multicommand = 0;
        public static float[] lastAcc = new float[8];
        public static float fAccXY = 0;
        /// <summary>Lines translated from the ISO program, waiting to be sent in chunks.</summary>
        public static List<string> fileisodst = new List<string>();
        static double dista_old = 0;

        /// <summary>A segment length and how many segments of about that length the program holds.</summary>
        struct ELEMENTO
        {
            public double dd;
            public int nn;
        }

        /// <summary>Orders ELEMENTO by length, shortest first.</summary>
        class sortOnX : IComparer<ELEMENTO>
        {
            public int Compare(ELEMENTO a, ELEMENTO b)
            {
                return a.dd.CompareTo(b.dd);
            }
        }

        static List<ELEMENTO> ListDist = new List<ELEMENTO>();
    }
}
