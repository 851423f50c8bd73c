// Utili: small helpers the driver calls (actual2str names the zipped report archives).
using System;
using System.Collections.Generic;
using System.Drawing;

namespace dorvoNix
{
    public static class Utili
    {
        /// <summary>The current date and time as text usable in a file name.</summary>
        public static string actual2str()
        {
            return DateTime.Now.ToString("yyyyMMdd_HHmmss");
        }

        /// <summary>
        /// Points along the ellipse of centre (xc, yc) and semi-axes a, b, from startAngle to
        /// endAngle (degrees): each step is the longest whose chord stays within chordheight of the
        /// curve, and at least stepMin long. Start and end points are included.
        /// </summary>
        public static List<PointF> CalculateEquidistantPoints(double xc, double yc, double stepMin, double a, double b, double startAngle, double endAngle, double chordheight)
        {
            List<PointF> points = new List<PointF>();
            double t = startAngle * Math.PI / 180.0;
            double fine = endAngle * Math.PI / 180.0;
            double verso = fine >= t ? 1 : -1;
            Func<double, PointF> punto = u => new PointF((float)(xc + a * Math.Cos(u)), (float)(yc + b * Math.Sin(u)));
            points.Add(punto(t));
            while ((fine - t) * verso > 1e-12)
            {
                // radius of curvature of the ellipse at t; a chord of length c on radius r leaves
                // a sagitta of r - sqrt(r^2 - c^2/4)
                double sx = a * Math.Sin(t), cy = b * Math.Cos(t);
                double v = Math.Sqrt(sx * sx + cy * cy);
                double r = v * v * v / Math.Max(a * b, 1e-12);
                double c = 2 * Math.Sqrt(Math.Max(0, 2 * r * chordheight - chordheight * chordheight));
                if (c < stepMin) c = stepMin;
                double dt = c / Math.Max(v, 1e-12);
                if (dt * verso > (fine - t) * verso || dt <= 0) t = fine;
                else t += dt * verso;
                points.Add(punto(t));
            }
            return points;
        }
    }
}
