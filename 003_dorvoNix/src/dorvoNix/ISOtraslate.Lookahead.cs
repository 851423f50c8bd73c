using System;
using System.Collections.Generic;
using System.Globalization;

namespace dorvoNix
{
    public partial class ISOtraslate
    {
        /// <summary>
        /// Lookahead on the translated lines of an ISO program before they go to the board.
        /// In lookahead mode (Add(line)) the moves are held in a window: the feed of each move is
        /// limited so that the machine can slow down, with the given deceleration, to the speed
        /// allowed at the next corner (the larger the change of direction, the lower the corner
        /// speed; straight on above angoloMin degrees of change counts as a corner). A line that is
        /// no move releases the window. In plain mode (Add(line, step)) lines are handed on in
        /// packs of step lines.
        /// </summary>
        public class Lookahead
        {
            public enum RESULT { NONE = 0, GETLINE, GETLINE_MOV, GETLINE_NoMov, G01INIT = GETLINE };

            private class Mossa
            {
                public string line;
                public bool mov;
                public double x, y, len, feed, dirIn, dirOut;
            }

            private readonly double dec;
            private readonly int window;
            private readonly double angoloMin;
            private bool totalFeed = false;
            private readonly List<Mossa> buffer = new List<Mossa>();
            private readonly List<string> noMov = new List<string>();
            private readonly List<string> pack = new List<string>();
            private double posX = 0, posY = 0, lastFeed = 0;

            /// <param name="dec">deceleration of the XY axes</param>
            /// <param name="window">how many moves the lookahead holds</param>
            /// <param name="angoloMin">change of direction (degrees) from which a joint counts as a corner</param>
            public Lookahead(double dec, double window, double angoloMin)
            {
                this.dec = dec > 0 ? dec : 1;
                this.window = window >= 2 ? (int)window : 2;
                this.angoloMin = angoloMin;
            }

            /// <summary>With the total feed on, every move keeps the feed the program gives it.</summary>
            public void SetLookaheadTotalFeed(bool en)
            {
                totalFeed = en;
            }

            private static bool Valore(string line, char key, out double v)
            {
                v = 0;
                int i = line.IndexOf(key);
                if (i < 0) return false;
                int j = i + 1;
                while (j < line.Length && (char.IsDigit(line[j]) || line[j] == '.' || line[j] == ',' || line[j] == '-' || line[j] == '+')) j++;
                return double.TryParse(line.Substring(i + 1, j - i - 1).Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture, out v);
            }

            /// <summary>The line without its leading block number (N123), upper case.</summary>
            private static string Corpo(string line)
            {
                string l = line.Trim().ToUpper();
                if (l.StartsWith("N"))
                {
                    int i = 1;
                    while (i < l.Length && char.IsDigit(l[i])) i++;
                    l = l.Substring(i).TrimStart();
                }
                return l;
            }

            private static bool IsG1(string line)
            {
                string l = Corpo(line);
                return (l.StartsWith("G1 ") || l.StartsWith("G01") || l.StartsWith("G1X") || l.StartsWith("G1Y"))
                    && (l.Contains("X") || l.Contains("Y"));
            }

            private static bool IsMovimento(string line)
            {
                string l = Corpo(line);
                return l.Length > 1 && l[0] == 'G' && (l.StartsWith("G0") || l.StartsWith("G1") || l.StartsWith("G2") || l.StartsWith("G3"))
                    && (l.Length < 3 || !char.IsDigit(l[2]) || l.StartsWith("G00") || l.StartsWith("G01") || l.StartsWith("G02") || l.StartsWith("G03"))
                    && (l.Contains("X") || l.Contains("Y"));
            }

