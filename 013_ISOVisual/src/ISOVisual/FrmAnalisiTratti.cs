/*
 * Reads an ISO part program, cuts each line into address words, and turns lines that carry an X or
 * Y target while G0, G1, G2 or G3 is active into segment records with feed, start and end
 * direction, arc center and length. The Analisi button opens openFileDialog2, whose FileOk handler
 * loads the file into the left list and runs checkFile, which passes the lines to checkFileList.
 * The folder-recovery button sends the lines returned by ISOtraslate.RecoveryIsoFile through the
 * same parser. Both paths refill the shared tracciato list and print one row per segment in the
 * right list, in the column order of the header label. A hidden Lookahead button rewrites a macro
 * file through ISOtraslate.Lookahead, and the save button writes the left list back to disk.
 */
using dorvoNix;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace ISOVisual
{
    public partial class FrmAnalisiTratti : Form
    {
        /// <summary>
        /// One parsed motion segment; arc fields stay 0 for straight moves, and any field not set
        /// by the parser keeps the struct default of 0 or null.
        /// </summary>
        public struct ITEM_INFO_TRACCIATO
        {
            /// <summary>
            /// 0 for a rapid (G0), 1 for a linear move (G1), 2 for a G2 arc and 3 for a G3 arc, as
            /// assigned in checkFileList and checkLine.
            /// </summary>
            public short type;
            /// <summary>
            /// Radians. For straight moves start and end hold the same direction. For arcs from
            /// checkFileList they are tangent directions, while checkLine stores the radial angles
            /// from the center.
            /// </summary>
            public double angoloIni;
            public double angoloFine;
            /// <summary>
            /// Line length, or |R| times the swept angle for arcs, in program units.
            /// </summary>
            public double lenght;
            /// <summary>
            /// Arc center rebuilt from Centro_Raggio, so it is truncated to four decimals.
            /// </summary>
            public double centroX;
            public double centroY;
            /// <summary>
            /// Last F value seen; F is modal, so rows inherit it from earlier lines.
            /// </summary>
            public double feed;
            public string line;
            /// <summary>
            /// Last N number seen at or before this line; it stays 0 if the program has no N words,
            /// and checkLine never sets it.
            /// </summary>
            public int nline;

        }
        /// <summary>
        /// Shared result list: checkFileList clears and refills this same instance and returns it,
        /// so callers that keep a reference see it change on the next analysis.
        /// </summary>
        public List<ITEM_INFO_TRACCIATO> tracciato = new List<ITEM_INFO_TRACCIATO>();

        public FrmAnalisiTratti()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Euclidean distance; for example (0,0) to (3,4) gives 5.
        /// </summary>
        public static double distLin(double x1, double y1, double x2, double y2)
        {
            return Math.Sqrt((y2 - y1) * (y2 - y1) + (x2 - x1) * (x2 - x1));
        }
        /// <summary>
        /// The arc length from the radius and the swept angle in radians. The radius sign
        /// is dropped.
        /// </summary>
        public static double distArc(double rag, double deltaAngolo)
        {
            // Example: radius -5 over a sweep of π/2 gives 7.85. A negative sweep would give a
            // negative length, so callers pass an absolute value.
            return Math.Abs(rag) * deltaAngolo;
        }
        /// <summary>
        /// Finds the center of an arc of radius rag from (xi,yi) to (xf,yf); note the argument
        /// order xi, xf, yi, yf. The result is a Point whose coordinates are the center times
        /// 10000, truncated to int, and callers divide by 10000 to get it back. con chooses the
        /// side of the chord together with the sign of rag.
        /// </summary>
        public static System.Drawing.Point Centro_Raggio(double rag, double xi, double xf, double yi, double yf, short con)
        {
            double val1;
            double y;
            double yyy, zzz;
            double arg;
            System.Drawing.Point point = new System.Drawing.Point();
            y = yi;
            yyy = yf;
            point.X = 0;
            point.Y = 0;
            // Radius and half-chord are rounded to two decimals before they are compared, so
            // values within 0.005 of each other compare as equal.
            rag = Math.Round(rag, 2);
            double dX = xf - xi;
            double dY = yyy - y;
            // h is half the chord length; from (0,0) to (10,0) it is 5.
            double h = Math.Sqrt(dX * dX + dY * dY) / 2;
            h = Math.Round(h, 2);

            // A radius shorter than the half-chord cannot reach both ends, so it is stretched to
            // ±h, keeping its sign, which puts the center on the chord midpoint. A rounded radius
            // of exactly 0 gives 0/0 here, which is NaN.
            if (rag < h && rag > -h) rag = rag / Math.Abs(rag) * h;

            // val1 is |rag|; a NaN radius fails the comparison below and falls to the else branch.
            if ((val1 = rag) < 0) val1 = -val1;

            // Taken for any real radius at least as long as the half-chord on a chord of nonzero
            // length.
            if (val1 >= h && h > 0)
            {
                double ang = Math.Atan2(dY, dX);
                // Projecting the chord onto its own direction gives its full length, so cat is the
                // half-chord along the chord axis, equal to h up to rounding.
                double cat = (dX * Math.Cos(ang) + dY * Math.Sin(ang)) / 2;
                cat = Math.Round(cat, 2);
                // tri is the distance from the chord midpoint to the center (Pythagoras: r² = cat²
                // + tri²); with R 10 on a chord of 10 it is 8.66.
                double tri = Math.Sqrt(rag * rag - cat * cat);
                tri = Math.Round(tri, 2);
                // zzz is ±1 and picks the side of the chord: con 0 gives -sign(rag) and con 1
                // gives sign(rag), so flipping either the radius sign or con mirrors the center.
                if (con == 0) zzz = -rag / Math.Abs(rag);
                else zzz = rag / Math.Abs(rag);
                // Offset (cat, zzz·tri) in chord coordinates is rotated by ang and added to the
                // start point. From (0,0) to (10,0) with R 10 and con 1 the center is (5, 8.66),
                // returned as Point(50000, 86600); with con 0 or R -10 it is (5, -8.66).
                arg = cat * Math.Cos(ang) - zzz * tri * Math.Sin(ang) + xi;
                // Scaling by 10000 and casting to int keeps four decimals and truncates toward
                // zero.
                point.X = (int)(arg * 10000);
                arg = zzz * tri * Math.Cos(ang) + cat * Math.Sin(ang) + y;
                point.Y = (int)(arg * 10000);
            }
            else
            {
                // Coincident end points or a NaN radius return the start point itself as the
                // center.
                rag = h;
                arg = xi;
                point.X = (int)(arg * 10000);
                arg = y;
                point.Y = (int)(arg * 10000);
            }
            return point;
        }
        /// <summary>
        /// Reads the whole file and parses it with checkFileList, which also refills tracciato.
        /// </summary>
        private List<ITEM_INFO_TRACCIATO> checkFile(string ISOpath)
        {
            return checkFileList(File.ReadAllLines(ISOpath));
        }
        /// <summary>
        /// Walks the program top to bottom. The current position, motion mode, feed, R and N
        /// persist from line to line, as modal G-code values do, and each segment starts where the
        /// previous one ended, with the first one starting at (0,0).
        /// </summary>
        private List<ITEM_INFO_TRACCIATO> checkFileList(string[] lines)
        { //checkFileList
            // Holds the words of the current line; the splitting loop below stores at most ten, so
            // this size matches its bound.
            string[] stringhe = new string[10];
            // Exactly one of these four mode flags is true after a motion G code, and all are
            // false after any other G or M word. They are declared outside the line loop, so the
            // mode carries over to later lines.
            bool rapid = false;
            bool linea = false;
            bool arco = false;
            bool sarco = false;
            char[] stopchar = new char[32];
            char[] stopchar2 = new char[16];
            int pos, start, end;
            bool X_ok = false, Y_ok = false, X = false, Y = false;
            Int16 nElement = 0;
            // Start point of the next segment; it is advanced to the target after each emitted
            // segment.
            double xi = 0;
            double yi = 0;
            double zi = 0;
            double xf = 0;
            double yf = 0;
            double zf = 0;
            double feed = 0;
            int nLigne = 0;
            double A, R = 0, I, J, W, B, L, H;

            // Each character in this set starts a new word. The comment check below compares
            // against stopchar[10], so moving '(' to another index changes how comments are
            // recognized.
            stopchar[0] = 'G';
            stopchar[1] = 'S';
            stopchar[2] = 'T';
            stopchar[3] = 'M';
            stopchar[4] = 'F';

            stopchar[5] = 'X';
            stopchar[6] = 'Y';
            stopchar[7] = 'Z';
            stopchar[8] = 'A';

            stopchar[9] = 'R';
            stopchar[10] = '(';
            stopchar[11] = 'D';
            stopchar[12] = 'P';
            stopchar[13] = ')';

            stopchar[14] = 'B';
            stopchar[15] = '#';
            stopchar[16] = 'H';
            stopchar[17] = '<';
            stopchar[18] = '>';
            stopchar[19] = '[';

            stopchar[20] = 'L';
            stopchar[21] = 'I';
            stopchar[22] = 'J';
            stopchar[23] = 'N';
            stopchar[24] = 'W';
            stopchar[25] = '\0';
            stopchar[26] = '\0';
            stopchar[27] = '\0';
            stopchar[28] = '\0';
            stopchar[29] = '\0';
            stopchar[30] = '\0';
            stopchar[31] = '\0';

            // Only ')' is searched with this set, to find the end of a comment.
            stopchar2[0] = ')';
            stopchar2[1] = '\0';
            stopchar2[2] = '\0';
            stopchar2[3] = '\0';
            stopchar2[4] = '\0';
            stopchar2[5] = '\0';
            stopchar2[6] = '\0';
            stopchar2[7] = '\0';
            stopchar2[8] = '\0';
            stopchar2[9] = '\0';
            stopchar2[10] = '\0';
            stopchar2[11] = '\0';
            stopchar2[12] = '\0';
            stopchar2[13] = '\0';
            stopchar2[14] = '\0';
            stopchar2[15] = '\0';
            // Results from any earlier parse are discarded before filling.
            tracciato.Clear();

            // Lines are parsed in order, and every emitted segment keeps the original text of its
            // line.
            for (long count = 0; count < lines.Length; count++)
            {
                start = 0;
                nElement = 0;

                //ciclo preparazione numeri da un istruzione di programma
                pos = -1;
                end = 0;
                // Each pass finds the next stop character. A word is the text from end up to it,
                // and end then moves to that character, so each word begins with its own address
                // letter. "N10G1X5" yields "N10", "G1" and "X5".
                for (int i = 0; i < 10; i++)
                { //10 e' il massimo numero di valori che ci aspetta in una istruzione ossia:   -106.997Y+B3001.075X34.563Z127.108R5.000(G1V)(505)

                    start = pos + 1;
                    // pos is found from start, one past the previous stop, so the character that
                    // began the current word is not found again.
                    pos = lines[count].IndexOfAny(stopchar, start);
                    if (pos == -1)
                    {
                        // No more stop characters: the rest of the line from end is the last word,
                        // unless nothing is left.
                        if (end < lines[count].Length) stringhe[nElement++] = lines[count].Substring(end);
                        break;
                    }

                    // The word before a comment is kept, the comment is skipped as a whole, and end
                    // moves past ')'. If ')' is missing, the rest of the line is dropped.
                    if (lines[count][pos] == stopchar[10])
                    {
                        // Text after a comment that has not yet been stored as a word is saved
                        // before the comment is skipped.
                        if (start > 0 && pos > end) stringhe[nElement++] = lines[count].Substring(end, pos - end);
                        //salta la parentisi con word G
                        pos = lines[count].IndexOfAny(stopchar2, pos + 1);
                        if (pos == -1)
                        {
                            //errore no parentesi di chiusura
                            //fine istruzione
                            break;
                        }
                        // The next search resumes after ')', and end is set past it so the comment
                        // text never becomes part of a word.
                        start = pos;
                        end = pos + 1;
                    }
                    else
                    {
                        // The first stop found only marks where the first word begins; nothing is
                        // stored until the second stop closes it. Any text before the first letter
                        // stays in the first word.
                        if (start > 0)
                        {
                            stringhe[nElement++] = lines[count].Substring(end, (pos - end));
                            end = pos;
                        }
                    }
                }
                // Blank lines and comment-only lines give no word and produce no segment.
                if (nElement == 0 || stringhe[nElement - 1].Length == 0)
                {
                    //nessuna word nel lines[count]
                    //non faccio nulla e vado al numero di linea successivo 
                }
                else
                {
                    //elaborazione words 
                    int nword = 0;
                    // These track whether this line gave a new target; without one, the line is
                    // not a move.
                    bool Trovato_Xnew = false;
                    bool Trovato_Ynew = false;
                    // Each word is checked in a fixed order, and the first matching test wins, so
                    // a word holding both G and X text is treated as a G word.
                    while (nword < nElement)
                    {
                        try
                        {
                            // G1, G2 and G3 must not be followed by another digit, so G17, G20 or
                            // G28 are no moves. "G01" also contains "G0", so the more specific
                            // codes must be checked first.
                            if (stringhe[nword].Contains("G100"))
                            {
                                rapid = false;
                                sarco = false;
                                arco = false;
                                linea = false;
                            }
                            else if (Regex.IsMatch(stringhe[nword], "G0?1(?![0-9])"))
                            {
                                rapid = false;
                                sarco = false;
                                arco = false;
                                linea = true;
                            }
                            else if (Regex.IsMatch(stringhe[nword], "G0?2(?![0-9])"))
                            {
                                rapid = false;
                                sarco = true;
                                arco = false;
                                linea = false;
                            }
                            else if (Regex.IsMatch(stringhe[nword], "G0?3(?![0-9])"))
                            {
                                rapid = false;
                                sarco = false;
                                arco = true;
                                linea = false;
                            }
                            else if (stringhe[nword].Contains("G04") || stringhe[nword].Contains("G4"))
                            {
                                // Any word containing "G4", including G40 or G41, lands here and
                                // clears the mode.
                                rapid = false;
                                sarco = false;
                                arco = false;
                                linea = false;
                            }
                            else if (stringhe[nword].Contains("G00") || stringhe[nword].Contains("G0"))
                            {
                                // Reached only after G01, G02, G03 and G04 have been ruled out, so
                                // G0 or G00 sets rapid mode; any other word holding "G0", such as
                                // G05, does too.
                                rapid = true;
                                sarco = false;
                                arco = false;
                                linea = false;
                            }
                            else if (stringhe[nword].Contains("G"))
                            {
                                // Every other G code clears the motion mode, so a following line
                                // needs a new G0 to G3 before it can produce a segment.
                                rapid = false;
                                sarco = false;
                                arco = false;
                                linea = false;
                            }
                            else if (stringhe[nword].Contains("M"))
                            {
                                rapid = false;
                                sarco = false;
                                arco = false;
                                linea = false;
                            }
                            else if (stringhe[nword].Contains("X"))
                            {
                                // Substring(1) drops the address letter; if the number cannot be
                                // parsed, TryParse stores 0, so the target becomes 0 on that axis.
                                double.TryParse(stringhe[nword].Substring(1), out xf);
                                Trovato_Xnew = true;
                            }
                            else if (stringhe[nword].Contains("Y"))
                            {
                                double.TryParse(stringhe[nword].Substring(1), out yf);
                                Trovato_Ynew = true;
                            }
                            else if (stringhe[nword].Contains("Z"))
                            {
                                double.TryParse(stringhe[nword].Substring(1), out zf);
                            }
                            else if (stringhe[nword].Contains("R"))
                            {
                                // R is kept across lines and used for later arcs that give no new
                                // R.
                                double.TryParse(stringhe[nword].Substring(1), out R);
                            }
                            else if (stringhe[nword].Contains("F"))
                            {
                                double.TryParse(stringhe[nword].Substring(1), out feed);
                            }
                            else if (stringhe[nword].Contains("N"))
                            {
                                // The N number is only copied into the record; it does not affect
                                // the geometry.
                                int.TryParse(stringhe[nword].Substring(1), out nLigne);
                            }
                            nword++;
                        }
                        catch { }
                    }
                    ITEM_INFO_TRACCIATO i;

                    //Ignoro se mancano sia la X che la Y
                    if (!Trovato_Xnew && !Trovato_Ynew)
                    {
                        // A line without X or Y clears the mode, so a later line with only
                        // coordinates and no G word gives no segment.
                        rapid = false;
                        sarco = false;
                        arco = false;
                        linea = false;
                    }

                    // At most one of the four branches runs, so each line adds at most one
                    // segment.
                    if (rapid)
                    {
                        // The rapid direction is taken from the end point back to the start: (0,0)
                        // to (10,0) gives π, that is 180°.
                        double ang = Math.Atan2((yi - yf), (xi - xf));
                        i = new ITEM_INFO_TRACCIATO();
                        i.type = 0;
                        i.nline = nLigne;
                        i.angoloIni = ang;
                        i.angoloFine = ang;
                        i.lenght = distLin(xi, yi, xf, yf);
                        i.feed = feed;
                        i.line = lines[count];
                        tracciato.Add(i);
                        // The target becomes the next start point; a missing axis keeps the
                        // previous target value, since xf and yf are not reset between lines.
                        xi = xf;
                        yi = yf;
                        zi = zf;
                    }
                    else if (linea)
                    {
                        // The linear direction is taken from start to end: (0,0) to (10,0) gives
                        // 0°.
                        double ang = Math.Atan2((yf - yi), (xf - xi));
                        i = new ITEM_INFO_TRACCIATO();
                        i.type = 1;
                        i.nline = nLigne;
                        i.angoloIni = ang;
                        i.angoloFine = ang;
                        i.lenght = distLin(xi, yi, xf, yf);
                        i.feed = feed;
                        i.line = lines[count];
                        tracciato.Add(i);
                        xi = xf;
                        yi = yf;
                        zi = zf;
                    }
                    else if (sarco)
                    {//02
                        System.Drawing.Point cc = new System.Drawing.Point();
                        // con 1 is passed for G2 arcs; see Centro_Raggio for how it chooses the
                        // side.
                        cc = Centro_Raggio(R, xi, xf, yi, yf, 1);
                        double yy = yi;
                        double yyy=yf;
                        // The scaled integer center is turned back into units; the division is
                        // done in float, then widened to double.
                        double centroY = (cc.Y / 10000f);
                        double centroX = (cc.X / 10000f);
                        double angIni = Math.Atan2(yy - centroY, xi - centroX);
                        double angFin = Math.Atan2(yyy - centroY, xf - centroX);
                        // For G2 the start angle must not be below the end angle, so the swept
                        // angle angIni − angFin is positive. From (0,0) to (10,0) with R 5 the
                        // center is (5,0), angIni is π and angFin is 0, so the sweep is π.
                        if (angIni < angFin) angIni += 2 * Math.PI;
                        i = new ITEM_INFO_TRACCIATO();
                        i.type = 2;
                        i.nline = nLigne;
                        // Subtracting 90° turns the radial angle into the travel direction. In the
                        // example the start tangent is 90° (moving up) and the end tangent is
                        // −90°.
                        i.angoloIni = angIni - Math.PI / 2;
                        i.angoloFine = angFin - Math.PI / 2;
                        i.centroX = centroX;
                        i.centroY = centroY;
                        // With the example R 5 and a sweep of π the length is 15.71.
                        i.lenght = distArc(R,Math.Abs(angFin-angIni));
                        i.feed = feed;
                        i.line = lines[count];
                        tracciato.Add(i);
                        xi = xf;
                        yi = yf;
                        zi = zf;
                    }
                    else if (arco)
                    {//03
                        System.Drawing.Point cc = new System.Drawing.Point();
                        // con 0 is passed for G3 arcs.
                        cc = Centro_Raggio(R, xi, xf, yi, yf, 0);
                        double yy = yi;
                        double yyy=yf;
                        double centroY = (cc.Y / 10000f);
                        double centroX = (cc.X / 10000f);
                        double angIni = Math.Atan2(yy - centroY, xi - centroX);
                        double angFin = Math.Atan2(yyy - centroY, xf - centroX);
                        // For G3 the start angle must not exceed the end angle. In the same
                        // example angIni π becomes −π, so the sweep is still π.
                        if (angIni > angFin) angIni -= 2 * Math.PI;
                        i = new ITEM_INFO_TRACCIATO();
                        i.type = 3;
                        i.nline = nLigne;
                        // Adding 90° gives the travel direction: −90° at the start (moving down)
                        // and 90° at the end of the example.
                        i.angoloIni = angIni + Math.PI / 2;
                        i.angoloFine = angFin + Math.PI / 2;
                        i.centroX = centroX;
                        i.centroY = centroY;
                        i.lenght = distArc(R, Math.Abs(angFin - angIni));
                        i.feed = feed;
                        i.line = lines[count];
                        tracciato.Add(i);
                        xi = xf;
                        yi = yf;
                        zi = zf;
                    }
                }
            }
            // Returns the field itself, so callers that assign the result to tracciato keep the
            // same list.
            return tracciato;
        }
        /// <summary>
        /// Parses a single line with the same splitter and classifier as checkFileList, but every
        /// call starts with the mode off and the position at (0,0). A motion word must therefore be
        /// on the same line, and lengths are measured from the origin. N words are not read, and
        /// arc angles are stored without the 90° tangent turn.
        /// </summary>
        private ITEM_INFO_TRACCIATO checkLine(string line)
        {
            string str;
            string[] stringhe = new string[10];
            bool rapid = false;
            bool linea = false;
            bool arco = false;
            bool sarco = false;
            char[] stopchar = new char[32];
            char[] stopchar2 = new char[16];
            int pos, start, end;
            bool X_ok = false, Y_ok = false, X = false, Y = false;
            Int16 nElement = 0;
            double xi = 0;
            double yi = 0;
            double zi = 0;
            double xf = 0;
            double yf = 0;
            double zf = 0;
            double feed = 0;
            double A, R = 0, I, J, W, B, L, H;
            ITEM_INFO_TRACCIATO i = new ITEM_INFO_TRACCIATO();
            stopchar[0] = 'G';
            stopchar[1] = 'S';
            stopchar[2] = 'T';
            stopchar[3] = 'M';
            stopchar[4] = 'F';

            stopchar[5] = 'X';
            stopchar[6] = 'Y';
            stopchar[7] = 'Z';
            stopchar[8] = 'A';

            stopchar[9] = 'R';
            stopchar[10] = '(';
            stopchar[11] = 'D';
            stopchar[12] = 'P';
            stopchar[13] = ')';

            stopchar[14] = 'B';
            stopchar[15] = '#';
            stopchar[16] = 'H';
            stopchar[17] = '<';
            stopchar[18] = '>';
            stopchar[19] = '[';

            stopchar[20] = 'L';
            stopchar[21] = 'I';
            stopchar[22] = 'J';
            stopchar[23] = 'N';
            stopchar[24] = 'W';
            stopchar[25] = '\0';
            stopchar[26] = '\0';
            stopchar[27] = '\0';
            stopchar[28] = '\0';
            stopchar[29] = '\0';
            stopchar[30] = '\0';
            stopchar[31] = '\0';

            stopchar2[0] = ')';
            stopchar2[1] = '\0';
            stopchar2[2] = '\0';
            stopchar2[3] = '\0';
            stopchar2[4] = '\0';
            stopchar2[5] = '\0';
            stopchar2[6] = '\0';
            stopchar2[7] = '\0';
            stopchar2[8] = '\0';
            stopchar2[9] = '\0';
            stopchar2[10] = '\0';
            stopchar2[11] = '\0';
            stopchar2[12] = '\0';
            stopchar2[13] = '\0';
            stopchar2[14] = '\0';
            stopchar2[15] = '\0';

            str = line;
            //preparazione numeri

            //ciclo suddivisione word istruzioni di programma

            start = 0;
            nElement = 0;

            //ciclo preparazione numeri da un istruzione di programma
            pos = -1;
            end = 0;
            for (int j = 0; j < 10; j++)
            { //10 e' il massimo numero di valori che ci aspetta in una istruzione ossia:   -106.997Y+B3001.075X34.563Z127.108R5.000(G1V)(505)

                start = pos + 1;
                pos = str.IndexOfAny(stopchar, start);
                if (pos == -1)
                {
                    // Unlike checkFileList, the remaining text is stored even when it is empty.
                    stringhe[nElement++] = str.Substring(end);
                    break;
                }

                if (str[pos] == stopchar[10])
                {
                    if (start > 0 && pos > end) stringhe[nElement++] = str.Substring(end, pos - end);
                    //salta la parentisi con word G
                    pos = str.IndexOfAny(stopchar2, pos + 1);
                    if (pos == -1)
                    {
                        //errore no parentesi di chiusura
                        //fine istruzione
                        break;
                    }
                    start = pos;
                    end = pos + 1;
                }
                else
                {
                    if (start > 0)
                    {
                        stringhe[nElement++] = str.Substring(end, (pos - end));
                        end = pos;
                    }
                }
            }
            // The text is set first, so a line that is not a move still returns a record with its
            // line and type 0.
            i.line = str;

            //elaborazione words 
            int nword = 0;
            bool Trovato_Xnew = false;
            bool Trovato_Ynew = false;
            while (nword < nElement)
            {

                try
                {
                    if (stringhe[nword].Contains("G100"))
                    {
                        rapid = false;
                        sarco = false;
                        arco = false;
                        linea = false;
                    }
                    else if (Regex.IsMatch(stringhe[nword], "G0?1(?![0-9])"))
                    {
                        rapid = false;
                        sarco = false;
                        arco = false;
                        linea = true;
                    }
                    else if (Regex.IsMatch(stringhe[nword], "G0?2(?![0-9])"))
                    {
                        rapid = false;
                        sarco = true;
                        arco = false;
                        linea = false;
                    }
                    else if (Regex.IsMatch(stringhe[nword], "G0?3(?![0-9])"))
                    {
                        rapid = false;
                        sarco = false;
                        arco = true;
                        linea = false;
                    }
                    else if (stringhe[nword].Contains("G04") || stringhe[nword].Contains("G4"))
                    {
                        rapid = false;
                        sarco = false;
                        arco = false;
                        linea = false;
                    }
                    else if (stringhe[nword].Contains("G00") || stringhe[nword].Contains("G0"))
                    {
                        rapid = true;
                        sarco = false;
                        arco = false;
                        linea = false;
                    }
                    else if (stringhe[nword].Contains("G"))
                    {
                        rapid = false;
                        sarco = false;
                        arco = false;
                        linea = false;
                    }
                    else if (stringhe[nword].Contains("M"))
                    {
                        rapid = false;
                        sarco = false;
                        arco = false;
                        linea = false;
                    }
                    else if (stringhe[nword].Contains("X"))
                    {
                        double.TryParse(stringhe[nword].Substring(1), out xf);
                        Trovato_Xnew = true;
                    }
                    else if (stringhe[nword].Contains("Y"))
                    {
                        double.TryParse(stringhe[nword].Substring(1), out yf);
                        Trovato_Ynew = true;
                    }
                    else if (stringhe[nword].Contains("Z"))
                    {
                        double.TryParse(stringhe[nword].Substring(1), out zf);
                    }
                    else if (stringhe[nword].Contains("R"))
                    {
                        double.TryParse(stringhe[nword].Substring(1), out R);
                    }
                    else if (stringhe[nword].Contains("F"))
                    {
                        double.TryParse(stringhe[nword].Substring(1), out feed);
                    }
                    nword++;
                }
                catch { }
            }

            //Ignoro se mancano sia la X che la Y
            if (!Trovato_Xnew && !Trovato_Ynew)
            {
                rapid = false;
                sarco = false;
                arco = false;
                linea = false;
            }

            if (rapid)
            {
                double ang = Math.Atan2((yi - yf), (xi - xf));
                i.type = 0;
                i.angoloIni = ang;
                i.angoloFine = ang;
                i.lenght = distLin(xi, yi, xf, yf);
                i.feed = feed;
                i.line = str;
                xi = xf;
                yi = yf;
                zi = zf;
            }
            else if (linea)
            {
                // Here the linear direction is taken from the end point back to the start, as for
                // rapids.
                double ang = Math.Atan2((yi - yf), (xi - xf));
                i.type = 1;
                i.angoloIni = ang;
                i.angoloFine = ang;
                i.lenght = distLin(xi, yi, xf, yf);
                i.feed = feed;
                i.line = str;
                xi = xf;
                yi = yf;
                zi = zf;
            }
            else if (sarco)
            {//02
                System.Drawing.Point cc = new System.Drawing.Point();
                cc = Centro_Raggio(R, xi, xf, yi, yf, 1);
                double yy = yi;
                double yyy=yf;
                double centroY = (cc.Y / 10000f);
                double centroX = (cc.X / 10000f);
                double angIni = Math.Atan2(yy - centroY, xi - centroX);
                double angFin = Math.Atan2(yyy - centroY, xf - centroX);
                if (angIni < angFin) angIni += 2 * Math.PI;
                i.type = 2;
                // Radial angles from the center, with the G2 wrap applied to the start angle only.
                i.angoloIni = angIni;
                i.angoloFine = angFin;
                i.centroX = centroX;
                i.centroY = centroY;
                i.lenght = distArc(R, Math.Abs(angFin - angIni));
                i.feed = feed;
                i.line = str;
                xi = xf;
                yi = yf;
                zi = zf;
            }
            else if (arco)
            {//03
                System.Drawing.Point cc = new System.Drawing.Point();
                cc = Centro_Raggio(R, xi, xf, yi, yf, 0);
                double yy = yi;
                double yyy=yf;
                double centroY = (cc.Y / 10000f);
                double centroX = (cc.X / 10000f);
                double angIni = Math.Atan2(yy - centroY, xi - centroX);
                double angFin = Math.Atan2(yyy - centroY, xf - centroX);
                if (angIni > angFin) angIni -= 2 * Math.PI;
                i.type = 3;
                i.angoloIni = angIni;
                i.angoloFine = angFin;
                i.centroX = centroX;
                i.centroY = centroY;
                i.lenght = distArc(R, Math.Abs(angFin - angIni));
                i.feed = feed;
                i.line = str;
                xi = xf;
                yi = yf;
                zi = zf;
            }
            // The position updates above affect only locals; nothing carries over to the next
            // call.
            return i;
        }

        private void button1_Click(object sender, EventArgs e)
        {
            if (saveFileDialog1.ShowDialog() == DialogResult.OK)
            {
                // Writes the left list, which holds the raw program lines as loaded, one item per
                // line.
                File.WriteAllLines(saveFileDialog1.FileName, listBox1.Items.Cast<string>().ToArray());
            }
        }

        private void openFileDialog1_FileOk(object sender, CancelEventArgs e)
        {

        }

        /// <summary>
        /// Recovers a program from a chosen folder, shows it, and analyses it the same way as
        /// openFileDialog2_FileOk.
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            // An OpenFileDialog used as a folder picker: name checks are off and the placeholder
            // file name is accepted, so only the folder part of the returned path is used below.
            OpenFileDialog openDir = new OpenFileDialog()
            {
                Title = "Seleziona una cartella",
                CheckFileExists = false,
                CheckPathExists = true,
                ValidateNames = false,
                FileName = "Seleziona questa cartella",
                InitialDirectory = Directory.GetCurrentDirectory()
            };
            if (openDir.ShowDialog() == DialogResult.OK)
            {
                listBox1.Items.Clear();
                listBox2.Items.Clear();
                // Whatever ISOtraslate.RecoveryIsoFile returns for the chosen folder becomes the
                // left list and the input of the parser.
                listBox1.Items.AddRange(ISOtraslate.RecoveryIsoFile(Path.GetDirectoryName(openDir.FileName)));
                // The parser reads the lines back from the list, so it analyses exactly what is
                // displayed.
                tracciato = checkFileList(listBox1.Items.Cast<string>().ToArray());
                // End angle of the previous row in degrees; it starts at 0, so the first row's
                // corner column equals its own start angle.
                double ultimoAngolo = 0;
                foreach (var item in tracciato)
                {
                    // Columns: N, type, feed, start and end angle in degrees, end minus start,
                    // start minus the previous end (the corner between segments), and length. A
                    // linear move at 0° after a G2 arc ending at −90° shows a corner of 90.00.
                    listBox2.Items.Add("N" + item.nline + " -> " + item.type + "\t" + item.feed.ToString("0.00")+"\t" + (item.angoloIni * 180.0 / Math.PI).ToString("0.00") + "\t" + (item.angoloFine * 180.0 / Math.PI).ToString("0.00") + "\t" + ((item.angoloFine * 180.0 / Math.PI) - (item.angoloIni * 180.0 / Math.PI)).ToString("0.00") + "\t" + ((item.angoloIni * 180.0 / Math.PI) - ultimoAngolo).ToString("0.00") + "\t" + item.lenght.ToString("0.00"));
                    ultimoAngolo = (item.angoloFine * 180.0 / Math.PI);
                }
            }
        }

        private void saveFileDialog1_FileOk(object sender, CancelEventArgs e)
        {

        }

        private void button3_Click(object sender, EventArgs e)
        {
            // The dialog result is not checked; loading happens in the FileOk handler, which runs
            // only when a file is accepted.
            openFileDialog2.ShowDialog();
        }

        /// <summary>
        /// Loads the chosen file, parses it, and lists one row per segment in the same format as
        /// button2_Click.
        /// </summary>
        private void openFileDialog2_FileOk(object sender, CancelEventArgs e)
        {
            listBox1.Items.Clear();
            listBox2.Items.Clear();
            // The file is read twice: once for display and once by checkFile.
            listBox1.Items.AddRange(File.ReadAllLines(openFileDialog2.FileName));
            tracciato = checkFile(openFileDialog2.FileName);
            double ultimoAngolo = 0;
            foreach (var item in tracciato)
            {
                // Same row format and corner tracking as in button2_Click; keep both in step if
                // the columns change.
                listBox2.Items.Add("N" + item.nline + " -> " + item.type + "\t" + item.feed.ToString("0.00") + "\t" + (item.angoloIni * 180.0 / Math.PI).ToString("0.00") + "\t" + (item.angoloFine * 180.0 / Math.PI).ToString("0.00") + "\t" + ((item.angoloFine * 180.0 / Math.PI) - (item.angoloIni * 180.0 / Math.PI)).ToString("0.00") + "\t" + ((item.angoloIni * 180.0 / Math.PI) - ultimoAngolo).ToString("0.00") + "\t" + item.lenght.ToString("0.00"));
                ultimoAngolo = (item.angoloFine * 180.0 / Math.PI);
            }
        }

        /// <summary>
        /// The button is hidden by the designer. It runs each line of a chosen file through
        /// ISOtraslate.Lookahead and writes the collected output as a new macro file.
        /// </summary>
        private void button4_Click(object sender, EventArgs e)
        {
            if (openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                listBox1.Items.Clear();
                listBox2.Items.Clear();
                // Both 15000-slot arrays are replaced by the arrays that ReadAllLines returns, so
                // their size becomes the file's line count.
                string[] isoFile = new string[15000];
                string[] isoNewFile = new string[15000];
                isoFile = File.ReadAllLines(openFileDialog1.FileName);
                isoNewFile = File.ReadAllLines(openFileDialog1.FileName);
                // Lookahead object from ISOtraslate, built with the arguments 1.5, 30 and 20.
                ISOtraslate.Lookahead look = new ISOtraslate.Lookahead(1.5, 30, 20);
                int c = 0;
                foreach (var item in isoFile)
                {
                    listBox1.Items.Add(item);
                    // Lines are fed one at a time; only when Add returns G01INIT are the lines
                    // from GetLine collected.
                    if (look.Add(item, beldenoISOClass.fLookaheadStep) == ISOtraslate.Lookahead.RESULT.G01INIT)
                    {
                        var lines = look.GetLine();
                        foreach (var line in lines)
                        {
                            listBox2.Items.Add(line);
                            // Output overwrites the second copy from index 0 onward; slots past c
                            // keep the file's own lines.
                            isoNewFile[c++] = line;
                        }
                    }
                }

                // The macro number is read from the file name. "M123.mac" splits into "", "123" and
                // "mac", so the output becomes M2123.mac in the same folder. A name without a number
                // after M makes int.Parse throw.
                int numMacro = int.Parse(Path.GetFileName(openFileDialog1.FileName).Split(new char[] { 'M', '.' })[1]) + 2000;
                FileInfo fInfo = new FileInfo(openFileDialog1.FileName);
                // The new file goes in the same folder as the source, with the path joined by a
                // literal backslash.
                File.WriteAllLines(fInfo.Directory?.ToString() + "\\M" + numMacro + ".mac", isoNewFile);
            }
        }
    }
}
