// Stand-in for AForge.Math.Geometry (AForge.Math.dll), which NuGet does not serve here.
// Only the members that 018_OCLibrary (OCBitmapParser) calls: SimpleShapeChecker.IsCircle,
// IsConvexPolygon, CheckPolygonSubType and PolygonSubType.Square.
using System.Collections.Generic;

namespace AForge.Math.Geometry
{
    /// <summary>Kind of a quadrilateral found by <see cref="SimpleShapeChecker.CheckPolygonSubType"/>.</summary>
    public enum PolygonSubType
    {
        Unknown,
        Rectangle,
        Square
    }

    /// <summary>
    /// Tells circles and convex polygons apart from the outline points of a blob. A fit is accepted
    /// when the mean distance of the points from the shape is within 3% of the shape's mean size
    /// (at least half a pixel).
    /// </summary>
    public class SimpleShapeChecker
    {
        private const double MinAcceptableDistortion = 0.5;
        private const double RelativeDistortionLimit = 0.03;
        private const double AngleError = 7;     // degrees from 90 for a right angle
        private const double LengthError = 0.1;  // relative side difference for a square

        private static double DistortionLimit(List<IntPoint> points)
        {
            int minX, minY, maxX, maxY;
            Bounds(points, out minX, out minY, out maxX, out maxY);
            double size = ((maxX - minX) + (maxY - minY)) / 2.0;
            return System.Math.Max(MinAcceptableDistortion, RelativeDistortionLimit * size);
        }

        private static void Bounds(List<IntPoint> points, out int minX, out int minY, out int maxX, out int maxY)
        {
            minX = minY = int.MaxValue;
            maxX = maxY = int.MinValue;
            foreach (var p in points)
            {
                if (p.X < minX) minX = p.X;
                if (p.X > maxX) maxX = p.X;
                if (p.Y < minY) minY = p.Y;
                if (p.Y > maxY) maxY = p.Y;
            }
        }

        /// <summary>Circle test: centre of the bounding box, radius a quarter of width plus height.</summary>
        public bool IsCircle(List<IntPoint> edgePoints, out DoublePoint center, out double radius)
        {
            center = new DoublePoint();
            radius = 0;
            if (edgePoints == null || edgePoints.Count < 8) return false;
            int minX, minY, maxX, maxY;
            Bounds(edgePoints, out minX, out minY, out maxX, out maxY);
            center = new DoublePoint((minX + maxX) / 2.0, (minY + maxY) / 2.0);
            radius = ((maxX - minX) + (maxY - minY)) / 4.0;
            double sum = 0;
            foreach (var p in edgePoints)
            {
                double dx = p.X - center.X, dy = p.Y - center.Y;
                sum += System.Math.Abs(System.Math.Sqrt(dx * dx + dy * dy) - radius);
            }
            return sum / edgePoints.Count <= DistortionLimit(edgePoints);
        }

        /// <summary>
        /// Convex polygon test: the corners are the convex hull of the points, thinned so that every
        /// dropped hull point lies within the distortion limit of the outline, and to at most four
        /// (as AForge, which finds a quadrilateral's corners); the points must then fit the outline.
        /// Corners come in order around the polygon.
        /// </summary>
        public bool IsConvexPolygon(List<IntPoint> edgePoints, out List<IntPoint> corners)
        {
            corners = new List<IntPoint>();
            if (edgePoints == null || edgePoints.Count < 3) return false;
            double limit = DistortionLimit(edgePoints);
            List<IntPoint> hull = ConvexHull(edgePoints);
            if (hull.Count < 3) return false;

            // split the closed hull at its first point and the point farthest from it
            int far = 0;
            double farDist = -1;
            for (int i = 1; i < hull.Count; i++)
            {
                double d = Dist2(hull[0], hull[i]);
                if (d > farDist) { farDist = d; far = i; }
            }
            var keep = new bool[hull.Count];
            keep[0] = true;
            keep[far] = true;
            Simplify(hull, 0, far, limit, keep);
            Simplify(hull, far, hull.Count, limit, keep);
            for (int i = 0; i < hull.Count; i++) if (keep[i]) corners.Add(hull[i]);
            // the split point itself may lie on a side: drop corners that sit on the line of their neighbours,
            // and the flattest corner while more than four remain
            while (corners.Count > 3)
            {
                int flat = -1;
                double flatDist = corners.Count > 4 ? double.MaxValue : limit;
                for (int i = 0; i < corners.Count; i++)
                {
                    double d = DistanceToSegment(corners[i], corners[(i + corners.Count - 1) % corners.Count], corners[(i + 1) % corners.Count]);
                    if (d <= flatDist) { flatDist = d; flat = i; }
                }
                if (flat < 0) break;
                corners.RemoveAt(flat);
            }
            if (corners.Count < 3) return false;

            double sum = 0;
            foreach (var p in edgePoints) sum += DistanceToOutline(p, corners);
            return sum / edgePoints.Count <= limit;
        }