            /// <summary>Lookahead mode: adds one translated line.</summary>
            public RESULT Add(string line)
            {
                if (IsG1(line))
                {
                    Mossa m = new Mossa { line = line.TrimEnd('\r', '\n'), mov = true };
                    double v;
                    m.x = Valore(line, 'X', out v) ? v : posX;
                    m.y = Valore(line, 'Y', out v) ? v : posY;
                    if (Valore(line, 'F', out v)) lastFeed = v;
                    m.feed = lastFeed;
                    m.len = Math.Sqrt((m.x - posX) * (m.x - posX) + (m.y - posY) * (m.y - posY));
                    m.dirIn = m.dirOut = Math.Atan2(m.y - posY, m.x - posX);
                    posX = m.x; posY = m.y;
                    buffer.Add(m);
                    return buffer.Count > window ? RESULT.GETLINE_MOV : RESULT.NONE;
                }
                double p;
                if (Valore(line, 'X', out p)) posX = p;
                if (Valore(line, 'Y', out p)) posY = p;
                noMov.Add(line.TrimEnd('\r', '\n'));
                return buffer.Count > 0 ? RESULT.GETLINE : RESULT.GETLINE_NoMov;
            }

            /// <summary>
            /// Plain mode: hands the lines on in packs of up to step moves; a line that is no move
            /// hands on the pack at once.
            /// </summary>
            public RESULT Add(string line, int step)
            {
                pack.Add(line.TrimEnd('\r', '\n'));
                return (!IsMovimento(line) || pack.Count >= (step > 0 ? step : 1)) ? RESULT.GETLINE : RESULT.NONE;
            }

            /// <summary>Speed allowed at the joint between two moves.</summary>
            private double VelSpigolo(Mossa a, Mossa b)
            {
                double d = Math.Abs(b.dirIn - a.dirOut) * 180.0 / Math.PI;
                if (d > 180) d = 360 - d;
                if (d <= angoloMin) return Math.Min(a.feed, b.feed);
                return Math.Min(a.feed, b.feed) * Math.Max(0.1, Math.Cos(d * Math.PI / 360.0));
            }

            /// <summary>
            /// Feeds of the held moves, from the last backwards: a move may not be faster than it
            /// can brake, over its own length, to the speed of the joint after it. The last held
            /// move ends at 0 when nothing follows (last=true), otherwise at its own feed.
            /// </summary>
            private double[] Calcola(bool last)
            {
                int n = buffer.Count;
                double[] f = new double[n];
                double vNext = last ? 0 : (n > 0 ? buffer[n - 1].feed : 0);
                for (int i = n - 1; i >= 0; i--)
                {
                    double vEnd = (i == n - 1) ? vNext : Math.Min(vNext, VelSpigolo(buffer[i], buffer[i + 1]));
                    double vMax = Math.Sqrt(vEnd * vEnd + 2 * dec * buffer[i].len);
                    f[i] = totalFeed ? buffer[i].feed : Math.Min(buffer[i].feed, vMax);
                    vNext = f[i];
                }
                return f;
            }

            private string ConFeed(Mossa m, double feed)
            {
                string l = m.line;
                int i = l.IndexOf('F');
                if (i >= 0)
                {
                    int j = i + 1;
                    while (j < l.Length && (char.IsDigit(l[j]) || l[j] == '.' || l[j] == ',')) j++;
                    l = l.Substring(0, i) + l.Substring(j);
                    l = l.TrimEnd();
                }
                if (feed <= 0) return l;
                return l + " F" + feed.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
            }

            /// <summary>
            /// Returns every line held (the moves with their feed, then the lines that are no
            /// move) in lookahead mode, or the current pack in plain mode.
            /// </summary>
            public string[] GetLine()
            {
                return GetLine(true, true);
            }

            /// <summary>
            /// all=false: only the oldest held move is released (the window stays full), with the
            /// feed it can have given the moves behind it.
            /// </summary>
            public string[] GetLine(bool all, bool last)
            {
                List<string> res = new List<string>();
                if (pack.Count > 0 && buffer.Count == 0 && noMov.Count == 0)
                {
                    res.AddRange(pack);
                    pack.Clear();
                    return res.ToArray();
                }
                double[] f = Calcola(last);
                int quanti = all ? buffer.Count : Math.Min(1, buffer.Count);
                for (int i = 0; i < quanti; i++)
                    res.Add(ConFeed(buffer[i], f[i]));
                buffer.RemoveRange(0, quanti);
                if (all)
                {
                    res.AddRange(noMov);
                    noMov.Clear();
                }
                return res.ToArray();
            }

            /// <summary>The lines that are no move, when no move is held.</summary>
            public string[] GetLine_NoMov()
            {
                string[] res = noMov.ToArray();
                noMov.Clear();
                return res;
            }
        }
    }
}
