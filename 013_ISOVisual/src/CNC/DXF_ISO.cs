/*
 * Converts the lines, lightweight polylines, circles and arcs of a DXF drawing into a numbered ISO
 * G-code program; through DXF_Analyzer it can instead just list the layer and color values it
 * meets. DXF2ISO loads the text into fisosrc and walks it two lines at a time with GetLineCouple.
 * Inside the ENTITIES section, each entity reader parses its group codes and appends Entities to
 * objectlist, skipping entities whose layer or color does not match the options. The entities are
 * then chained end to start into objectlistsort, optionally offset sideways by CompensazioneUt
 * with joints at the corners, and emitted as G00/G01/G02/G03 lines between template lines. In tube
 * mode Y becomes a rotary angle and DrawArco splits arcs into G01 chords, and the result is both
 * returned and written beside the source file with an .iso extension.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Threading;
using System.Collections;

namespace CNC
{
    /// <summary>
    /// All parsing and conversion state lives in instance fields, so the entity readers, chaining,
    /// compensation and output steps of one DXF2ISO call pass data to each other through these
    /// fields rather than through parameters.
    /// </summary>
    class DXF_ISO
    {

        #region Variabili

        /// <summary>
        /// Lines of the DXF file being read. DXF_Analyzer and DXF2ISO replace this array with
        /// File.ReadAllLines, and GetLineCouple indexes it directly, so every reader works on
        /// whichever file was loaded last.
        /// </summary>
        string[] fisosrc = new string[1000000];

        /// <summary>
        /// Template lines that DXF2ISO loads from the DXF folder under ApplicationFolder. InitProg
        /// opens the program and EndProg closes it; PreG0 is written before every rapid positioning
        /// move and PostG0 after it.
        /// </summary>
        string[] InitProg = new string[1000];
        string[] EndProg = new string[1000];
        string[] PreG0 = new string[1000];
        string[] PostG0 = new string[1000];
        /// <summary>
        /// Words placed in front of the numbers on each output line. A1Code carries a point's X.
        /// A2Code carries its Y in flat output and QuotaLavY in the tube setup move. A4Code carries
        /// the rotary value in tube output and in the AngoloA move, and RCode carries the signed
        /// arc radius.
        /// </summary>
        string G0Code = "G00";
        string G1Code = "G01";
        string G2Code = "G02";
        string G3Code = "G03";
        string A1Code = "X";
        string A2Code = "Z";
        string A3Code = "C";
        string A4Code = "Y";
        string RCode = "R";

        /// <summary>
        /// Output lines built during translation, without block numbers; the N words are added only
        /// when the file is written, and empty entries are dropped at that stage.
        /// </summary>
        List<string> fileisodst = new List<string>();

        /// <summary>
        /// Distinct layer names (group 8 values) and color values (group 62 values) gathered by
        /// ModuleAnalizer. This class only appends to them, so repeated scans on one instance
        /// accumulate.
        /// </summary>
        public List<string> DXFLayer = new List<string>();
        public List<string> DXFTool = new List<string>();

        /// <summary>
        /// Filled from the value that follows the $ANGDIR and $ANGBASE variables, by AngDirModule
        /// and AngBaseModule.
        /// </summary>
        double AngDir = 0;
        double AngBase = 0;

        /// <summary>
        /// Set true when DXF2ISO produced and wrote a program, and false when the drawing yielded
        /// no entities.
        /// </summary>
        bool esito = false;
        bool traduci = false;
        string[] datastore = new string[10];

        /// <summary>
        /// A 2D point. cc holds the bulge that a polyline vertex carries for the segment starting
        /// at it, and 0 for every other point.
        /// </summary>
        public class mypoint
        {
            public double xx;
            public double yy;
            public double cc;
            public mypoint(double x, double y, double c)
            {
                xx=x;
                yy = y;
                cc = c;
            }

            /// <summary>
            /// Compares only xx and yy, with a strict less-than, so a distance exactly equal to
            /// toll counts as outside. For example, (0,0) and (0.03,0.04) are 0.05 apart and match
            /// at toll 0.1.
            /// </summary>
            public bool inToll(mypoint pp, double toll)
            {
                if (Math.Sqrt(Math.Pow((xx - pp.xx), 2) + Math.Pow((yy - pp.yy), 2)) < toll)
                    return true;
                else
                    return false;
            }

            /// <summary>
            /// Planar Euclidean distance that ignores cc; the output step uses it to find the
            /// nearest chain start.
            /// </summary>
            public double Dist(mypoint pp)
            {
                return Math.Sqrt(Math.Pow((xx - pp.xx), 2) + Math.Pow((yy - pp.yy), 2));
            }
        }
        /// <summary>
        /// One path element. tipo 1 is a line; 2 and 3 are arcs, with 2 given by ArcModule and
        /// PolylineModule to sweeps over 180 degrees and by CircleModule to its half circles. ai
        /// and af hold a line's heading, or an arc's start and end angles, in degrees. inISO marks
        /// an element already emitted. linked means "already placed" during chaining and afterwards
        /// "joined to the element that follows".
        /// </summary>
        public class Entities
        {
            public short tipo;
            public mypoint ini;
            public mypoint fine;
            public mypoint centro;
            public double raggio;
            public bool linked;
            public double ai;
            public double af;
            public double rev;
            public bool inISO;
            /// <summary>
            /// Each entity owns three separate point objects, which copy relies on when it writes
            /// through ini, fine and centro.
            /// </summary>
            public Entities()
            {
                ini = new mypoint(0,0,0);
                fine = new mypoint(0,0,0);
                centro = new mypoint(0, 0, 0);
            }

            /// <summary>
            /// Copies values into this entity's own point objects, so changing a point of either
            /// entity later does not affect the other. The chaining step relies on this to reverse
            /// copies without touching the originals.
            /// </summary>
            public void copy(Entities ee)
            {
                this.tipo = ee.tipo;
                this.ini.xx = ee.ini.xx;
                this.ini.yy = ee.ini.yy;
                this.ini.cc = ee.ini.cc;
                this.fine.xx = ee.fine.xx;
                this.fine.yy = ee.fine.yy;
                this.fine.cc = ee.fine.cc;
                this.centro.xx = ee.centro.xx;
                this.centro.yy = ee.centro.yy;
                this.centro.cc = ee.centro.cc;
                this.raggio = ee.raggio;
                this.linked = ee.linked;
                this.ai = ee.ai;
                this.af = ee.af;
                this.rev = ee.rev;
                this.inISO = ee.inISO;
            }

            /// <summary>
            /// Swaps the start and end coordinates, leaving cc, centro and raggio unchanged. A
            /// line's heading turns by 180 degrees and is wrapped by quadra, so 30 becomes -150; an
            /// arc swaps ai and af instead. Setting rev to 1 makes the G2G3 fallback choose the
            /// other direction for arcs whose centre lies on the chord.
            /// </summary>
            public void Reverse()
            {
                double swap;

                swap = this.ini.xx;
                this.ini.xx = this.fine.xx;
                this.fine.xx = swap;
                swap = this.ini.yy;
                this.ini.yy = this.fine.yy;
                this.fine.yy = swap;

                if (this.tipo == 1)
                {
                    this.ai = quadra(this.ai + 180);
                    this.af = quadra(this.af + 180);
                }
                else
                {
                    swap = this.ai;
                    this.ai = this.af;
                    this.af = swap;

                }
                this.rev = 1;
            }

            /// <summary>
            /// Chooses the arc direction and the sign of the R word. A centre on the left of the
            /// chord on a tipo 3 arc, or on the right on a tipo 2 arc, gives G2G3 = 1; the other
            /// two combinations give -1. sgn is -1 for every tipo 2 arc decided this way.
            /// </summary>
            public void G2G3(out short sgn, out short G2G3)
            {
                double xi = this.ini.xx;
                double xf = this.fine.xx;
                double yi = this.ini.yy;
                double yf = this.fine.yy;
                double xc = this.centro.xx;
                double yc = this.centro.yy;
                double az1 = this.ai;
                double az2 = this.af;

                double dx;
                double dy;
                double ang;
                double dcenx;

                dx = xf - xi; dy = yf - yi;
                ang = Math.Atan2(dy, dx);

                // Projects centro minus ini onto the left normal (-sin, cos) of the chord. For ini
                // (0,0), fine (10,0) and centre (5,3), the chord angle is 0 and dcenx is 3.
                dcenx = -(xc - xi) * Math.Sin(ang) + (yc - yi) * Math.Cos(ang);
                if (Math.Abs(dcenx) < 0.01) dcenx = 0;

                // Offsets under 0.01 were zeroed above, so half circles fall through to the later
                // branches, where rev decides with sgn 1. rev 0 gives 1 and rev 1 gives -1, except
                // that equal ai and af give -1. For CircleModule's first half (centre (5,0), ini
                // (10,0), fine (0,0)), dcenx is 0, and ai 0 < af 180 with rev 0 gives 1.
                if (dcenx > 0 && this.tipo == 3)
                {
                    G2G3 = 1;
                    sgn = 1;
                }
                else if (dcenx > 0 && this.tipo == 2)
                {
                    G2G3 = -1;
                    sgn = -1;
                }

                else if (dcenx < 0 && this.tipo == 3)
                {
                    G2G3 = -1;
                    sgn = 1;
                }
                else if (dcenx < 0 && this.tipo == 2)
                {
                    G2G3 = 1;
                    sgn = -1;
                }

                else if (az1 < az2 && this.rev == 0)
                {
                    G2G3 = 1;
                    sgn = 1;
                }
                else if (az1 < az2 && this.rev == 1)
                {
                    G2G3 = -1;
                    sgn = 1;
                }
                else if (az1 > az2 && this.rev == 0)
                {
                    G2G3 = 1;
                    sgn = 1;
                }
                else
                {
                    G2G3 = -1;
                    sgn = 1;
                }
            }

            /// <summary>
            /// Returns a new entity offset by c to the left of the direction of travel; a negative
            /// c offsets to the right, and this entity is not changed. A line moves along the
            /// normal of its heading, so (0,0)-(10,0) with c = 2 becomes (0,2)-(10,2).
            /// </summary>
            public Entities trasla(double c)
            {
                Entities rett = new Entities();

                if (this.tipo == 1)
                {
                    double ang = this.ai * Math.PI / 180;
                    rett.tipo = this.tipo;
                    rett.ini.xx = this.ini.xx - Math.Sin(ang) * c;
                    rett.ini.yy = this.ini.yy + Math.Cos(ang) * c;
                    rett.ini.cc = this.ini.cc;
                    rett.fine.xx = this.fine.xx - Math.Sin(ang) * c;
                    rett.fine.yy = this.fine.yy + Math.Cos(ang) * c;
                    rett.fine.cc = this.fine.cc;
                    rett.centro.xx = this.centro.xx;
                    rett.centro.yy = this.centro.yy;
                    rett.centro.cc = this.centro.cc;
                    rett.raggio = this.raggio;
                    rett.linked = this.linked;
                    rett.ai = this.ai;
                    rett.af = this.af;
                    rett.rev = this.rev;
                    rett.inISO = this.inISO;
                }
                else
                {
                    double ai, af;
                    short sgn;
                    short G2G3;
                    this.G2G3(out sgn, out G2G3);
                    // An arc's end angles are turned by +90 degrees when it runs with G2G3 1 and
                    // by -90 otherwise, which gives the travel heading at each end. Moving each
                    // point by c along that heading's left normal brings it toward the centre for
                    // G2G3 1 and away from the centre for -1.
                    if (G2G3 == 1)
                    {
                        ai = quadra(90 + this.ai) * Math.PI / 180;
                        af = quadra(90 + this.af) * Math.PI / 180;
                    }
                    else
                    {
                        ai = quadra(-90 + this.ai) * Math.PI / 180;
                        af = quadra(-90 + this.af) * Math.PI / 180;
                    }

                    rett.tipo = this.tipo;
                    rett.ini.xx = this.ini.xx - Math.Sin(ai) * c;
                    rett.ini.yy = this.ini.yy + Math.Cos(ai) * c;
                    rett.ini.cc = this.ini.cc;
                    rett.fine.xx = this.fine.xx - Math.Sin(af) * c;
                    rett.fine.yy = this.fine.yy + Math.Cos(af) * c;
                    rett.fine.cc = this.fine.cc;
                    rett.centro.xx = this.centro.xx;
                    rett.centro.yy = this.centro.yy;
                    rett.centro.cc = this.centro.cc;
                    // Whether the moved start lies outside or inside the original circle decides
                    // whether the radius grows or shrinks by |c|. A radius of 5 moved 2 toward the
                    // centre becomes 3.
                    double dist = this.centro.Dist(rett.ini);
                    if (dist > this.raggio)
                        rett.raggio = this.raggio + Math.Abs(c);
                    else
                        rett.raggio = this.raggio - Math.Abs(c);
                    rett.linked = this.linked;
                    // The returned arc keeps the rotated angles, so offset arcs carry travel
                    // headings in ai and af like lines do, and angolo can compare any two
                    // neighbours.
                    rett.ai = ai * 180 / Math.PI;
                    rett.af = af * 180 / Math.PI;
                    rett.rev = this.rev;
                    rett.inISO = this.inISO;

                    // The message is only a warning; the entity with a zero or negative radius is
                    // still returned and used.
                    if(rett.raggio <=0)
                        MessageBox.Show("Correttore troppo grande");
                }
                return rett;
            }
        }
        /// <summary>
        /// objectlist gets entities in file order. objectlistfirst and objectlistlink split them
        /// into chain ends and elements touched at both ends. objectlistsort holds the chained
        /// order, replaced later by the compensated one. objectlistTemp holds offset copies plus
        /// inserted joints, and objectlistOK keeps a copy of the uncompensated chained order.
        /// </summary>
        List<Entities> objectlist = new List<Entities>();
        List<Entities> objectlistsort = new List<Entities>();
        List<Entities> objectlistfirst = new List<Entities>();
        List<Entities> objectlistlink = new List<Entities>();
        List<Entities> objectlistTemp = new List<Entities>();
        List<Entities> objectlistOK = new List<Entities>();

        /// <summary>
        /// Conversion settings the caller passes to DXF2ISO and DXF_Analyzer.
        /// </summary>
        public struct optionDXF
        {
            public int feed;
            /// <summary>
            /// Tube diameter. Together with QuotaLavY it turns Y into degrees as (y - QuotaLavY) /
            /// (Diametro / 2) * 180 / PI; with Diametro 40 and QuotaLavY 0, a Y of 10 becomes about
            /// 28.65.
            /// </summary>
            public double Diametro;
            public bool Tubolare;
            /// <summary>
            /// Distance below which two end points count as the same point while chaining.
            /// </summary>
            public double tollerance;
            public bool Angolata;
            public double AngoloA;
            /// <summary>
            /// Y level subtracted before the rotary conversion; it is also written after A2Code in
            /// the tube setup move.
            /// </summary>
            public double QuotaLavY;
            /// <summary>
            /// Largest allowed gap between an arc and its chords in DrawArco.
            /// </summary>
            public double Precision;
            public double TempoTorcia;
            /// <summary>
            /// Format string passed to ToString for every number written.
            /// </summary>
            public string fDec;
            public string ApplicationFolder;
            /// <summary>
            /// Signed offset for tool compensation. 0 skips compensation; a positive value offsets
            /// to the left of travel and a negative value to the right.
            /// </summary>
            public double CompensazioneUt;
            /// <summary>
            /// Filters compared with each entity's group 8 and group 62 values; an entity with a
            /// differing value is skipped, while an empty string lets every value through.
            /// </summary>
            public string layer;
            public string tool;

        }
        /// <summary>
        /// The translation step tests this field's Tubolare to choose flat or tube output lines.
        /// The template choice and the setup move use the opt argument instead, and DXF2ISO does
        /// not copy opt into this field.
        /// </summary>
        public optionDXF options = new optionDXF();

        /// <summary>
        /// Orders chain ends by the X of their start, ascending, so objectlistfirst[0] is the
        /// leftmost start.
        /// </summary>
        public class sortOnX : IComparer<Entities>

        {
            public int
               Compare(Entities a, Entities b)
            {
                if (a.ini.xx > b.ini.xx)
                    return 1;
                else if (a.ini.xx < b.ini.xx)
                    return -1;
                else
                    return 0;
            }
        }

        /// <summary>
        /// Last polyline vertex visited by PolylineModule.
        /// </summary>
        mypoint lastPoint = new mypoint(0, 0, 0);
        
        #endregion

        #region Funzioni

        /// <summary>
        /// Wraps an angle in degrees once into (-180, 180]. 190 gives -170 and -180 gives 180, but
        /// 600 only reaches 240, because 360 is subtracted a single time.
        /// </summary>
        public static double quadra(double x)
        {
            if (x > 180)
                return (x - 360);
            else if (x <= -180)
                return x + 360;
            else
                return x;
        }
        /// <summary>
        /// Wraps once into [0, 360]: -30 gives 330, 370 gives 10, and 360 stays 360.
        /// </summary>
        public static double giro(double x)
        {
            if (x > 360)
                return (x - 360);
            else if (x < 0)
                return x + 360;
            else
                return x;
        }
        /// <summary>
        /// The result is in degrees, in (-180, 180]. An x within 1e-10 of zero counts as zero, so
        /// near-vertical vectors take the axis cases instead of dividing by a tiny x.
        /// </summary>
        public double direzione(double x, double y)  //restituisce la direzione di un segmento
        {
            // Atan(1) is PI/4, so rad is the number of radians in one degree.
            double rad = (Math.Atan(1) / 45);
            if (Math.Abs(x) < 1e-10) x = 0;
            if (x == 0 && y == 0)
                return (0);
            else if (x > 0 && y == 0)
                return (0);
            else if (x < 0 && y == 0)
                return (180);
            else if (x == 0 && y > 0)
                return (90);
            else if (x == 0 && y < 0)
                return (-90);
            else
            {
                // Atan(y/x) only spans -90 to 90, so x < 0 adds 180. (-1,1) gives -45 + 180 = 135,
                // and (-1,-1) gives 45 + 180 = 225, which wraps to -135.
                double valore = Math.Atan(y / x) / rad;

                if (x < 0) valore = valore + 180;

                if (valore > 180) valore = valore - 360;
                if (valore < -180) valore = valore + 360;

                return (valore);
            }
        }

        /// <summary>
        /// Turn from the end heading of one objectlistTemp element to the start heading of another,
        /// in (-180, 180]. A positive value is a left turn: a heading of 0 followed by 90 gives
        /// +90. It reads objectlistTemp, whose arcs carry travel headings after trasla.
        /// </summary>
        public double angolo(int index1, int index2)
        {


            return quadra(objectlistTemp[index2].ai - objectlistTemp[index1].af);
        }

        /// <summary>
        /// theta is the central angle of a chord whose sagitta equals errmax; the result is how
        /// many such chords fit in the sweep ang1 - ang2, rounded down. For ray 10 and errmax 0.01,
        /// theta ≈ 0.0894 rad, so a sweep of PI gives 35. A negative sweep gives a negative count.
        /// </summary>
        public short circle_divisor(double errmax, double ray, double ang1, double ang2)
        {
            double theta = 2 * Math.Acos((ray - errmax) / ray);
            return (short)(Math.Floor((ang1 - ang2) / theta));


        }
        /// <summary>
        /// Returns the centre in hundredths, truncated by the int cast, so callers divide by 100
        /// and lose anything below 0.01. con 0 keeps the side given by the sign of rag and con 1
        /// flips it; the positive side is left of the direction from (xi,yi) to (xf,yf).
        /// </summary>
        public Point Centro_Raggio(double rag, double xi, double xf, double yi, double yf, short con)  //restituisce coordinate del centro di un arco dati raggio e coordinate dell'arco stesso
        {


            double r;
            Point output = new Point();

            double dx = xf - xi;
            double dy = yf - yi;
            // ra is half the chord length.
            double ra = Math.Sqrt(dx * dx + dy * dy) / 2;
            // A radius shorter than half the chord is raised to exactly half the chord, keeping
            // its sign, so the centre lands on the chord midpoint. A rag of 0 becomes NaN here and
            // returns (0,0) below, as coincident end points also do.
            if (rag < ra && rag > -ra) rag = rag / Math.Abs(rag) * ra;
            r = rag;
            if (r < 0) r = -r;
            if (!(r >= ra) || ra <= 0)
                return new Point(0, 0);
            else
            {
                double ang1 = Math.Atan2(dy, dx);
                // Projecting the chord onto its own direction gives half its length again, and ym
                // is the distance from the chord midpoint to the centre. For (0,0) to (10,0) with
                // rag 13 and con 0: xm = 5, ym = 12, the centre is (5,12), and the result is
                // (500,1200).
                double xm = (dx * Math.Cos(ang1) + dy * Math.Sin(ang1)) / 2;
                double ym = Math.Sqrt(r * r - xm * xm);
                double sgn;
                if (con == 0)
                    sgn = (rag / Math.Abs(rag));
                else
                    sgn = -(rag / Math.Abs(rag));
                // sgn * ym is applied along the chord's left normal (-sin, cos).
                double x3 = (xm * Math.Cos(ang1) - sgn * ym * Math.Sin(ang1)) + xi;
                double y3 = (sgn * ym * Math.Cos(ang1) + xm * Math.Sin(ang1)) + yi;

                output.X = (int)(x3 * 100);
                output.Y = (int)(y3 * 100);
            }
            
            return output;
        }

        /// <summary>
        /// Writes one arc as G01 chord moves for tube output, converting each point's Y to rotary
        /// degrees as the rapid moves do. The loop starts at the start angle, so its first line
        /// repeats the start point. It steps by (df - dee) / circle_divisor, and a final line lands
        /// exactly on the end angle.
        /// </summary>
        private void DrawArco(double rag, double xi, double xf, double yi, double yf, short con, optionDXF opt)
        {
            float x1, y1, dx2, dy2, rax, ray;
            double xmf;
            double dee, df;
            Point Cpnt = new Point();

            Cpnt = Centro_Raggio(rag, xi, xf, yi, yf, con);
            df = yi;
            dee = yf;
            // rax takes the centre's Y and ray its X; both angles are measured from that centre.
            rax = (float)Cpnt.Y / 100;
            ray = (float)Cpnt.X / 100;
            df = Math.Atan2(df - rax, xi - ray);
            dee = Math.Atan2(dee - rax, xf - ray);
            // For con 1 the start angle is raised by a full turn when it is below the end, so the
            // loop can decrease toward it. For con 0 it is lowered, so the loop can increase.
            if (con == 1 && df < dee) df = df + 6.2831853; // rotazione invertita
            if (con == 0 && df > dee) df = df - 6.2831853; // rotazione invertita
            if (rag < 0)
                rag = -rag;
            x1 = (float)xi;
            y1 = (float)yi;
            if (con == 1)
            {
                // Here df > dee and the divisor is positive, so ang decreases. A sweep smaller
                // than one chord angle gives a divisor of 0 and an infinite step, so the loop
                // makes one pass before the final point.
                for (double ang = df; ang > dee; ang = ang - (df - dee) / circle_divisor(opt.Precision, rag, df, dee))
                {
                    xmf = ray + rag * Math.Cos(ang);
                    dx2 = (float)xmf;
                    xmf = rax + rag * Math.Sin(ang);
                    dy2 = (float)xmf;
                    fileisodst.Add(G1Code + A1Code + dx2.ToString(opt.fDec) + A4Code + ((180 * ((dy2 - opt.QuotaLavY) / (opt.Diametro / 2))) / Math.PI).ToString(opt.fDec));
                    x1 = dx2;
                    y1 = dy2;
                }
                xmf = ray + rag * Math.Cos(dee);
                dx2 = (float)xmf;
                xmf = rax + rag * Math.Sin(dee);
                dy2 = (float)xmf;
                fileisodst.Add(G1Code + A1Code + dx2.ToString(opt.fDec) + A4Code + ((180 * ((dy2 - opt.QuotaLavY) / (opt.Diametro / 2))) / Math.PI).ToString(opt.fDec));
                x1 = dx2;
                y1 = dy2;
            }
            else
            {
                // df < dee gives a negative sweep and a divisor of at most -1, so the quotient is
                // positive and ang rises toward dee.
                for (double ang = df; ang < dee; ang = ang + (df - dee) / circle_divisor(opt.Precision, rag, df, dee))
                {
                    xmf = ray + rag * Math.Cos(ang);
                    dx2 = (float)xmf;
                    xmf = rax + rag * Math.Sin(ang);
                    dy2 = (float)xmf;
                    fileisodst.Add(G1Code + A1Code + dx2.ToString(opt.fDec) + A4Code + ((180 * ((dy2 - opt.QuotaLavY) / (opt.Diametro / 2))) / Math.PI).ToString(opt.fDec));
                    x1 = dx2;
                    y1 = dy2;
                }
                xmf = ray + rag * Math.Cos(dee);
                dx2 = (float)xmf;
                xmf = rax + rag * Math.Sin(dee);
                dy2 = (float)xmf;
                fileisodst.Add(G1Code + A1Code + dx2.ToString(opt.fDec) + A4Code + ((180 * ((dy2 - opt.QuotaLavY) / (opt.Diametro / 2))) / Math.PI).ToString(opt.fDec));
                x1 = dx2;
                y1 = dy2;
            }
        }
        #endregion

        #region Funzioni Analisi DXF in generale

        /// <summary>
        /// Makes the same decision as Entities.G2G3 but takes the entity as an argument; the
        /// translation step uses it to choose the G2 or G3 word and the sign of R.
        /// </summary>
        public void G2G3Radius(Entities ee, out short sgn, out short G2G3)
        {
            double xi = ee.ini.xx;
            double xf = ee.fine.xx;
            double yi = ee.ini.yy;
            double yf = ee.fine.yy;
            double xc = ee.centro.xx;
            double yc = ee.centro.yy;
            double az1 = ee.ai;
            double az2 = ee.af;


            double dx;
            double dy;
            double ang;
            double dcenx;

            dx = xf - xi; dy = yf - yi;
            ang = Math.Atan2(dy, dx);

            dcenx = -(xc - xi) * Math.Sin(ang) + (yc - yi) * Math.Cos(ang);
            if (Math.Abs(dcenx) < 0.01) dcenx = 0;


            if (dcenx > 0 && ee.tipo == 3)
            {
                G2G3 = 1;
                sgn = 1;
            }
            else if (dcenx > 0 && ee.tipo == 2)
            {
                G2G3 = -1;
                sgn = -1;
            }
            else if (dcenx < 0 && ee.tipo == 3)
            {
                G2G3 = -1;
                sgn = 1;
            }
            else if (dcenx < 0 && ee.tipo == 2)
            {
                G2G3 = 1;
                sgn = -1;
            }
            else if (az1 < az2 && ee.rev == 0)
            {
                G2G3 = 1;
                sgn = 1;
            }
            else if (az1 < az2 && ee.rev == 1)
            {
                G2G3 = -1;
                sgn = 1;
            }
            else if (az1 > az2 && ee.rev == 0)
            {
                G2G3 = 1;
                sgn = 1;
            }
            else
            {
                G2G3 = -1;
                sgn = 1;
            }


        }

        
        /// <summary>
        /// Scan that only records layer and color values. After the pair "2"/"ENTITIES" it calls
        /// ModuleAnalizer at each LINE, LWPOLYLINE, CIRCLE or ARC, and ignores the index
        /// ModuleAnalizer returns, so the outer loop still steps through the entity's pairs itself.
        /// </summary>
        public void DXF_Analyzer(string filename, optionDXF opt)
        {
            string com1, com2;
            long riga = 0;

            com1 = "0";
            com2 = "0";

            fisosrc = File.ReadAllLines(filename);
            bool inENTITIES = false;

            # region DXF
            // Each pair is taken as a group code line followed by its value line, counted from the
            // file's first line. The loop stops at the value "EOF"; without one, GetLineCouple
            // runs past the end of fisosrc and throws.
            do
            {
                if (com1 == "2" && com2 == "ENTITIES")
                    inENTITIES = true;
                if (inENTITIES)
                {
                    if (com1 == "0" && com2 == "LINE")
                    {
                        ModuleAnalizer(riga, opt);
                    }
                    else if (com1 == "0" && com2 == "LWPOLYLINE")
                    {
                        ModuleAnalizer(riga, opt);
                    }
                    else if (com1 == "0" && com2 == "CIRCLE")
                    {
                        ModuleAnalizer(riga, opt);
                    }
                    else if (com1 == "0" && com2 == "ARC")
                    {
                        ModuleAnalizer(riga, opt);
                    }
                }
                // riga always points at the pair after the one just tested, which is where the
                // entity readers start reading.
                riga = GetLineCouple(riga, out com1, out com2);
            } while (com2 != "EOF");

            #endregion
        }
        #endregion

        #region Funzioni Analisi DXF->ISO

        /// <summary>
        /// Runs the whole conversion (read, chain, optionally compensate, translate, number, write)
        /// and returns the numbered program. When no entity passed the filters, it returns a single
        /// "  " entry.
        /// </summary>
        public string[] DXF2ISO(string filename, optionDXF opt)
        {
            string com1, com2;
            long riga = 0;
            com1 = "0";
            com2 = "0";

            fisosrc = File.ReadAllLines(filename);
            fileisodst.Clear();

            // The templates are read on every call; File.ReadAllLines throws if one of them is
            // missing, before the drawing is parsed.
            if (opt.Tubolare)
            {
                InitProg = File.ReadAllLines(opt.ApplicationFolder + "\\DXF\\InitProgTubo.iso");
                EndProg = File.ReadAllLines(opt.ApplicationFolder + "\\DXF\\EndProgTubo.iso");
            }
            else
            {
                InitProg = File.ReadAllLines(opt.ApplicationFolder + "\\DXF\\InitProg.iso");
                EndProg = File.ReadAllLines(opt.ApplicationFolder + "\\DXF\\EndProg.iso");
            }

            PreG0 = File.ReadAllLines(opt.ApplicationFolder + "\\DXF\\PreG0.iso");
            PostG0 = File.ReadAllLines(opt.ApplicationFolder + "\\DXF\\PostG0.iso");

            objectlist.Clear();

            bool inENTITIES = false;

            #region DXF
            // Same pair walk as DXF_Analyzer, but each entity type has its own reader that appends
            // to objectlist. The header variable checks sit inside the ENTITIES branch, so they
            // only act on pairs met after "2"/"ENTITIES".
            do
            {
                if (com1 == "2" && com2 == "ENTITIES")
                    inENTITIES = true;
                if (inENTITIES)
                {
                    if (com1 == "9" && com2 == "$ANGDIR")
                    {
                        AngDirModule(riga, opt);
                    }
                    if (com1 == "9" && com2 == "$ANGBASE")
                    {
                        AngBaseModule(riga, opt);
                    }

                    if (com1 == "0" && com2 == "LINE")
                    {
                        LineModule(riga, opt);
                    }
                    else if (com1 == "0" && com2 == "LWPOLYLINE")
                    {
                        PolylineModule(riga, opt);
                    }
                    else if (com1 == "0" && com2 == "CIRCLE")
                    {
                        CircleModule(riga, opt);
                    }
                    else if (com1 == "0" && com2 == "ARC")
                    {
                        ArcModule(riga, opt);
                    }
                }
                riga = GetLineCouple(riga, out com1, out com2);
            } while (com2 != "EOF");

            #endregion

            #region ISO

            string appoggio = String.Empty;

            // With no entities, the else branch returns without writing any .iso file.
            if (objectlist.Count > 0)
            {
                objectlistsort.Clear();
                objectlistfirst.Clear();
                objectlistlink.Clear();

                // indexmax_x stays 0, so chaining is seeded with the first element of the sorted
                // list.
                int indexmax_x = 0;


                #region Ordinazione
                // ORDINE
                long app3;

                // Classifies each entity by how many of its ends touch another within tollerance.
                // With A from (0,0) to (10,0) and B from (10,0) to (10,5), A's start is free, so A
                // is stored as is. B's start meets A but its end is free, so B reversed to
                // (10,5)-(10,0) is stored too. An open chain puts both ends in objectlistfirst,
                // while a closed loop's members all go to objectlistlink.
                for (int i = 0; i < objectlist.Count; i++)
                {

                    Entities ent = new Entities();
                    // The copy is taken before the flag is set, so it carries linked false.
                    ent.copy(objectlist[i]);

                    // Marking the entity itself stops FindIndex from matching it against its own
                    // ends; the flag is reset after the two searches.
                    objectlist[i].linked = true;
                    int app = objectlist.FindIndex(aa => ((aa.fine.inToll(ent.ini, opt.tollerance) || aa.ini.inToll(ent.ini, opt.tollerance)) && !aa.linked));

                    if (app == -1)
                    {

                        objectlistfirst.Add(ent);
                    }

                    else
                    {
                        app = objectlist.FindIndex(aa => ((aa.fine.inToll(ent.fine, opt.tollerance) || aa.ini.inToll(ent.fine, opt.tollerance)) && !aa.linked));
                        if (app == -1)
                        {
                            // A chain end whose far end is free is reversed so that its free end
                            // becomes the chain's start.
                            ent.Reverse();
                            objectlistfirst.Add(ent);
                        }
                        else
                            objectlistlink.Add(ent);
                        
                    }
                    objectlist[i].linked = false;
                }
                // Sorting by start X makes chaining begin at the leftmost chain end. When there
                // are no free ends (only closed loops), it starts from objectlistlink[0] instead.
                sortOnX sorter = new sortOnX();
                objectlistfirst.Sort(sorter);

                Entities app2 = new Entities();

                if (objectlistfirst.Count > 0)
                {
                    app2.copy(objectlistfirst[indexmax_x]);
                    objectlistsort.Add(app2);
                    objectlistfirst[indexmax_x].linked = true;
                }
                else
                {
                    app2.copy(objectlistlink[indexmax_x]);
                    objectlistsort.Add(app2);
                    objectlistlink[indexmax_x].linked = true;
                }

                // Grows objectlistsort until it holds as many elements as objectlist. Each pass
                // first looks in objectlistlink, then in objectlistfirst, for an unused element
                // touching the end of the last placed one. The previous element is marked linked
                // to record the join.
                while (objectlist.Count != objectlistsort.Count)
                {


                    Entities app = new Entities();

                    // app refers to the last placed element itself, not to a copy.
                    app = objectlistsort[objectlistsort.Count - 1];

                    // In objectlistsort, linked = true now means "joined to the next element"; in
                    // objectlistfirst and objectlistlink it means "already placed". This loop sets
                    // both meanings.
                    app3 = objectlistlink.FindIndex(aa => ((aa.ini.inToll(app.fine, opt.tollerance) || aa.fine.inToll(app.fine, opt.tollerance)) && !aa.linked));

                    // Nothing in objectlistlink continues the chain, so the chain ends are tried;
                    // a match there is the tail that finishes the current open chain.
                    if (app3 == -1)
                    {
                        app3 = objectlistfirst.FindIndex(aa => ((aa.ini.inToll(app.fine, opt.tollerance) || aa.fine.inToll(app.fine, opt.tollerance)) && !aa.linked));

                        if (app3 > -1)
                        {
                            Entities app4 = new Entities();
                            app4.copy(objectlistfirst[(int)app3]);
                            if (app4.fine.inToll(app.fine, opt.tollerance))
                                app4.Reverse();
                            objectlistsort.Add(app4);
                            objectlistfirst[(int)app3].linked = true;
                            objectlistsort[objectlistsort.Count - 2].linked = true;

                        }
                        // Whether or not a tail was found, the next unused chain end, if any, is
                        // placed as a new chain's start without marking a join. One pass can
                        // therefore add two elements.
                        app3 = objectlistfirst.FindIndex(aa => !aa.linked);
                        if (app3 > -1)
                        {
                            Entities app4 = new Entities();
                            app4.copy(objectlistfirst[(int)app3]);
                            objectlistsort.Add(app4);
                            objectlistfirst[(int)app3].linked = true;
                        }
                        else
                        {

                            // With no chain ends left, any unused element of objectlistlink starts
                            // the next chain, which is how further closed loops are reached.
                            app3 = objectlistlink.FindIndex(aa => !aa.linked);
                            if (app3 > -1)
                            {
                                Entities app4 = new Entities();
                                app4.copy(objectlistlink[(int)app3]);
                                objectlistsort.Add(app4);
                                objectlistlink[(int)app3].linked = true;
                            }
                        }
                    }

                    else
                    {
                        Entities app1 = new Entities();
                        //l'ordine: ini partenza fine arrivo deve essere rispettato per cui si controlla quale parte tocca il precedente e se necessario il segmento in oggetto viene ribaltato

                        app1.copy(objectlistlink[(int)app3]);

                        if (app1.fine.inToll(app.fine, opt.tollerance))
                            app1.Reverse();

                        objectlistsort.Add(app1);
                        objectlistlink[(int)app3].linked = true;
                        // Only the element before the new one is marked, so every chain's last
                        // element keeps linked false; compensation and output rely on this to find
                        // chain boundaries.
                        objectlistsort[objectlistsort.Count - 2].linked = true;
                    }
                }
                // objectlistOK gets separate copies, so compensation, which replaces
                // objectlistsort, leaves this uncompensated order unchanged.
                objectlistOK.Clear();
                for (int i = 0; i < objectlistsort.Count; i++)
                {
                    Entities newobj = new Entities();
                    newobj.copy(objectlistsort[i]);
                    objectlistOK.Add(newobj);
                }


                #endregion
                #region Compensazione

                // inclosed records whether the final element ends within 0.1 of the first start.
                if (!(opt.CompensazioneUt == 0))
                {
                    bool inclosed = false;
                    if (objectlistsort[objectlistsort.Count - 1].fine.inToll(objectlistsort[0].ini, 0.1))
                        inclosed = true;
                    else
                        inclosed = false;


                    objectlistTemp.Clear();

                    // Offsets are computed from the chained geometry, and the copies keep their
                    // linked flags, so chain boundaries carry over into objectlistTemp.
                    for (int j = 0; j < objectlistsort.Count; j++)
                    {
                        Entities newent = new Entities();
                        newent = objectlistsort[j].trasla(opt.CompensazioneUt);
                        objectlistTemp.Add(newent);
                    }

                    // index1 tracks, in objectlistsort, the same element that j points to in
                    // objectlistTemp; j also jumps over inserted joints, index1 does not.
                    // indexstart and indexsi1 hold the current chain's first element in each list.
                    int index1 = 0;
                    int index2 = 0;
                    int indexstart = 0;
                    int indexsi1 = 0;

                    // The loop re-reads Count, so joints inserted during the pass extend it.
                    for (int j = 0; j < objectlistTemp.Count; j++)
                    {

                        // The successor is the next element inside a chain. At a chain's last
                        // element it is the chain's first element, so a closed chain's closing
                        // corner is treated as well.
                        if (!objectlistTemp[j].linked)
                            index2 = indexstart;
                        else
                            index2 = j + 1;

                        // Offset ends still within 0.1 of each other, as at tangent joins, need
                        // nothing. Otherwise the corner is either an outer one, bridged by a new
                        // arc, or an inner one, where the neighbours are trimmed to meet.
                        if (!objectlistTemp[j].fine.inToll(objectlistTemp[index2].ini, 0.1))
                        {
                            // An open chain, whose original last end does not touch its first
                            // start within 0.1, gets no closing joint between end and start; the
                            // next chain still starts after it, as at the end of this loop.
                            if (index2 == indexstart && !objectlistsort[index1].fine.inToll(objectlistsort[indexsi1].ini, 0.1))
                            {
                                indexstart = j + 1;
                                indexsi1 = index1 + 1;
                                index1 = index1 + 1;
                                continue;
                            }
                            // Outer corner test: a left (positive) offset with a right turn, or a
                            // right offset with a left turn, leaves a gap between the offset ends.
                            if (objectlistTemp[j].tipo == 1 && objectlistTemp[index2].tipo == 1)  //SEGUENTE e PRECEDENTE SONO LINEE
                            {
                                if ((opt.CompensazioneUt > 0 && angolo(j, index2) < 0) || (opt.CompensazioneUt < 0 && angolo(j, index2) > 0))

                                // Se le compensazioni vanno o in senso opposto o nello stesso senso x gli angoli vari ESTERNI =>  inserimento tratto C-E da fare con un arco
                                {
                                    // The bridge is a tipo 3 arc of radius |CompensazioneUt|
                                    // centred on the original corner objectlistsort[index1].fine.
                                    // Its ini and fine are the same point objects as the
                                    // neighbours' ends, not copies, and its ai and af take the
                                    // neighbours' end and start headings.
                                    Entities newelement = new Entities();
                                    newelement.tipo = 3;
                                    newelement.ini = objectlistTemp[j].fine;
                                    newelement.fine = objectlistTemp[index2].ini;
                                    newelement.centro = objectlistsort[index1].fine;
                                    newelement.raggio = Math.Abs(opt.CompensazioneUt);
                                    newelement.ai = objectlistTemp[j].af;
                                    newelement.af = objectlistTemp[index2].ai;
                                    newelement.rev = 0;
                                    // At a chain's closing corner, the joint becomes the chain's
                                    // last element with linked false, while the element before it
                                    // is now marked as joined.
                                    if (index2 == indexstart)
                                        newelement.linked = false;
                                    else
                                        newelement.linked = true;
                                   
                                    objectlistTemp[j].linked = true;
                                    // The pre-increment inserts the joint right after j and moves
                                    // j onto it, so the loop's own increment steps past it.
                                    objectlistTemp.Insert(++ j, newelement);
                                }
                                else if ((opt.CompensazioneUt > 0 && angolo(j, index2) > 0) || (opt.CompensazioneUt < 0 && angolo(j, index2) < 0))  ///METODO "LATERALE" DA ANGOLI >180?
                                {
                                    // Inner corner between lines: the first line's end moves back
                                    // along its heading by |CompensazioneUt| / tan((180 - |turn|)
                                    // / 2), and the next start is set to that point. Example:
                                    // offset 2 on (0,0)-(10,0)-(10,10) gives (0,2)-(10,2) and
                                    // (8,0)-(8,10). The 90-degree left turn gives 2, so the end
                                    // moves from (10,2) to (8,2), which becomes the next start.
                                    double tratto1 = objectlistTemp[j].af * Math.PI / 180;
                                    double tratto2 = ((180 - Math.Abs(angolo(j, index2))) / 2) * Math.PI / 180;
                                    double c = Math.Abs(opt.CompensazioneUt)/Math.Tan(tratto2);
                                    objectlistTemp[j].fine.xx = objectlistTemp[j].fine.xx + Math.Cos(tratto1) * (-c);  //comportamento particolare x interno/esterno fase positiva e doppio ==
                                    objectlistTemp[j].fine.yy = objectlistTemp[j].fine.yy + Math.Sin(tratto1) * (-c);
                                    objectlistTemp[index2].ini.xx = objectlistTemp[j].fine.xx;
                                    objectlistTemp[index2].ini.yy = objectlistTemp[j].fine.yy;
                                }
                            }
                            else if ((objectlistTemp[j].tipo == 1 && objectlistTemp[index2].tipo != 1) || (objectlistTemp[j].tipo != 1 && objectlistTemp[index2].tipo == 1))  //SEGUENTE o PRECEDENTE SONO ARCHI
                            {
                                if ((opt.CompensazioneUt > 0 && angolo(j, index2) < 0) || (opt.CompensazioneUt < 0 && angolo(j, index2) > 0))
                                // Se le compensazioni vanno o in senso opposto o nello stesso senso x gli angoli vari ESTERNI =>  inserimento tratto C-E da fare con un arco
                                {
                                    Entities newelement = new Entities();
                                    newelement.tipo = 3;
                                    newelement.ini = objectlistTemp[j].fine;
                                    newelement.fine = objectlistTemp[index2].ini;
                                    newelement.centro = objectlistsort[index1].fine;
                                    newelement.raggio = Math.Abs(opt.CompensazioneUt);
                                    newelement.ai = objectlistTemp[j].af;
                                    newelement.af = objectlistTemp[index2].ai;
                                    newelement.rev = 0;
                                    if (index2 == indexstart)
                                        newelement.linked = false;
                                    else
                                        newelement.linked = true;
                                    objectlistTemp[j].linked = true;
                                    objectlistTemp.Insert(++j, newelement);
                                }
                                else if ((opt.CompensazioneUt > 0 && angolo(j, index2) > 0) || (opt.CompensazioneUt < 0 && angolo(j, index2) < 0))  ///METODO "LATERALE" DA ANGOLI >180?
                                {
                                    // Inner corner with an arc on one side: c = CompensazioneUt *
                                    // tan(turn / 2) is positive in both accepted sign cases and is
                                    // applied back along element j's end heading. For an offset of
                                    // 2 and a 60-degree turn, c ≈ 1.155, the same as the line-line
                                    // formula gives.
                                    double tratto1 = objectlistTemp[j].af * Math.PI / 180;
                                    double tratto2 = (angolo(j, index2)) / 2 * Math.PI / 180;
                                    double c = opt.CompensazioneUt * Math.Tan(tratto2);
                                    objectlistTemp[j].fine.xx = objectlistTemp[j].fine.xx + Math.Cos(tratto1) * (-c);
                                    objectlistTemp[j].fine.yy = objectlistTemp[j].fine.yy + Math.Sin(tratto1) * (-c);
                                    objectlistTemp[index2].ini.xx = objectlistTemp[j].fine.xx;
                                    objectlistTemp[index2].ini.yy = objectlistTemp[j].fine.yy;
                                    // The moved end can change an arc's sweep across half a turn.
                                    // drot is the sweep from the old start to the new end around
                                    // the centre, in the original element's direction, wrapped
                                    // into [0, 360]. Above 180 degrees tipo becomes 2 and below it
                                    // becomes 3; a line keeps tipo 1.
                                    double angold = Math.Atan2(objectlistTemp[j].ini.yy - objectlistTemp[j].centro.yy, objectlistTemp[j].ini.xx - objectlistTemp[j].centro.xx);
                                    double angn = Math.Atan2(objectlistTemp[j].fine.yy - objectlistTemp[j].centro.yy, objectlistTemp[j].fine.xx - objectlistTemp[j].centro.xx);
                                    objectlistsort[index1].G2G3(out short sgn, out short G2G3);
                                    // Example: with G2G3 -1 and +100 degrees from the start angle
                                    // to the new end angle, giro(-100) gives 260, so a tipo 3 arc
                                    // becomes tipo 2.
                                    double drot = giro(G2G3 * (angn - angold) * 180 / Math.PI) * Math.PI / 180;
                                    if (objectlistTemp[j].tipo == 2 && drot < Math.PI)
                                        objectlistTemp[j].tipo = 3;
                                    if (objectlistTemp[j].tipo == 3 && drot > Math.PI)
                                        objectlistTemp[j].tipo = 2;
                                }
                            }
                            else
                            {
                                
                                // Both neighbours here are arcs.
                                if ((opt.CompensazioneUt > 0 && angolo(j, index2) < 0) || (opt.CompensazioneUt < 0 && angolo(j, index2) > 0))
                                // Se e la compensazioni va in senso opposto x angoli vari ESTERNI =>  inserimento tratto tra le rette da fare con un arco; altrimenti si incrociano le calcolando l' E e C ESTERNI per ogni singolo tratto
                                {
                                    Entities newelement = new Entities();
                                    newelement.tipo = 3;
                                    newelement.ini = objectlistTemp[j].fine;
                                    newelement.fine = objectlistTemp[index2].ini;
                                    newelement.centro = objectlistsort[index1].fine;
                                    newelement.raggio = Math.Abs(opt.CompensazioneUt);
                                    newelement.ai = objectlistTemp[j].af;
                                    newelement.af = objectlistTemp[index2].ai;
                                    newelement.rev = 0;
                                    if (index2 == indexstart)
                                        newelement.linked = false;
                                    else
                                        newelement.linked = true;
                                    objectlistTemp[j].linked = true;
                                    objectlistTemp.Insert(++j, newelement);
                                }
                                else if ((opt.CompensazioneUt > 0 && angolo(j, index2) > 0) || (opt.CompensazioneUt < 0 && angolo(j, index2) < 0))
                                {
                                    // Inner corner between two arcs. Each offset circle is written
                                    // as x² + y² + x1·x + y1·y + c = 0; subtracting the two gives
                                    // the line x = m·y + q, and substituting back gives a
                                    // quadratic in y. For centres (0,0) and (6,0), both of radius
                                    // 5: m = 0, q = 3, y = ±4, and the '+' root (3,4) becomes the
                                    // shared point.
                                    double x1 = -2 * objectlistTemp[j].centro.xx;
                                    double y1 = -2 * objectlistTemp[j].centro.yy;
                                    double c = Math.Pow(objectlistTemp[j].centro.xx, 2) + Math.Pow(objectlistTemp[j].centro.yy, 2) - Math.Pow(objectlistTemp[j].raggio, 2);
                                    double x2 = -2 * objectlistTemp[index2].centro.xx;
                                    double y2 = -2 * objectlistTemp[index2].centro.yy;
                                    double cp = Math.Pow(objectlistTemp[index2].centro.xx, 2) + Math.Pow(objectlistTemp[index2].centro.yy, 2) - Math.Pow(objectlistTemp[index2].raggio, 2);

                                    


                                    // Centres with equal X make x1 - x2 zero, and circles that do
                                    // not cross make the square root negative; in either case the
                                    // computed coordinates are not finite.
                                    double m =  -(y1 - y2)/ (x1 - x2);
                                    double q = -(c - cp) / (x1 - x2);
                                    double a = m * m + 1;
                                    double bb = 2 * m * q + x1 * m + y1;
                                    double cc = q*q + x1 * q + c;
                                    double y11 = (- bb + Math.Sqrt(bb*bb-4*a*cc))/(2*a);
                                    double y12 = (-bb - Math.Sqrt(bb * bb - 4 * a * cc)) / (2 * a);
                                    double x11 = m * y11 + q;
                                    double x12 = m * y12 + q;

                                    objectlistTemp[j].fine.xx = x11;
                                    objectlistTemp[j].fine.yy = y11;
                                    objectlistTemp[index2].ini.xx = objectlistTemp[j].fine.xx;
                                    objectlistTemp[index2].ini.yy = objectlistTemp[j].fine.yy;




                                    double angold = Math.Atan2(objectlistTemp[j].ini.yy - objectlistTemp[j].centro.yy, objectlistTemp[j].ini.xx - objectlistTemp[j].centro.xx);
                                    double angn = Math.Atan2(objectlistTemp[j].fine.yy - objectlistTemp[j].centro.yy, objectlistTemp[j].fine.xx - objectlistTemp[j].centro.xx);
                                    objectlistsort[index1].G2G3(out short sgn, out short G2G3);
                                    double drot = giro(G2G3 * (angn - angold) * 180 / Math.PI) * Math.PI / 180;
                                    if (objectlistTemp[j].tipo == 2 && drot < Math.PI)
                                        objectlistTemp[j].tipo = 3;
                                    if (objectlistTemp[j].tipo == 3 && drot > Math.PI)
                                        objectlistTemp[j].tipo = 2;
                                }
                            }
                        }
                        // After the element that closes a chain (possibly followed by its joint),
                        // the next chain begins at j + 1 in objectlistTemp and at index1 + 1 in
                        // objectlistsort.
                        if (index2 == indexstart)
                        {
                            indexstart = j + 1;
                            indexsi1 = index1+1;
                        }
                        index1 = index1 + 1;
                    }

                    // From here on, objectlistsort holds the compensated path, joints included.
                    objectlistsort.Clear();

                    for (int j = 0; j < objectlistTemp.Count; j++)
                    {
                        Entities newobj = new Entities();
                        newobj.copy(objectlistTemp[j]);
                        objectlistsort.Add(newobj);
                    }
            
                }
                #endregion
                #region Traduzione

                int max_x;
                int min_x;
                int next_line = 0;
                double d;
                double dist;
                int pos;

                mypoint point = new mypoint(0, 0, 0);

                // Output starts with InitProg. The angled option adds a G00 move of A4Code to
                // AngoloA, and tube mode adds a G00 move of A2Code to QuotaLavY, both before the
                // first PreG0 block.
                fileisodst.AddRange(InitProg);

                // Angular program
                if (opt.Angolata)
                    fileisodst.Add(G0Code + A4Code + opt.AngoloA.ToString(opt.fDec));

                // Tube program
                if (opt.Tubolare)
                    fileisodst.Add(G0Code + A2Code + opt.QuotaLavY.ToString(opt.fDec));
                // This opens the first rapid block; the move itself is written once the first
                // chain is chosen below.
                fileisodst.AddRange(PreG0);

                #region Riordino

                //Inizio primo tratto
                max_x = 0;
                // Finds the element whose start is nearest to (0,0), keeping the earliest one on
                // ties. If none is closer than 1e7, index 0 is used.
                min_x = 0;
                d = 1e7;
                point = new mypoint(0, 0, 0);
                for (int i = 0; i < objectlistsort.Count; i++)
                {
                    if ((dist = point.Dist(objectlistsort[i].ini)) < d)
                    {
                        min_x = i;
                        d = dist;
                    }
                }

                // next group of objects

                pos = min_x;

                // Walks back to the start of that element's chain, since the nearest earlier
                // element with linked false ends the previous chain. With flags [T,F,T,T,F] and
                // the nearest element at 3, pos stops at 1 and the chain starts at 2.
                while ((pos -= 1) >= 0)
                {
                    if (objectlistsort[pos].linked == false) break;
                }

                if (pos < 0)
                    min_x = 0;
                else
                    min_x = pos + 1;

                // Walks forward to the chain's last element, the first one with linked false; in
                // the same example max_x is 4.
                pos = min_x - 1;

                while ((objectlistsort[pos += 1].linked == true)) ;
                max_x = pos;

                // The chain nearest the origin is held back and cut last. next_line keeps its
                // start and num_first its length minus one, and its elements are marked inISO so
                // the searches skip them.
                next_line = min_x;
                for (int j = min_x; j <= max_x; j++) objectlistsort[j].inISO = true;
                d = 1e7;
                int max_x2 = max_x;
                int num_first = max_x - min_x;
                min_x = -1;

                // Looks for the start of the multi-element chain nearest to the held-back chain's
                // end. After each candidate, the inner while moves j to that chain's last element,
                // so only chain starts are measured. Single elements have linked false and are
                // reached only by the fallback.
                for (int j = 0; j < objectlistsort.Count; j++)
                {
                    if ((!objectlistsort[j].inISO) && (objectlistsort[j].linked))
                    {
                        if ((dist = objectlistsort[max_x2].fine.Dist(objectlistsort[j].ini)) < d)
                        {
                            min_x = j;
                            d = dist;
                        }
                        while(objectlistsort[j += 1].linked);
                    }
                }

                // The fallback measures every element not yet emitted. When nothing is left, the
                // held-back chain is the only chain: it is cut first, and next_line and num_first
                // become -1, so the main loop covers every element and the final section is
                // skipped.
                if (min_x == -1)
                {
                    for (int i = 0; i < objectlistsort.Count; i++)
                    {
                        if (!objectlistsort[i].inISO)
                        {
                            if ((dist = objectlistsort[max_x2].fine.Dist(objectlistsort[i].ini)) < d)
                            {
                                min_x = i;
                                d = dist;
                            }
                        }
                        // This check runs on the loop's last pass, after any candidate would
                        // already have been found.
                        if (min_x == -1 && i == objectlistsort.Count - 1)
                        {
                            min_x = next_line;
                            next_line = -1;
                            num_first = -1;
                        }
                    }
                }

                // Marking the chosen element as emitted keeps later nearest-start searches from
                // picking it again.
                objectlistsort[min_x].inISO = true;

                // Flat output writes X and the A2Code word from xx and yy. Tube output converts Y
                // to rotary degrees: with Diametro 50 and QuotaLavY 0, a Y of 39.27 gives 39.27 /
                // 25 * 180 / PI ≈ 90.
                if (!options.Tubolare)
                    fileisodst.Add(G0Code + A1Code + objectlistsort[min_x].ini.xx.ToString(opt.fDec) + A2Code + objectlistsort[min_x].ini.yy.ToString(opt.fDec));
                else
                    fileisodst.Add(G0Code + A1Code + objectlistsort[min_x].ini.xx.ToString(opt.fDec) + A4Code +
                                    (((objectlistsort[min_x].ini.yy - opt.QuotaLavY) / (opt.Diametro / 2) * 180) / Math.PI).ToString(opt.fDec));

                fileisodst.AddRange(PostG0);

                // Emits every element except the held-back chain, in list order through min_x++,
                // so each chain is cut in its stored direction. When the element just cut had
                // linked false, its chain is finished; a new start is chosen nearest to its end
                // and gets its own PreG0, G00 and PostG0 lines.
                for (int i = 0; i < (objectlistsort.Count - (num_first + 1)); i++)
                {
                    if (i > 0)
                    {
                        // min_x has already advanced, so min_x - 1 is the element just written.
                        if (objectlistsort[min_x - 1].linked == false)
                        {
                            d = 1e7;
                            int min_x_app = min_x;
                            min_x = -1;
                            // The same two-stage search as for the first chain: starts of
                            // multi-element chains first, then any element not yet emitted.
                            for (int j = 0; j < objectlistsort.Count; j++)
                            {
                                if (!objectlistsort[j].inISO && objectlistsort[j].linked)
                                {
                                    if ((dist = objectlistsort[min_x_app - 1].fine.Dist(objectlistsort[j].ini)) < d)
                                    {
                                        min_x = j;
                                        d = dist;
                                    }

                                    while (objectlistsort[j += 1].linked) ;
                                }
                            }

                            if (min_x == -1)
                            {
                                for (int j = 0; j < objectlistsort.Count; j++)
                                {
                                    if (!objectlistsort[j].inISO)
                                    {
                                        if ((dist = objectlistsort[min_x_app - 1].fine.Dist(objectlistsort[j].ini)) < d)
                                        {
                                            min_x = j;
                                            d = dist;
                                        }
                                    }
                                }
                            }
                            objectlistsort[min_x].inISO = true;
                            fileisodst.AddRange(PreG0);
                            if (!options.Tubolare)
                                fileisodst.Add(G0Code + A1Code + objectlistsort[min_x].ini.xx.ToString(opt.fDec) + A2Code + objectlistsort[min_x].ini.yy.ToString(opt.fDec));
                            else
                                fileisodst.Add(G0Code + A1Code + objectlistsort[min_x].ini.xx.ToString(opt.fDec) + A4Code +
                                           (((objectlistsort[min_x].ini.yy - opt.QuotaLavY) / (opt.Diametro / 2) * 180) / Math.PI).ToString(opt.fDec));
                            fileisodst.AddRange(PostG0);
                        }
                    }

                    // A line becomes a G01 move to its end point.
                    if (objectlistsort[min_x].tipo == 1)
                    {
                        if (!options.Tubolare)
                            fileisodst.Add(G1Code + A1Code + objectlistsort[min_x].fine.xx.ToString(opt.fDec) + A2Code + objectlistsort[min_x].fine.yy.ToString(opt.fDec));
                        else
                            fileisodst.Add(G1Code + A1Code + objectlistsort[min_x].fine.xx.ToString(opt.fDec) + A4Code +
                                           (((objectlistsort[min_x].fine.yy - opt.QuotaLavY) / (opt.Diametro / 2) * 180) / Math.PI).ToString(opt.fDec));
                        objectlistsort[min_x].inISO = true;
                        min_x++;
                    }
                    else if (objectlistsort[min_x].tipo > 1)
                    {
                        short sgn;
                        short G2G3;

                        // G2G3 = 1 writes the G3Code word and -1 writes G2Code. R is sgn times
                        // raggio, negative for tipo 2 arcs decided by the centre side, and it
                        // includes the 0.01 that ArcModule and PolylineModule add. In tube mode
                        // DrawArco gets con 0 for the G3 case and 1 for the G2 case.
                        G2G3Radius(objectlistsort[min_x], out sgn, out G2G3);

                        if (G2G3 == 1)
                        {
                            if (!options.Tubolare)
                                fileisodst.Add(G3Code + A1Code + objectlistsort[min_x].fine.xx.ToString(opt.fDec) + A2Code + objectlistsort[min_x].fine.yy.ToString(opt.fDec) + RCode + (sgn * objectlistsort[min_x].raggio).ToString(opt.fDec));
                            else
                                DrawArco(sgn * objectlistsort[min_x].raggio, objectlistsort[min_x].ini.xx, objectlistsort[min_x].fine.xx, objectlistsort[min_x].ini.yy, objectlistsort[min_x].fine.yy, 0, opt);
                        }
                        else
                        {
                            if (!options.Tubolare)
                                fileisodst.Add(G2Code + A1Code + objectlistsort[min_x].fine.xx.ToString(opt.fDec) + A2Code + objectlistsort[min_x].fine.yy.ToString(opt.fDec) + RCode + (sgn * objectlistsort[min_x].raggio).ToString(opt.fDec));
                            else
                                DrawArco(sgn * objectlistsort[min_x].raggio, objectlistsort[min_x].ini.xx, objectlistsort[min_x].fine.xx, objectlistsort[min_x].ini.yy, objectlistsort[min_x].fine.yy, 1, opt);
                        }
                        objectlistsort[min_x].inISO = true;
                        min_x++;
                    }
                }

                // first group of objects
                if (next_line > -1)
                {
                    // The held-back chain is cut last, from next_line through next_line +
                    // num_first, after its own rapid block.
                    min_x = next_line;
                    fileisodst.AddRange(PreG0);

                    if (!options.Tubolare)
                        fileisodst.Add(G0Code + A1Code + objectlistsort[min_x].ini.xx.ToString(opt.fDec) + A2Code + objectlistsort[min_x].ini.yy.ToString(opt.fDec));
                    else
                        fileisodst.Add(G0Code + A1Code + objectlistsort[min_x].ini.xx.ToString(opt.fDec) + A4Code +
                                        (((objectlistsort[min_x].ini.yy - opt.QuotaLavY) / (opt.Diametro / 2) * 180) / Math.PI).ToString(opt.fDec));
                    fileisodst.AddRange(PostG0);

                    for (int i = next_line; i < (next_line + num_first + 1); i++)
                    {
                        if (objectlistsort[i].tipo == 1)
                        {
                            if (!options.Tubolare)
                                fileisodst.Add(G1Code + A1Code + objectlistsort[i].fine.xx.ToString(opt.fDec) + A2Code + objectlistsort[i].fine.yy.ToString(opt.fDec));
                            else
                                fileisodst.Add(G1Code + A1Code + objectlistsort[i].fine.xx.ToString(opt.fDec) + A4Code +
                                        (((objectlistsort[i].fine.yy - opt.QuotaLavY) / (opt.Diametro / 2) * 180) / Math.PI).ToString(opt.fDec));

                        }
                        else if (objectlistsort[i].tipo > 1)
                        {
                            short sgn;
                            short G2G3;

                            G2G3Radius(objectlistsort[i], out sgn, out G2G3);

                            if (G2G3 == 1)
                            {
                                if (!options.Tubolare)
                                    fileisodst.Add(G3Code + A1Code + objectlistsort[i].fine.xx.ToString(opt.fDec) + A2Code + objectlistsort[i].fine.yy.ToString(opt.fDec) + RCode + (sgn * objectlistsort[i].raggio).ToString(opt.fDec));
                                else
                                    DrawArco(sgn * objectlistsort[i].raggio, objectlistsort[i].ini.xx, objectlistsort[i].fine.xx, objectlistsort[i].ini.yy, objectlistsort[i].fine.yy, 0, opt);
                            }
                            else
                            {
                                if (!options.Tubolare)
                                    fileisodst.Add(G2Code + A1Code + objectlistsort[i].fine.xx.ToString(opt.fDec) + A2Code + objectlistsort[i].fine.yy.ToString(opt.fDec) + RCode + (sgn * objectlistsort[i].raggio).ToString(opt.fDec));
                                else
                                    DrawArco(sgn * objectlistsort[i].raggio, objectlistsort[i].ini.xx, objectlistsort[i].fine.xx, objectlistsort[i].ini.yy, objectlistsort[i].fine.yy, 1, opt);
                            }
                        }
                    }
                }

                #endregion

                // EndProg closes the program after all cutting moves.
                fileisodst.AddRange(EndProg);

                FileInfo fileoperancorrente = new FileInfo(filename);
                // The output path replaces the last three characters of the full name with "iso",
                // so part.dxf becomes part.iso. File.Delete does nothing when that file does not
                // exist.
                string isofile = fileoperancorrente.FullName.Substring(0, fileoperancorrente.FullName.Length - 3) + "iso";
                File.Delete(isofile);
                // Block numbers come from the position in fileisodst, (i + 1) * 10, so a dropped
                // empty entry still uses up its number: "G00", "", "G01" give N10G00 and N30G01.
                // The array keeps fileisodst's length, and its unused tail is filled with single
                // spaces.
                string[] DstVector = new string[fileisodst.Count];
                long nn = 0;
                for (long i = 0; i < fileisodst.Count; i++)
                    if (fileisodst[(int)i] != "") DstVector[nn++] = "N" + (((i) + 1) * 10).ToString() + fileisodst[(int)i];


                for (long i = nn; i < fileisodst.Count; i++)
                    DstVector[i] = " ";

                File.WriteAllLines(isofile, DstVector);
                // The same array is written to disk and returned.
                esito = true;
                return DstVector;
                #endregion
            }
            else
            {
                esito = false;
                string[] vv = new string[1];
                vv[0] = "  ";
                return vv;
            }
            #endregion
        }
        #endregion

        #region Funzioni di alto livello

        /// <summary>
        /// Returns the index just past a pair of trimmed lines, the first being a DXF group code
        /// and the second its value. Reading past the end of fisosrc throws
        /// IndexOutOfRangeException.
        /// </summary>
        private long GetLineCouple(long index, out string line1, out string line2)
        {



            System.Globalization.CultureInfo ci = System.Threading.Thread.CurrentThread.CurrentCulture;
            string sep = ci.NumberFormat.CurrencyDecimalSeparator;

            line1 = line2 = "";

            line1 = fisosrc[index++];
            if (line1 != null)
            {
                line1 = line1.Trim();
            }
            line2 = fisosrc[index++];
            if (line2 != null)
            {
                line2 = line2.Trim();
            }

            return index;
        }

        private long AngDirModule(long index, optionDXF opt)
        {
            string com1 = "0";
            string com2 = "0";

            do
            {
                index = GetLineCouple(index, out com1, out com2);
                if (com1 == "70")
                {
                    this.AngDir = Convert.ToDouble(com2);
                }
            } while (com1 != "70");

            return index;
        }

        /// <summary>
        /// Works like AngDirModule but stops at group code 50.
        /// </summary>
        private long AngBaseModule(long index, optionDXF opt)
        {
            string com1 = "0";
            string com2 = "0";

            do
            {
                index = GetLineCouple(index, out com1, out com2);
                if (com1 == "50")
                {
                    this.AngBase = Convert.ToDouble(com2);
                }
            } while (com1 != "50");

            return index;
        }

        /// <summary>
        /// Collects, without duplicates, one entity's group 8 and group 62 values. It stops at
        /// group 21, which a LINE reaches, or at group 0, which starts the next entity, so the
        /// other entity types are read up to the following entity.
        /// </summary>
        private long ModuleAnalizer(long index, optionDXF opt)
        {
            string com1 = "0";
            string com2 = "0";

            // Layers

            int indexLoc = -1;

            do
            {
                index = GetLineCouple(index, out com1, out com2);
                if (com1 == "8")
                {
                    indexLoc = DXFLayer.FindIndex(aa => (aa==com2));
                    if (indexLoc == -1)
                    {
                        DXFLayer.Add(com2);
                    }
                }
                if (com1 == "62")
                {
                    indexLoc = DXFTool.FindIndex(aa => (aa == com2));
                    if (indexLoc == -1)
                    {
                        DXFTool.Add(com2);
                    }
                }
            } while (com1 != "21" && com1 != "0");

            return index;
        }

        /// <summary>
        /// Reads pairs until group 21: 10 and 20 are the start point, 11 and 21 the end point. A
        /// filter mismatch returns early and adds nothing; a group 62 or 8 that appears only after
        /// group 21 is never checked.
        /// </summary>
        private long LineModule(long index, optionDXF opt)
        {
            string com1 = "0";
            string com2 = "0";

            double x, x1, y, y1;

            x = y = x1 = y1 = 0;

            do
            {
                index = GetLineCouple(index, out com1, out com2);
                if (com1 == "62")
                {
                    if((com2 == opt.tool) || (opt.tool == ""))
                    {

                    }
                    else
                        return index;
                }
                if (com1 == "8")
                {
                    if ((com2 == opt.layer) || (opt.layer == ""))
                    {

                    }
                    else
                        return index;
                }
                if (com1 == "10")
                {
                    x = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                }
                if (com1 == "20")
                {
                    y = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                }
                if (com1 == "11")
                {
                    x1 = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                }
                if (com1 == "21")
                {
                    y1 = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                }
            } while (com1 != "21");

            Entities newent = new Entities();
            newent.tipo = 1;
            newent.ini.xx = x;
            newent.ini.yy = y;
            newent.fine.xx = x1;
            newent.fine.yy = y1;
            newent.centro.xx = 0;
            newent.centro.yy = 0;
            newent.raggio = 0;
            // The heading in degrees from Atan2 lies in (-180, 180]; a line keeps the same heading
            // at both ends.
            newent.ai = Math.Atan2(y1 - y, x1 - x)*180/Math.PI;
            newent.af = newent.ai;
            newent.rev = 0;
            newent.linked = false;

            objectlist.Add(newent);

            return index;
        }

        /// <summary>
        /// Reads one LWPOLYLINE and adds one entity per segment, plus a closing segment when group
        /// 70 is exactly 1. Vertices are collected until num_up have been read; num_up starts at 10
        /// and is replaced by the group 90 count.
        /// </summary>
        private long PolylineModule(long index, optionDXF opt)
        {
            string com1 = "0";
            string com2 = "0";
            
                

            double x, x1, y, y1, c, c1;

            int num_of_points;
            int num_up = 10;

            x = y = 0;
            x1 = num_of_points = 0;
            y1 = c1 = 0;

            int closed = 0;

            ArrayList pmm1 = new ArrayList();



            do
            {
                index = GetLineCouple(index, out com1, out com2);
                if (com1 == "62")
                {
                    if((com2 == opt.tool) || (opt.tool == ""))
                    {

                    }
                    else
                        return index;
                }
                if (com1 == "8")
                {
                    if ((com2 == opt.layer) || (opt.layer == ""))
                    {

                    }
                    else
                        return index;
                }
                if (com1 == "90")
                {
                    num_up = Convert.ToInt32(com2);
                }
                // Only the exact value 1 is tested below, so a flag value with other bits set
                // leaves the polyline open.
                if (com1 == "70")
                {
                    closed = Convert.ToInt32(com2);
                }
                if (com1 == "10")
                {
                    c1 = 0; // c = 0 for lines
                    x = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);                    
                }
                // A vertex is stored once its Y is read. The next pair is peeked: a group 42 bulge
                // is kept with the vertex and consumed, otherwise index is not advanced and the
                // loop reads that pair again.
                if (com1 == "20")
                {
                    y = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);

                    long index2 = index;
                    index2 = GetLineCouple(index2, out com1, out com2);

                    if (com1 == "42")
                    {
                        c1 = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                        pmm1.Add(new mypoint(x, y, c1));
                        num_of_points = num_of_points + 1;
                        index = index2;
                    }
                    else
                    {
                        pmm1.Add(new mypoint(x, y, 0));
                        num_of_points = num_of_points + 1;
                    }



                }
            } while (num_of_points < num_up);

            bool cons = true;
            // The segment from vertex i-1 to vertex i uses the bulge stored with vertex i-1.
            for (int i = 1; i < num_up; i++)
            {
                // This function takes two points and in case of arc or polyline creates the arc
                // In case of line creates the line and ends

                mypoint pp1 = (mypoint)pmm1[i - 1];
                mypoint pp2 = (mypoint)pmm1[i];

                lastPoint = pp2;

                Point pt1 = new Point((int)pp1.xx, (int)pp1.yy);
                Point pt2 = new Point((int)pp2.xx, (int)pp2.yy);

                if (pp1.cc == 0)
                {
                    Entities newent = new Entities();
                    newent.tipo = 1;
                    newent.ini.xx = pp1.xx;
                    newent.ini.yy = pp1.yy;
                    newent.fine.xx = pp2.xx;
                    newent.fine.yy = pp2.yy;
                    newent.centro.xx = 0;
                    newent.centro.yy = 0;
                    newent.raggio = 0;
                    newent.ai = Math.Atan2(pp2.yy-pp1.yy,pp2.xx-pp1.xx) * 180 / Math.PI;
                    newent.af = newent.ai;
                    newent.rev = 0;
                    newent.linked = false;
                    // Segments whose ends lie within 0.1 of each other are not added.
                    if (!newent.fine.inToll(newent.ini, 0.1))
                            objectlist.Add(newent);
                }
                else
                {
                    // The bulge is the tangent of a quarter of the included angle, so angd =
                    // 4·atan(|bulge|); the bulge's sign gives the direction, with positive meaning
                    // counterclockwise.
                    double angd = 4 * Math.Atan(pp1.cc);

                    if (angd < 0)
                        angd = -angd;

                    double dist = Math.Sqrt(Math.Pow(pp2.xx - pp1.xx, 2) + Math.Pow(pp2.yy - pp1.yy, 2));
                    // Radius from the chord and the included angle, plus 0.01. A bulge of 0.5
                    // gives angd ≈ 1.855 rad (106.3 degrees); with a chord of 10 the radius is 10
                    // / (2 · 0.8) = 6.25, stored as 6.26.
                    double raggio = dist / (2 * Math.Sin(angd * 0.5)) + 0.01;
                    Point Cpnt = new Point();
                    short sgn;

                    // sgn is passed as Centro_Raggio's con. 0 keeps the centre on the left of the
                    // chord, as a counterclockwise arc of up to half a turn needs, and 1 puts it
                    // on the right, as a longer counterclockwise arc needs. Negative bulges take
                    // the opposite choices.
                    if ((angd > Math.PI && pp1.cc > 0))
                        sgn = 1;
                    else if ((angd > Math.PI && pp1.cc < 0))
                        sgn = 0;
                    else if ((angd <= Math.PI && pp1.cc > 0))
                        sgn = 0;
                    else
                        sgn = 1;

                    // The centre comes from the enlarged radius; in the 0.5 bulge example it sits
                    // about 3.77 from the chord midpoint instead of 3.75.
                    Cpnt = Centro_Raggio(raggio, pp1.xx, pp2.xx, pp1.yy, pp2.yy, sgn);

                    double ryb = (float)Cpnt.Y / 100;
                    double rxb = (float)Cpnt.X / 100;

                    double anglea;
                    double angleb;

                    anglea = Math.Atan2(pp1.yy - ryb, pp1.xx - rxb);
                    angleb = Math.Atan2(pp2.yy - ryb, pp2.xx - rxb);
                    // anglea is shifted by a full turn so that the sweep from anglea to angleb
                    // runs in the arc's direction; ai can therefore fall outside (-180, 180].
                    if (sgn == 1 && anglea < angleb)
                        anglea += 2 * Math.PI; // rotazione invertita

                    if (sgn == 0 && anglea > angleb)
                        anglea -= 2 * Math.PI; // rotazione invertita

                    Entities newent = new Entities();
                    // Sweeps over half a turn become tipo 2 and the rest tipo 3, which is the
                    // split that G2G3 relies on.
                    if (angd > Math.PI)
                        newent.tipo = 2;
                    else
                        newent.tipo = 3;
                    newent.ini.xx = pp1.xx;
                    newent.ini.yy = pp1.yy;
                    newent.fine.xx = pp2.xx;
                    newent.fine.yy = pp2.yy;
                    newent.centro.xx = rxb;
                    newent.centro.yy = ryb;
                    newent.raggio = raggio;
                    newent.ai = anglea * 180 / Math.PI;
                    newent.af = angleb * 180 / Math.PI;
                    newent.rev = 0;
                    newent.linked = false;
                    if (!newent.fine.inToll(newent.ini, 0.1))
                            objectlist.Add(newent);
                }
            }
            // The closing segment runs from the last vertex back to the first and is built the
            // same way, using the last vertex's bulge.
            if (closed == 1)
            {
                mypoint pp1 = (mypoint)pmm1[num_up - 1];
                mypoint pp2 = (mypoint)pmm1[0];

                lastPoint = pp2;

                Point pt1 = new Point((int)pp1.xx, (int)pp1.yy);
                Point pt2 = new Point((int)pp2.xx, (int)pp2.yy);

                if (pp1.cc == 0)
                {
                    Entities newent = new Entities();
                    newent.tipo = 1;
                    newent.ini.xx = pp1.xx;
                    newent.ini.yy = pp1.yy;
                    newent.fine.xx = pp2.xx;
                    newent.fine.yy = pp2.yy;
                    newent.centro.xx = 0;
                    newent.centro.yy = 0;
                    newent.raggio = 0;
                    // The closing line's heading, in degrees.
                    newent.ai = Math.Atan2(pp2.yy - pp1.yy, pp2.xx - pp1.xx) * 180 / Math.PI;
                    newent.af = newent.ai;
                    newent.rev = 0;
                    newent.linked = false;
                    if (!newent.fine.inToll(newent.ini, 0.1))
                            objectlist.Add(newent);
                }
                else
                {
                    double angd = 4 * Math.Atan(pp1.cc);

                    if (angd < 0)
                        angd = -angd;

                    double dist = Math.Sqrt(Math.Pow(pp2.xx - pp1.xx, 2) + Math.Pow(pp2.yy - pp1.yy, 2));
                    double raggio = dist/(2*Math.Sin(angd * 0.5))+ 0.01;
                    Point Cpnt = new Point();
                    short sgn;

                    if ((angd > Math.PI && pp1.cc > 0))
                        sgn = 1;
                    else if ((angd > Math.PI && pp1.cc < 0))
                        sgn = 0;
                    else if ((angd <= Math.PI && pp1.cc > 0))
                        sgn = 0;
                    else
                        sgn = 1;

                    Cpnt = Centro_Raggio(raggio, pp1.xx, pp2.xx, pp1.yy, pp2.yy, sgn);

                    double ryb = (float)Cpnt.Y / 100;
                    double rxb = (float)Cpnt.X / 100;

                    double anglea;
                    double angleb;

                    anglea = Math.Atan2(pp1.yy - ryb, pp1.xx - rxb);
                    angleb = Math.Atan2(pp2.yy - ryb, pp2.xx - rxb);
                    if (sgn == 1 && anglea < angleb)
                        anglea += 2 * Math.PI; // rotazione invertita

                    if (sgn == 0 && anglea > angleb)
                        anglea -= 2 * Math.PI; // rotazione invertita

                    Entities newent = new Entities();
                    if (angd > Math.PI)
                        newent.tipo = 2;
                    else
                        newent.tipo = 3;
                    newent.ini.xx = pp1.xx;
                    newent.ini.yy = pp1.yy;
                    newent.fine.xx = pp2.xx;
                    newent.fine.yy = pp2.yy;
                    newent.centro.xx = rxb;
                    newent.centro.yy = ryb;
                    newent.raggio = raggio;
                    newent.ai = anglea * 180 / Math.PI;
                    newent.af = angleb * 180 / Math.PI;
                    newent.rev = 0;
                    newent.linked = false;
                    if (!newent.fine.inToll(newent.ini, 0.1))
                            objectlist.Add(newent);
                }
            }
            return index;
        }

        /// <summary>
        /// Reads pairs until group 40 (the radius), after 10 and 20 give the centre, and stores the
        /// circle as two tipo 2 half arcs: (cx+r, cy) to (cx−r, cy) with angles 0 and 180, then
        /// back with 180 and 360. Both centres lie on their chords, so G2G3 falls back to the
        /// angles and both are emitted as G3 with a positive R. The radius is not enlarged.
        /// </summary>
        private long CircleModule(long index, optionDXF opt)
        {
            string com1 = "0";
            string com2 = "0";
            double cx = 0;
            double cy = 0;
            double radius = 0;
            double xa;
            double xa1;
            double ya;
            double ya1;

            do
            {
                index = GetLineCouple(index, out com1, out com2);
                if (com1 == "62")
                {
                    if((com2 == opt.tool) || (opt.tool == ""))
                    {
                    }
                    else
                        return index;
                }
                if (com1 == "8")
                {
                    if ((com2 == opt.layer) || (opt.layer == ""))
                    {
                    }
                    else
                        return index;
                }
                if (com1 == "10")
                {
                    cx = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                }
                if (com1 == "20")
                {
                    cy = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                }
                if (com1 == "40")
                {
                    radius = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                }
            } while (com1 != "40");

            xa = cx+radius;
            ya = cy;
            xa1 = cx-radius;
            ya1 = cy;

            
            Entities newent = new Entities();
            newent.tipo = 2;
            newent.ini.xx = xa;
            newent.ini.yy = ya;
            newent.fine.xx = xa1;
            newent.fine.yy = ya1;
            newent.centro.xx = cx;
            newent.centro.yy = cy;
            newent.raggio = radius;
            newent.ai = 0;
            newent.af = 180;
            newent.rev = 0;
            newent.linked = false;

            objectlist.Add(newent);

            Entities newent1 = new Entities();
            newent1.tipo = 2;
            newent1.ini.xx = xa1;
            newent1.ini.yy = ya1;
            newent1.fine.xx = xa;
            newent1.fine.yy = ya;
            newent1.centro.xx = cx;
            newent1.centro.yy = cy;
            newent1.raggio = radius;
            newent1.ai = 180;
            newent1.af = 360;
            newent.rev = 0;
            newent1.linked = false;
            objectlist.Add(newent1);

            return index;
        }

        /// <summary>
        /// Reads pairs until group 51: 10 and 20 give the centre, 40 the radius, and 50 and 51 the
        /// start and end angles in degrees, which DXF measures counterclockwise.
        /// </summary>
        private long ArcModule(long index, optionDXF opt)
        {
            string com1 = "0";
            string com2 = "0";
            double radius = 0;
            double cx = 0;
            double cy = 0;
            double sa = 0;
            double ea = 0;
            do
            {
                index = GetLineCouple(index, out com1, out com2);
                if (com1 == "62")
                {
                    if((com2 ==  opt.tool) || (opt.tool == ""))
                    {

                    }
                    else
                        return index;
                }
                if (com1 == "8")
                {
                    if ((com2 == opt.layer) || (opt.layer == ""))
                    {

                    }
                    else
                        return index;
                }
                if (com1 == "10")
                {
                    cx = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                }
		        if (com1 == "20")
                {
                    cy = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                }
                if (com1 == "40")
                {
                    radius = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                }
                if (com1 == "50")
                    sa = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
                if (com1 == "51")
                    ea = Convert.ToDouble(com2, System.Globalization.CultureInfo.InvariantCulture);
            } while (com1 != "51");

            double xmf, dy2;

            // Counterclockwise sweep from sa to ea, wrapped once: sa 350 and ea 10 give -340 + 360
            // = 20, so the arc is tipo 3.
            double dif = ea - sa;
            if (dif < 0) dif += 360;
            // End points come from the centre, radius and angles, while ai and af keep the raw DXF
            // angles without wrapping.
            xmf = cx + radius * Math.Cos(Math.PI * sa / 180);
            double dx1 = xmf;
            xmf = cy + radius * Math.Sin(Math.PI * sa / 180);
            double dy1 = xmf;
            xmf = cx + radius * Math.Cos(Math.PI * ea / 180);
            double dx2 = xmf;
            xmf = cy + radius * Math.Sin(Math.PI * ea / 180);
            dy2 = xmf;

            Entities newent = new Entities();
            if (dif > 180)
                newent.tipo = 2;
            else
                newent.tipo = 3;
            newent.ini.xx = dx1;
            newent.ini.yy = dy1;
            newent.fine.xx = dx2;
            newent.fine.yy = dy2;
            newent.centro.xx = cx;
            newent.centro.yy = cy;
            // The stored radius is 0.01 larger than the drawing's, and the R words written for
            // this arc carry the same increase.
            newent.raggio = radius + 0.01;
            newent.ai = sa;
            newent.af = ea;
            newent.rev = 0;
            newent.linked = false;

            objectlist.Add(newent);
            return index;
        }
        #endregion
    }
}
