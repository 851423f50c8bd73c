// Stand-in for ClipperLib (the Clipper 6 polygon library), which NuGet does not serve.
// It holds only the members that 021_0WPFLibrary (Varie.OutLine, X022.OutLine), 011_ImageCut and 016_Create call,
// and hands the union and offset work on to Clipper2 (NuGet Clipper2 2.0.0, namespace Clipper2Lib).
using System.Collections.Generic;
using C2 = Clipper2Lib;

namespace ClipperLib
{
    public enum ClipType { ctIntersection, ctUnion, ctDifference, ctXor }
    public enum PolyType { ptSubject, ptClip }
    public enum PolyFillType { pftEvenOdd, pftNonZero, pftPositive, pftNegative }
    public enum JoinType { jtSquare, jtRound, jtMiter }
    public enum EndType { etClosedPolygon, etClosedLine, etOpenButt, etOpenSquare, etOpenRound }

    /// <summary>An integer point (callers scale their coordinates by 10000).</summary>
    public struct IntPoint
    {
        public long X;
        public long Y;

        public IntPoint(long X, long Y)
        {
            this.X = X;
            this.Y = Y;
        }
    }

    internal static class Conv
    {
        internal static C2.Paths64 ToPaths64(List<List<IntPoint>> paths)
        {
            var res = new C2.Paths64(paths.Count);
            foreach (var p in paths)
            {
                var path = new C2.Path64(p.Count);
                foreach (var ip in p) path.Add(new C2.Point64(ip.X, ip.Y));
                res.Add(path);
            }
            return res;
        }

        internal static void ToPaths(C2.Paths64 src, List<List<IntPoint>> dest)
        {
            dest.Clear();
            foreach (var p in src)
            {
                var path = new List<IntPoint>(p.Count);
                foreach (var pt in p) path.Add(new IntPoint(pt.X, pt.Y));
                dest.Add(path);
            }
        }

        internal static C2.FillRule Fill(PolyFillType f)
        {
            switch (f)
            {
                case PolyFillType.pftNonZero: return C2.FillRule.NonZero;
                case PolyFillType.pftPositive: return C2.FillRule.Positive;
                case PolyFillType.pftNegative: return C2.FillRule.Negative;
                default: return C2.FillRule.EvenOdd;
            }
        }
    }

    /// <summary>Boolean operations on closed polygons.</summary>
    public class Clipper
    {
        private readonly C2.Clipper64 engine = new C2.Clipper64();

        /// <summary>
        /// InitOptions is ignored here. In Clipper 6, its flags turn on reverse solution, strictly
        /// simple output and preserved collinear points.
        /// </summary>
        public Clipper(int InitOptions = 0)
        {
        }

        public bool AddPaths(List<List<IntPoint>> ppg, PolyType polyType, bool closed)
        {
            var paths = Conv.ToPaths64(ppg);
            // Clipper 6 throws when an open path is added as clip. Here it becomes an open
            // subject, whatever polyType says.
            if (!closed) engine.AddOpenSubject(paths);
            else if (polyType == PolyType.ptClip) engine.AddClip(paths);
            else engine.AddSubject(paths);
            // Returns true whenever the list holds any path, even one too short to use, which
            // Clipper 6 rejects and counts as not added.
            return paths.Count > 0;
        }

        /// <summary>Runs the operation and puts the closed result polygons in solution (cleared first).</summary>
        public bool Execute(ClipType clipType, List<List<IntPoint>> solution, PolyFillType subjFillType, PolyFillType clipFillType)
        {
            C2.ClipType ct;
            switch (clipType)
            {
                case ClipType.ctIntersection: ct = C2.ClipType.Intersection; break;
                case ClipType.ctDifference: ct = C2.ClipType.Difference; break;
                case ClipType.ctXor: ct = C2.ClipType.Xor; break;
                default: ct = C2.ClipType.Union; break;
            }
            var closedSol = new C2.Paths64();
            // clipFillType is ignored, so subject and clip share the subject's fill rule. Where
            // open subjects were added, Clipper 6 throws here, but this call only omits their
            // result.
            bool ok = engine.Execute(ct, Conv.Fill(subjFillType), closedSol);
            Conv.ToPaths(closedSol, solution);
            return ok;
        }

        /// <summary>Removes self-intersections: the union of the polygons under the given fill rule.</summary>
        public static List<List<IntPoint>> SimplifyPolygons(List<List<IntPoint>> polys, PolyFillType fillType = PolyFillType.pftEvenOdd)
        {
            var result = new List<List<IntPoint>>();
            // Clipper 6 runs this union with StrictlySimple set. Here it is a plain Clipper2
            // union.
            Conv.ToPaths(C2.Clipper.Union(Conv.ToPaths64(polys), Conv.Fill(fillType)), result);
            return result;
        }
    }

    /// <summary>Grows (positive delta) or shrinks (negative delta) polygons and lines.</summary>
    public class ClipperOffset
    {
        private readonly C2.ClipperOffset engine;

        public ClipperOffset(double MiterLimit = 2.0, double ArcTolerance = 0.25)
        {
            engine = new C2.ClipperOffset(MiterLimit, ArcTolerance);
        }

        public void AddPaths(List<List<IntPoint>> paths, JoinType joinType, EndType endType)
        {
            C2.JoinType jt;
            switch (joinType)
            {
                case JoinType.jtRound: jt = C2.JoinType.Round; break;
                case JoinType.jtMiter: jt = C2.JoinType.Miter; break;
                default: jt = C2.JoinType.Square; break;
            }
            C2.EndType et;
            switch (endType)
            {
                case EndType.etClosedPolygon: et = C2.EndType.Polygon; break;
                case EndType.etClosedLine: et = C2.EndType.Joined; break;
                case EndType.etOpenButt: et = C2.EndType.Butt; break;
                case EndType.etOpenSquare: et = C2.EndType.Square; break;
                default: et = C2.EndType.Round; break;
            }
            engine.AddPaths(Conv.ToPaths64(paths), jt, et);
        }

        /// <summary>Puts the offset polygons in solution (cleared first).</summary>
        public void Execute(ref List<List<IntPoint>> solution, double delta)
        {
            var sol = new C2.Paths64();
            engine.Execute(delta, sol);
            if (solution == null) solution = new List<List<IntPoint>>();
            Conv.ToPaths(sol, solution);
        }
    }
}