        /// <summary>Square or rectangle for four corners with right angles, otherwise Unknown.</summary>
        public PolygonSubType CheckPolygonSubType(List<IntPoint> corners)
        {
            if (corners == null || corners.Count != 4) return PolygonSubType.Unknown;
            double minSide = double.MaxValue, maxSide = 0;
            for (int i = 0; i < 4; i++)
            {
                IntPoint prev = corners[(i + 3) % 4], p = corners[i], next = corners[(i + 1) % 4];
                double ax = prev.X - p.X, ay = prev.Y - p.Y, bx = next.X - p.X, by = next.Y - p.Y;
                double la = System.Math.Sqrt(ax * ax + ay * ay), lb = System.Math.Sqrt(bx * bx + by * by);
                if (la == 0 || lb == 0) return PolygonSubType.Unknown;
                double angle = System.Math.Acos(System.Math.Max(-1, System.Math.Min(1, (ax * bx + ay * by) / (la * lb)))) * 180 / System.Math.PI;
                if (System.Math.Abs(angle - 90) > AngleError) return PolygonSubType.Unknown;
                minSide = System.Math.Min(minSide, lb);
                maxSide = System.Math.Max(maxSide, lb);
            }
            return (maxSide - minSide) / maxSide <= LengthError ? PolygonSubType.Square : PolygonSubType.Rectangle;
        }

        private static double Dist2(IntPoint a, IntPoint b)
        {
            double dx = a.X - b.X, dy = a.Y - b.Y;
            return dx * dx + dy * dy;
        }

        private static double Cross(IntPoint o, IntPoint a, IntPoint b)
        {
            return (double)(a.X - o.X) * (b.Y - o.Y) - (double)(a.Y - o.Y) * (b.X - o.X);
        }

        /// <summary>Monotone chain hull, collinear points dropped.</summary>
        private static List<IntPoint> ConvexHull(List<IntPoint> points)
        {
            var sorted = new List<IntPoint>(points);
            sorted.Sort((a, b) => a.X != b.X ? a.X.CompareTo(b.X) : a.Y.CompareTo(b.Y));
            var hull = new List<IntPoint>();
            for (int pass = 0; pass < 2; pass++)
            {
                int start = hull.Count;
                foreach (var p in sorted)
                {
                    while (hull.Count >= start + 2 && Cross(hull[hull.Count - 2], hull[hull.Count - 1], p) <= 0)
                        hull.RemoveAt(hull.Count - 1);
                    hull.Add(p);
                }
                hull.RemoveAt(hull.Count - 1);
                sorted.Reverse();
            }
            return hull;
        }

        /// <summary>Keeps the hull points between first and last (index last wraps to 0) that stand out more than the limit.</summary>
        private static void Simplify(List<IntPoint> hull, int first, int last, double limit, bool[] keep)
        {
            if (last - first < 2) return;
            IntPoint a = hull[first], b = hull[last % hull.Count];
            int worst = -1;
            double worstDist = limit;
            for (int i = first + 1; i < last; i++)
            {
                double d = DistanceToSegment(hull[i], a, b);
                if (d > worstDist) { worstDist = d; worst = i; }
            }
            if (worst < 0) return;
            keep[worst] = true;
            Simplify(hull, first, worst, limit, keep);
            Simplify(hull, worst, last, limit, keep);
        }

        private static double DistanceToOutline(IntPoint p, List<IntPoint> corners)
        {
            double best = double.MaxValue;
            for (int i = 0; i < corners.Count; i++)
                best = System.Math.Min(best, DistanceToSegment(p, corners[i], corners[(i + 1) % corners.Count]));
            return best;
        }

        private static double DistanceToSegment(IntPoint p, IntPoint a, IntPoint b)
        {
            double vx = b.X - a.X, vy = b.Y - a.Y, wx = p.X - a.X, wy = p.Y - a.Y;
            double len2 = vx * vx + vy * vy;
            double t = len2 == 0 ? 0 : System.Math.Max(0, System.Math.Min(1, (wx * vx + wy * vy) / len2));
            double dx = wx - t * vx, dy = wy - t * vy;
            return System.Math.Sqrt(dx * dx + dy * dy);
        }
    }
}
