// Stand-in for the AForge.NET core types (AForge.dll), which NuGet does not serve here.
// Only the members that 018_OCLibrary (OCBitmapParser) calls: IntPoint, DoublePoint, IntRange.
namespace AForge
{
    /// <summary>Integer point (pixel coordinates).</summary>
    public struct IntPoint
    {
        public int X;
        public int Y;

        public IntPoint(int x, int y)
        {
            X = x;
            Y = y;
        }

        public override string ToString() { return X + ", " + Y; }
    }

    /// <summary>Point with double coordinates.</summary>
    public struct DoublePoint
    {
        public double X;
        public double Y;

        public DoublePoint(double x, double y)
        {
            X = x;
            Y = y;
        }

        public override string ToString() { return X + ", " + Y; }
    }

    /// <summary>Closed range of integers [Min, Max].</summary>
    public struct IntRange
    {
        public int Min;
        public int Max;

        public IntRange(int min, int max)
        {
            Min = min;
            Max = max;
        }

        public bool IsInside(int x) { return x >= Min && x <= Max; }
    }
}
