// Part of the stand-in for SharpVectors (not served): turns SVG path data (the "d" attribute) into
// WPF path figures text with absolute M, L, C, A and z only. Relative commands become absolute,
// H and V become L, S becomes C with the reflected control point, Q and T become the equal cubic C
// (the callers' SvgPathTools flattens LineSegment, BezierSegment, ArcSegment and the poly forms).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Windows;

namespace SharpVectors.Converters
{
    internal static class SvgPathData
    {
        public static string ToWpfFigures(string d)
        {
            var sb = new StringBuilder();
            var tokens = new Tokenizer(d);
            Point cur = new Point(), start = new Point(), lastCtrl = new Point();
            char prev = ' ';
            bool open = false, closed = false;
            char cmd = ' ';
            while (true)
            {
                char? c = tokens.NextCommand();
                if (c.HasValue) cmd = c.Value;
                else if (!tokens.HasNumber || cmd == ' ') break;
                else if (cmd == 'M') cmd = 'L';          // numbers after a moveto are linetos
                else if (cmd == 'm') cmd = 'l';
                else if (cmd == 'z' || cmd == 'Z') break;

                bool rel = char.IsLower(cmd);
                char up = char.ToUpperInvariant(cmd);
                Point b = rel ? cur : new Point();
                if (up != 'M' && up != 'Z' && (!open || closed))
                {
                    // drawing after a close (or with no moveto) starts a new figure at the current point
                    sb.Append(" M").Append(P(cur));
                    start = cur;
                    open = true;
                    closed = false;
                }
                switch (up)
                {
                    case 'M':
                        cur = Add(b, tokens.Point());
                        start = cur;
                        sb.Append(" M").Append(P(cur));
                        open = true;
                        closed = false;
                        break;
                    case 'L':
                        cur = Add(b, tokens.Point());
                        sb.Append(" L").Append(P(cur));
                        break;
                    case 'H':
                        cur = new Point((rel ? cur.X : 0) + tokens.Number(), cur.Y);
                        sb.Append(" L").Append(P(cur));
                        break;
                    case 'V':
                        cur = new Point(cur.X, (rel ? cur.Y : 0) + tokens.Number());
                        sb.Append(" L").Append(P(cur));
                        break;
                    case 'C':
                        {
                            Point c1 = Add(b, tokens.Point()), c2 = Add(b, tokens.Point()), e = Add(b, tokens.Point());
                            sb.Append(" C").Append(P(c1)).Append(' ').Append(P(c2)).Append(' ').Append(P(e));
                            lastCtrl = c2;
                            cur = e;
                            break;
                        }
                    case 'S':
                        {
                            Point c1 = "CcSs".IndexOf(prev) >= 0 ? Reflect(lastCtrl, cur) : cur;
                            Point c2 = Add(b, tokens.Point()), e = Add(b, tokens.Point());
                            sb.Append(" C").Append(P(c1)).Append(' ').Append(P(c2)).Append(' ').Append(P(e));
                            lastCtrl = c2;
                            cur = e;
                            break;
                        }
                    case 'Q':
                    case 'T':
                        {
                            Point q = up == 'Q' ? Add(b, tokens.Point()) : ("QqTt".IndexOf(prev) >= 0 ? Reflect(lastCtrl, cur) : cur);
                            Point e = Add(b, tokens.Point());
                            Point c1 = new Point(cur.X + 2.0 / 3.0 * (q.X - cur.X), cur.Y + 2.0 / 3.0 * (q.Y - cur.Y));
                            Point c2 = new Point(e.X + 2.0 / 3.0 * (q.X - e.X), e.Y + 2.0 / 3.0 * (q.Y - e.Y));
                            sb.Append(" C").Append(P(c1)).Append(' ').Append(P(c2)).Append(' ').Append(P(e));
                            lastCtrl = q;
                            cur = e;
                            break;
                        }
                    case 'A':
                        {
                            double rx = Math.Abs(tokens.Number()), ry = Math.Abs(tokens.Number()), rot = tokens.Number();
                            bool large = tokens.Flag(), sweep = tokens.Flag();
                            Point e = Add(b, tokens.Point());
                            if (rx == 0 || ry == 0)
                                sb.Append(" L").Append(P(e));
                            else
                                sb.Append(" A").Append(SvgXamlWriter.Num(rx)).Append(',').Append(SvgXamlWriter.Num(ry)).Append(' ')
                                  .Append(SvgXamlWriter.Num(rot)).Append(' ').Append(large ? '1' : '0').Append(' ').Append(sweep ? '1' : '0')
                                  .Append(' ').Append(P(e));
                            cur = e;
                            break;
                        }
                    case 'Z':
                        if (open && !closed) sb.Append(" z");
                        closed = true;
                        cur = start;
                        break;
                    default:
                        throw new FormatException("Unknown path command '" + cmd + "'.");
                }
                prev = cmd;
            }
            return sb.ToString().Trim();
        }

        private static Point Add(Point b, Point p) { return new Point(b.X + p.X, b.Y + p.Y); }
        private static Point Reflect(Point ctrl, Point about) { return new Point(2 * about.X - ctrl.X, 2 * about.Y - ctrl.Y); }
        private static string P(Point p) { return SvgXamlWriter.Num(p.X) + "," + SvgXamlWriter.Num(p.Y); }

        private sealed class Tokenizer
        {
            private readonly string _s;
            private int _i;

            public Tokenizer(string s) { _s = s ?? ""; }

            private void SkipSeparators()
            {
                while (_i < _s.Length && (char.IsWhiteSpace(_s[_i]) || _s[_i] == ',')) _i++;
            }

            public char? NextCommand()
            {
                SkipSeparators();
                if (_i < _s.Length && char.IsLetter(_s[_i]) && _s[_i] != 'e' && _s[_i] != 'E') return _s[_i++];
                return null;
            }

            public bool HasNumber
            {
                get
                {
                    SkipSeparators();
                    return _i < _s.Length && (char.IsDigit(_s[_i]) || _s[_i] == '-' || _s[_i] == '+' || _s[_i] == '.');
                }
            }

            public double Number()
            {
                SkipSeparators();
                int st = _i;
                if (_i < _s.Length && (_s[_i] == '-' || _s[_i] == '+')) _i++;
                bool dot = false;
                while (_i < _s.Length && (char.IsDigit(_s[_i]) || (_s[_i] == '.' && !dot)))
                {
                    if (_s[_i] == '.') dot = true;
                    _i++;
                }
                if (_i < _s.Length && (_s[_i] == 'e' || _s[_i] == 'E'))
                {
                    int save = _i++;
                    if (_i < _s.Length && (_s[_i] == '-' || _s[_i] == '+')) _i++;
                    if (_i < _s.Length && char.IsDigit(_s[_i])) { while (_i < _s.Length && char.IsDigit(_s[_i])) _i++; }
                    else _i = save;
                }
                if (_i == st) throw new FormatException("A number was expected at position " + st + " of the path data.");
                return double.Parse(_s.Substring(st, _i - st), NumberStyles.Float, CultureInfo.InvariantCulture);
            }

            /// <summary>Arc flags are one character each and may stand without separators ("a1 1 0 01 5 5").</summary>
            public bool Flag()
            {
                SkipSeparators();
                if (_i < _s.Length && (_s[_i] == '0' || _s[_i] == '1')) return _s[_i++] == '1';
                throw new FormatException("An arc flag was expected at position " + _i + " of the path data.");
            }

            public Point Point()
            {
                double x = Number();
                return new Point(x, Number());
            }
        }
    }
}
