/*
 * Holds the state and helper routines of a Windows Forms window that plots arcs on a chart and
 * keeps fields for a TCP connection and for I/O images. The constructor sizes chart1's axes from
 * the control's size, reads the current culture's decimal separator and loads settings from
 * option.ini through loadOption. saveOption writes those settings back under the same section and
 * key names. Arcs are drawn in two steps: Centro_Raggio finds the centre from the radius, end
 * points and direction, and DrawArco walks the arc in 0.01 rad steps into a chart series. Bit
 * helpers read numbered bits from four-byte arrays, and the coil methods only stage a command name
 * and its parameters in shared fields.
 */
using dorvoNix;
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using System.Diagnostics;

namespace ISOVisual
{
    public partial class Form1 : Form
    {
        bool InMove = false;
        double zz = 1;
        int Xpress = 0;
        int Ypress = 0;
        double ViewXmin = 0;
        double ViewYmin = 0;
        double ViewXmax = 0;
        double ViewYmax = 0;
        double lastX = 0;
        double lastY = 0;
        double lastZ = 0;
        float oldX = 0;
        float oldY = 0;

        /// <summary>
        /// Width-to-height ratio of the chart axes. The constructor sets it from the axis limits,
        /// so at construction it equals chart1.Width / chart1.Height, e.g. 1.5 for a 600×400 chart.
        /// </summary>
        double XYRatio = 1;
        string ISOpath;
        TcpClient client;
        NetworkStream clientStream;
        ulong erroreDecoder;
        string erroreDecoderStr;

        /// <summary>
        /// Fixed table of 1000 string slots; nothing here resizes it, so any code that fills it
        /// must stay below index 1000.
        /// </summary>
        string[] fileISO = new string[1000];
        private int max, value;
        private bool run = false;
        int timeout = 0;
        bool connect, lookahead;
        short piano = 0;
        int SegnoRaggio = 1;
        /// <summary>
        /// nDecIn stays '.', while the constructor replaces nDecOut with the first character of the
        /// current culture's decimal separator, for example ',' under an Italian culture and '.'
        /// under en-US.
        /// </summary>
        public char nDecIn = '.';
        public char nDecOut = ',';

        /// <summary>
        /// Two receive buffers of 4096 bytes each, allocated once with the form.
        /// </summary>
        byte[] bufferrx = new byte[4096];
        byte[] bufferrx1 = new byte[4096];

        /// <summary>
        /// cmd starts empty. The coil methods assign their parameters first and cmd last, so cmd is
        /// the last field to change for each staged command.
        /// </summary>
        string cmd = string.Empty; // comando da inviare
        string para1 = string.Empty;  // parametro 1
        string para2 = string.Empty;  // parametro 2
        string para3 = string.Empty;  // parametro 3
        string para4 = string.Empty;  // parametro 4

        /// <summary>
        /// ReadInput and ReadOutput decode these four-byte images bit by bit, numbering bits 1 to
        /// 32 from bit 0 of byte 0. ReadBit does the same for any array laid out this way, such as
        /// inputExp or outputExp.
        /// </summary>
        byte[] input = new byte[4]; // ingressi
        byte[] output = new byte[4]; //uscite 
        byte[] inputExp = new byte[4]; // ingressi esp
        byte[] outputExp = new byte[4]; //uscite esp
        short Exp = 0;
        bool[] mZero = new bool[10];

        float vx = 0, vy = 0, vz = 0;
        float vxx = 0, vyy = 0;
        short qualeISO = 0;
        bool fGetCoilData = false;
        /// <summary>
        /// Created once in the constructor, receiving this form as its argument.
        /// </summary>
        FrmCoil frmCoil;
        /// <summary>
        /// Only constructed here, not started, so its elapsed time stays zero until Start is called
        /// on it.
        /// </summary>
        Stopwatch sampleTime = new Stopwatch();
        long elapsedTime = 0;
        long live = 0;

        float[] Enc_imp = new float[10];
        float[] Enc_mm = new float[10];

        /// <summary>
        /// Public settings that loadOption reads and saveOption writes. The starting values here
        /// match loadOption's fallbacks, except filterLevel, which starts at 0 here but falls back
        /// to 20 when its key cannot be parsed.
        /// </summary>
        public long windowScope = 2000;
        public int JogFeed = 3000;
        private int fCheck = 0;
        public int scopeMode = 1;
        public int track1 = 0;
        public int track2 = 1;
        public int track3 = 2;
        public string UpdatePath;
        public int filterLevel;

        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// InitializeComponent must run first, because every later step reads or changes
        /// designer-created controls such as chart1, comboJolly and button22.
        /// </summary>
        public Form1()
        {
            InitializeComponent();

            // Only the decimal separator of the current culture is used. nDecOut gets its first
            // character.
            CultureInfo culture = new CultureInfo(CultureInfo.CurrentCulture.Name);
            NumberFormatInfo numberFormat = culture.NumberFormat;
            nDecOut = numberFormat.NumberDecimalSeparator[0];

            // Appends the executing assembly's version to the window title after a dash.
            this.Text = this.Text + "  - " + Assembly.GetExecutingAssembly().GetName().Version.ToString();

            // Each axis runs from minus to plus six times the chart's pixel size, so a 600×400
            // chart gets X from -3600 to 3600 and Y from -2400 to 2400. The sizes are read after
            // InitializeComponent, so they reflect the designer layout.
            chart1.ChartAreas[0].AxisX.Minimum = -chart1.Width * 6;
            chart1.ChartAreas[0].AxisY.Minimum = -chart1.Height * 6;
            chart1.ChartAreas[0].AxisX.Maximum = chart1.Width * 6;
            chart1.ChartAreas[0].AxisY.Maximum = chart1.Height * 6;
            // Read back from the limits just set, so it depends on the four lines above running
            // first.
            XYRatio = chart1.ChartAreas[0].AxisX.Maximum / chart1.ChartAreas[0].AxisY.Maximum;

            // The wheel handler is attached to the form rather than to chart1, so Form1_MouseWheel
            // runs for wheel events the form receives.
            this.MouseWheel += new MouseEventHandler(Form1_MouseWheel);

            // Both axes label values with two decimals, so 12.5 shows as 12.50.
            chart1.ChartAreas[0].AxisX.LabelStyle.Format = "{0:0.00}";
            chart1.ChartAreas[0].AxisY.LabelStyle.Format = "{0:0.00}";

            // Selecting index 0 needs the designer to have put at least one item in comboJolly; on
            // an empty list this assignment throws.
            comboJolly.SelectedIndex = 0;
            // Settings are loaded before frmCoil is created, so JogFeed, filterLevel and the rest
            // already hold their loaded values by then.
            loadOption();
            coloreToolStripMenuItem.Visible = false;
            // button22 is shown only when that folder exists on the local disk. The check runs
            // once, at construction.
            button22.Visible = Directory.Exists("C:\\Selnovel\\VStudio\\testEllisse");
            // frmCoil receives a reference to this form, whose public members include CmdCoil and
            // CmdCoilConfig.
            frmCoil = new FrmCoil(this);
        }

        /// <summary>
        /// Joins four bytes from offset ini in little-endian order, lowest byte first, so 0x10,
        /// 0x27, 0x00, 0x00 give 10000. The OR is evaluated as int, so the result is the signed
        /// 32-bit reading widened to long. The caller must keep ini + 3 inside the array, and
        /// because ini is a byte the offset cannot exceed 255.
        /// </summary>
        private long byte2long(byte[] bfin, byte ini)
        {
            return (bfin[ini + 3] << 24 | bfin[ini + 2] << 16 | bfin[ini + 1] << 8 | bfin[ini + 0]);
        }
        /// <summary>
        /// Same little-endian join for two bytes. The cast to short makes 0xFF, 0xFF read as -1 and
        /// 0x34, 0x12 as 4660.
        /// </summary>
        private short byte2short(byte[] bfin, byte ini)
        {
            return (short)(bfin[ini + 1] << 8 | bfin[ini + 0]);
        }
        /// <summary>
        /// Parses a control's Tag as a short. It throws if s is not a Control, if Tag is null, or
        /// if Tag's text is not an integer within short range.
        /// </summary>
        public static short ToTAG(object s)
        {
            return short.Parse(((Control)s).Tag.ToString());
        }
        /// <summary>
        /// Bits are numbered 1 to 32: 1–8 sit in input[0], 9–16 in input[1], 17–24 in input[2] and
        /// 25–32 in input[3], each counted from the low bit. For n = 10 the test is (input[1]
        /// &gt;&gt; 1) &amp; 1, and n = 0 falls outside this numbering.
        /// </summary>
        private bool ReadInput(byte n)
        {
            if (n > 24) return ((input[3] >> ((n - 24) - 1)) & 0x1) == 1;
            else if (n > 16) return ((input[2] >> ((n - 16) - 1)) & 0x1) == 1;
            else if (n > 8) return ((input[1] >> ((n - 8) - 1)) & 0x1) == 1;
            else return ((input[0] >> (n - 1)) & 0x1) == 1;
        }
        /// <summary>
        /// Uses ReadInput's 1-to-32 numbering on any mask. msk must be long enough for the byte
        /// that n falls in, four bytes for n above 24; n = 25 reads bit 0 of msk[3].
        /// </summary>
        private bool ReadBit(byte[] msk, byte n)
        { 
            if (n > 24) return ((msk[3] >> ((n - 24) - 1)) & 0x1) == 1;
            else if (n > 16) return ((msk[2] >> ((n - 16) - 1)) & 0x1) == 1;
            else if (n > 8) return ((msk[1] >> ((n - 8) - 1)) & 0x1) == 1;
            else return ((msk[0] >> (n - 1)) & 0x1) == 1;
        }
        /// <summary>
        /// Output counterpart of ReadInput with the same numbering; n = 8 reads bit 7 of output[0].
        /// </summary>
        private bool ReadOutput(byte n)
        {
            if (n > 24) return ((output[3] >> ((n - 24) - 1)) & 0x1) == 1;
            else if (n > 16) return ((output[2] >> ((n - 16) - 1)) & 0x1) == 1;
            else if (n > 8) return ((output[1] >> ((n - 8) - 1)) & 0x1) == 1;
            else return ((output[0] >> (n - 1)) & 0x1) == 1;
        }
        /// <summary>
        /// Finds the centre of an arc of radius rag from start (xi, yi) to end (xf, yf); note the
        /// parameter order xi, xf, yi, yf. The centre comes back as a Point whose X and Y are the
        /// coordinates times 10000, truncated to int, so four decimals survive. The sign of rag and
        /// the value of con together pick which side of the chord the centre lies on.
        /// </summary>
        public Point Centro_Raggio(double rag, double xi, double xf, double yi, double yf, short con)
        {
            double z, x, xx, yy, A1, A2, M, chordAngle;
            Point cr;

            cr = new Point();

            // x and xx hold the start and end Y. x is used again below as the start Y in the
            // centre formula.
            x = yi;
            xx = yf;
            cr.X = 0;
            cr.Y = 0;

            // The radius and the half chord are both rounded to two decimals. A radius that equals
            // half the chord up to that rounding therefore compares as equal and is not treated as
            // too short.
            rag = Math.Round(rag, 2);

            A1 = (xf - xi);
            A2 = (xx - x);

            // M is half the distance from start to end; from (0,0) to (24,0) it is 12.
            M = Math.Sqrt(A1 * A1 + A2 * A2) / 2.0;
            M = Math.Round(M, 2);

            // A radius shorter than half the chord cannot reach both ends, so it is stretched to
            // exactly M and keeps its sign. A chord of 10 with rag -3 gets rag -5, which puts the
            // centre on the chord midpoint.
            if (rag < M && rag > -M)
                rag = (rag / Math.Abs(rag)) * M;

            if ((z = rag) < 0) z = -z;
            // Taken for a non-empty chord, since the stretch above leaves |rag| at least M for any
            // rag that is nonzero after rounding.
            if (z >= M && M > 0)
            {
                double epsilon;
                // chordAngle is the chord direction. xx is the half chord measured along it, and
                // yy is the distance from the chord midpoint to the centre, found by Pythagoras.
                chordAngle = Math.Atan2(A2, A1);
                // Projecting the chord onto its own direction makes xx exactly half the chord
                // length at any chord angle, e.g. 12 for a 24-long chord.
                xx = ((A1) * Math.Cos(chordAngle) + (A2) * Math.Sin(chordAngle)) / 2.0;
                xx = Math.Round(xx, 2);

                // For start (0,0), end (24,0) and rag 13 this gives yy = sqrt(169 - 144) = 5.
                yy = Math.Sqrt(rag * rag - xx * xx);
                yy = Math.Round(yy, 2);

                // epsilon is +1 or -1: con 0 flips the sign of rag and con 1 keeps it. With +1 the
                // centre lies left of the direction from start to end, with -1 to the right.
                if (con == 0)
                    epsilon = -1 * rag / Math.Abs(rag);
                else
                    epsilon = 1 * rag / Math.Abs(rag);

                // Worked example: start (0,0), end (10,0), rag 5 gives chordAngle = 0, xx = 5 and
                // yy = 0. The centre is (5,0), stored as (50000, 0).
                z = ((xx) * Math.Cos(chordAngle) - epsilon * (yy) * Math.Sin(chordAngle) + xi);
                // The centre is the midpoint plus epsilon·yy along the chord's left normal. In the
                // 24-long example con 1 gives (12, 5), stored as (120000, 50000), while con 0 or
                // rag -13 gives (12, -5).
                cr.X = (int)(z * 10000);

                z = (epsilon * (yy) * Math.Cos(chordAngle) + (xx) * Math.Sin(chordAngle) + x);
                cr.Y = (int)(z * 10000);
            }
            else
            {
                // Reached when M is 0, that is when start and end coincide to two decimals. The
                // centre is then reported as the start point.
                rag = M;
                z = xi;
                cr.X = (int)(z * 10000);

                z = x;
                cr.Y = (int)(z * 10000);
            }
            return cr;
        }
        /// <summary>
        /// Adds an arc's points to chart1.Series[nseries]. It gets the centre from Centro_Raggio,
        /// measures the start and end angles around it, steps between them by 0.01 rad and then
        /// appends the exact end point. con 1 walks with decreasing angle (clockwise) and con 0
        /// with increasing angle (counterclockwise).
        /// </summary>
        private void DrawArco(double rag, double xi, double xf, double yi, double yf, short con, short nseries)
        {
            float x2, y2;
            double ang1 = 0;
            double ang2 = 0;
            double startY;
            double cc;
            Point p;

            p = new Point();
            p = Centro_Raggio(rag, xi, xf, yi, yf, con);

            startY = yi;
            cc = yf;

            // Converts the centre back from Centro_Raggio's times-10000 integers; a is the centre
            // Y and b the centre X.
            float a = p.Y / 10000f;
            float b = p.X / 10000f;

            try
            {
                // Angles of the start and end points around the centre, each between -π and π as
                // Math.Atan2 returns them.
                ang1 = Math.Atan2(startY - a, xi - b);
                ang2 = Math.Atan2(cc - a, xf - b);
            }
            catch
            {
            }

            // A full turn is added or removed so the loop runs the right way: con 1 needs ang1
            // above ang2, con 0 needs it below. With centre (5,0), start (0,0) and end (10,0),
            // ang1 = π and ang2 = 0. con 1 keeps these and sweeps over the top, while con 0 moves
            // ang1 to -π and sweeps under the bottom.
            if (con == 1 && ang1 < ang2) ang1 = ang1 + 6.2831853;
            if (con == 0 && ang1 > ang2) ang1 = ang1 - 6.2831853;

            // rag is this method's own copy, so only its sign is dropped here. Any change made to
            // rag inside Centro_Raggio stays there.
            if (rag < 0) rag = -rag;

            if (con == 1)
            {
                // In that example this loop adds 315 points for the half turn from π down to just
                // above 0. The number of points follows the swept angle, not the radius.
                for (double ang = ang1; ang > ang2; ang -= 0.01)
                {
                    x2 = (float)(b + rag * Math.Cos(ang));
                    y2 = (float)(a + rag * Math.Sin(ang));
                    chart1.Series[nseries].Points.AddXY(x2, y2);
                }
                // The loop stops before reaching ang2, so the exact end point is added here. When
                // chkPoint is checked it is also copied into Series[0].
                x2 = (float)(b + rag * Math.Cos(ang2));
                y2 = (float)(a + rag * Math.Sin(ang2));
                if (chkPoint.Checked) chart1.Series[0].Points.AddXY(x2, y2);
                chart1.Series[nseries].Points.AddXY(x2, y2);
            }
            else
            {
                // Counterclockwise case: the same stepping, with the angle increasing up to ang2.
                for (double ang = ang1; ang < ang2; ang += 0.01)
                {
                    x2 = (float)(b + rag * Math.Cos(ang));
                    y2 = (float)(a + rag * Math.Sin(ang));
                    chart1.Series[nseries].Points.AddXY(x2, y2);
                }
                x2 = (float)(b + rag * Math.Cos(ang2));
                y2 = (float)(a + rag * Math.Sin(ang2));
                if (chkPoint.Checked) chart1.Series[0].Points.AddXY(x2, y2);
                chart1.Series[nseries].Points.AddXY(x2, y2);
            }
        }
        /// <summary>
        /// Reads settings from option.ini in the executable's folder. Each numeric key falls back
        /// to its default when TryParse fails on the text read, so Filtro = abc gives filterLevel
        /// 20.
        /// </summary>
        public void loadOption()
        {
            try
            {
                ManagementINI iniFile = new ManagementINI(Path.GetDirectoryName(Application.ExecutablePath) + "\\option.ini");

                // The scope window size is stored under the key name Windows and the filter level
                // under Filtro. saveOption writes the same names, so renaming a key means changing
                // both methods.
                if (!long.TryParse(iniFile.ReadKey("SCOPE", "Windows"), out windowScope)) windowScope = 2000;
                if(!int.TryParse(iniFile.ReadKey("SCOPE", "Mode"), out scopeMode)) scopeMode= 1;
                if(!int.TryParse(iniFile.ReadKey("SCOPE", "Track1"), out track1)) track1 = 0;
                if (!int.TryParse(iniFile.ReadKey("SCOPE", "Track2"), out track2)) track2 =1;
                if (!int.TryParse(iniFile.ReadKey("SCOPE", "Track3"), out track3)) track3 =2;
                if (!int.TryParse(iniFile.ReadKey("JOG", "Feed"), out JogFeed)) JogFeed = 3000;
                if(!int.TryParse(iniFile.ReadKey("SCOPE", "Filtro"), out filterLevel)) filterLevel = 20;

                // UpdatePath takes the text exactly as read, with no default.
                UpdatePath = iniFile.ReadKey("UPDATE", "Path");
            }
            catch
            {
                // Any exception resets only windowScope, scopeMode and JogFeed. The tracks,
                // filterLevel and UpdatePath keep whatever values they had when the exception
                // arose.
                windowScope = 2000;
                scopeMode = 1;
                JogFeed = 3000;
            }
        }
        /// <summary>
        /// Writes every setting loadOption reads, under the same sections and keys. There is no
        /// catch, so a failure propagates to the caller. Numbers are written with ToString and read
        /// back with TryParse, both using the current culture.
        /// </summary>
        public void saveOption()
        {
            ManagementINI iniFile = new ManagementINI(Path.GetDirectoryName(Application.ExecutablePath) + "\\option.ini");

            iniFile.WriteFile("SCOPE", "Windows", windowScope.ToString());
            iniFile.WriteFile("SCOPE", "Mode", scopeMode.ToString());
            iniFile.WriteFile("SCOPE", "Track1", track1.ToString());
            iniFile.WriteFile("SCOPE", "Track2", track2.ToString());
            iniFile.WriteFile("SCOPE", "Track3", track3.ToString());
            iniFile.WriteFile("JOG", "Feed", JogFeed.ToString());
            iniFile.WriteFile("UPDATE", "Path", UpdatePath);
            iniFile.WriteFile("SCOPE", "Filtro", filterLevel.ToString());
            
        }

        /// <summary>
        /// The coil methods only stage a request: each sets para1 and para2 and then cmd, and sends
        /// nothing itself. para3 and para4 keep whatever they held before.
        /// </summary>
        public void SetCoilData()
        {
            para1 = "99";
            para2 = "0";

            cmd = "COIL";
        }
        public void ResetCoilData()
        {
            // Differs from SetCoilData only in the fixed code placed in para1.
            para1 = "98";
            para2 = "0";

            cmd = "COIL";
        }
        /// <summary>
        /// The caller's text goes into para1 unchanged, so its format is up to the caller; para2 is
        /// fixed at "0".
        /// </summary>
        public void CmdCoil(string command)
        {
            para1 = command;
            para2 = "0";

            cmd = "COIL";
        }
        /// <summary>
        /// Stages COIL_CONFIG with the two integers as decimal text, so scAdc 10 and scPwm 200 give
        /// para1 "10" and para2 "200".
        /// </summary>
        public void CmdCoilConfig(int scAdc, int scPwm)
        {
            para1 = scAdc.ToString();
            para2 = scPwm.ToString();

            cmd = "COIL_CONFIG";
        }

        /// <summary>
        /// The plotting surface: the constructor sets its axis limits and label format, and
        /// DrawArco appends arc points to its series.
        /// </summary>
        private System.Windows.Forms.DataVisualization.Charting.Chart chart1;
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem loadPointToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem loadISOToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem esciToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem viewToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem clearAreaToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem resetZoomToolStripMenuItem;
        private System.Windows.Forms.OpenFileDialog openFileDialog1;
        private System.Windows.Forms.Timer timer1;
        private System.Windows.Forms.Timer timer2;
        private System.Windows.Forms.ToolStripMenuItem tCPToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem connectToolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem disconnectToolStripMenuItem1;
        private System.Windows.Forms.Timer timer3;
        private System.Windows.Forms.CheckBox checkBox1;
        private System.Windows.Forms.ToolStripMenuItem loadPointRunToolStripMenuItem;
        /// <summary>
        /// The constructor hides this item, so it starts invisible whatever the designer sets.
        /// </summary>
        private System.Windows.Forms.ToolStripMenuItem coloreToolStripMenuItem;
        private System.Windows.Forms.ColorDialog colorDialog1;
        private System.Windows.Forms.ToolStripMenuItem xYToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem xZToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem importDXFToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem raggioNegatoToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem2;
        private System.Windows.Forms.ToolStripMenuItem provaTempoToolStripMenuItem;
        private System.Windows.Forms.ListBox listBox1;
        private System.Windows.Forms.Panel panel4;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label lbOut25;
        private System.Windows.Forms.Label lbOut9;
        private System.Windows.Forms.Label lbOut32;
        private System.Windows.Forms.Panel Pout1;
        private System.Windows.Forms.Label lbOut31;
        private System.Windows.Forms.Label lbOut16;
        private System.Windows.Forms.Label lbOut30;
        private System.Windows.Forms.Panel Pout2;
        private System.Windows.Forms.Label lbOut29;
        private System.Windows.Forms.Label lbOut15;
        private System.Windows.Forms.Label lbOut28;
        private System.Windows.Forms.Panel Pout3;
        private System.Windows.Forms.Label lbOut27;
        private System.Windows.Forms.Label lbOut14;
        private System.Windows.Forms.Label lbOut26;
        private System.Windows.Forms.Panel Pout32;
        private System.Windows.Forms.Label lbOut24;
        private System.Windows.Forms.Label lbOut13;
        private System.Windows.Forms.Label lbOut23;
        private System.Windows.Forms.Panel Pout4;
        private System.Windows.Forms.Label lbOut22;
        private System.Windows.Forms.Label lbOut12;
        private System.Windows.Forms.Label lbOut21;
        private System.Windows.Forms.Panel Pout5;
        private System.Windows.Forms.Label lbOut20;
        private System.Windows.Forms.Label lbOut11;
        private System.Windows.Forms.Label lbOut19;
        private System.Windows.Forms.Panel Pout6;
        private System.Windows.Forms.Label lbOut18;
        private System.Windows.Forms.Label lbOut10;
        private System.Windows.Forms.Label lbOut17;
        private System.Windows.Forms.Panel Pout31;
        private System.Windows.Forms.Label lbOut8;
        private System.Windows.Forms.Panel Pout7;
        private System.Windows.Forms.Label lbOut7;
        private System.Windows.Forms.Panel Pout8;
        private System.Windows.Forms.Label lbOut6;
        private System.Windows.Forms.Panel Pout9;
        private System.Windows.Forms.Label lbOut5;
        private System.Windows.Forms.Panel Pout10;
        private System.Windows.Forms.Label lbOut4;
        private System.Windows.Forms.Panel Pout11;
        private System.Windows.Forms.Label lbOut3;
        private System.Windows.Forms.Panel Pout12;
        private System.Windows.Forms.Label lbOut2;
        private System.Windows.Forms.Panel Pout13;
        private System.Windows.Forms.Label lbOut1;
        private System.Windows.Forms.Panel Pout14;
        private System.Windows.Forms.Panel Pout15;
        private System.Windows.Forms.Panel Pout16;
        private System.Windows.Forms.Panel Pout17;
        private System.Windows.Forms.Panel Pout18;
        private System.Windows.Forms.Panel Pout19;
        private System.Windows.Forms.Panel Pout20;
        private System.Windows.Forms.Panel Pout21;
        private System.Windows.Forms.Panel Pout22;
        private System.Windows.Forms.Panel Pout23;
        private System.Windows.Forms.Panel Pout24;
        private System.Windows.Forms.Panel Pout25;
        private System.Windows.Forms.Panel Pout26;
        private System.Windows.Forms.Panel Pout27;
        private System.Windows.Forms.Panel Pout28;
        private System.Windows.Forms.Panel Pout29;
        private System.Windows.Forms.Panel Pout30;
        private System.Windows.Forms.GroupBox groupBox9;
        private System.Windows.Forms.Label lbIn25;
        private System.Windows.Forms.Label lbIn32;
        private System.Windows.Forms.Label lbIn31;
        private System.Windows.Forms.Label lbIn30;
        private System.Windows.Forms.Label lbIn29;
        private System.Windows.Forms.Label lbIn28;
        private System.Windows.Forms.Label lbIn27;
        private System.Windows.Forms.Label lbIn26;
        private System.Windows.Forms.Label lbIn24;
        private System.Windows.Forms.Label lbIn23;
        private System.Windows.Forms.Label lbIn22;
        private System.Windows.Forms.Label lbIn21;
        private System.Windows.Forms.Label lbIn20;
        private System.Windows.Forms.Label lbIn19;
        private System.Windows.Forms.Label lbIn18;
        private System.Windows.Forms.Label lbIn17;
        private System.Windows.Forms.Label lbIn9;
        private System.Windows.Forms.Label lbIn16;
        private System.Windows.Forms.Label lbIn15;
        private System.Windows.Forms.Label lbIn14;
        private System.Windows.Forms.Label lbIn13;
        private System.Windows.Forms.Label lbIn12;
        private System.Windows.Forms.Label lbIn11;
        private System.Windows.Forms.Label lbIn10;
        private System.Windows.Forms.Label lbIn8;
        private System.Windows.Forms.Label lbIn7;
        private System.Windows.Forms.Label lbIn6;
        private System.Windows.Forms.Label lbIn5;
        private System.Windows.Forms.Label lbIn4;
        private System.Windows.Forms.Label lbIn3;
        private System.Windows.Forms.Label lbIn2;
        private System.Windows.Forms.Label lbIn1;
        private System.Windows.Forms.Panel Pin32;
        private System.Windows.Forms.Panel Pin31;
        private System.Windows.Forms.Panel Pin27;
        private System.Windows.Forms.Panel Pin1;
        private System.Windows.Forms.Panel Pin2;
        private System.Windows.Forms.Panel Pin3;
        private System.Windows.Forms.Panel Pin4;
        private System.Windows.Forms.Panel Pin5;
        private System.Windows.Forms.Panel Pin6;
        private System.Windows.Forms.Panel Pin7;
        private System.Windows.Forms.Panel Pin8;
        private System.Windows.Forms.Panel Pin9;
        private System.Windows.Forms.Panel Pin10;
        private System.Windows.Forms.Panel Pin11;
        private System.Windows.Forms.Panel Pin12;
        private System.Windows.Forms.Panel Pin13;
        private System.Windows.Forms.Panel Pin14;
        private System.Windows.Forms.Panel panel48;
        private System.Windows.Forms.Panel Pin15;
        private System.Windows.Forms.Panel Pin30;
        private System.Windows.Forms.Panel panel32;
        private System.Windows.Forms.Panel Pin29;
        private System.Windows.Forms.Panel Pin28;
        private System.Windows.Forms.Panel Pin26;
        private System.Windows.Forms.Panel Pin25;
        private System.Windows.Forms.Panel Pin24;
        private System.Windows.Forms.Panel Pin23;
        private System.Windows.Forms.Panel Pin22;
        private System.Windows.Forms.Panel Pin21;
        private System.Windows.Forms.Panel Pin20;
        private System.Windows.Forms.Panel Pin19;
        private System.Windows.Forms.Panel Pin18;
        private System.Windows.Forms.Panel Pin17;
        private System.Windows.Forms.Panel Pin16;
        private System.Windows.Forms.Panel panel64;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.GroupBox groupBox8;
        private System.Windows.Forms.Panel pnZeroC;
        private System.Windows.Forms.Panel panel24;
        private System.Windows.Forms.Label label14;
        private System.Windows.Forms.Panel panel25;
        private System.Windows.Forms.Label label15;
        private System.Windows.Forms.Panel panel26;
        private System.Windows.Forms.Label label16;
        private System.Windows.Forms.Label JollyC;
        private System.Windows.Forms.Label label21;
        private System.Windows.Forms.Panel pnZeroU;
        private System.Windows.Forms.Panel panel20;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Panel panel21;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.Panel panel22;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.Label JollyV;
        private System.Windows.Forms.Label label13;
        private System.Windows.Forms.Panel pnZeroV;
        private System.Windows.Forms.Panel pnZeroW;
        private System.Windows.Forms.Panel pnZeroZ;
        private System.Windows.Forms.Panel pnZeroY;
        private System.Windows.Forms.Panel pnZeroX;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.Label label86;
        private System.Windows.Forms.Panel panel5;
        private System.Windows.Forms.Label label87;
        private System.Windows.Forms.Panel panel16;
        private System.Windows.Forms.Label label88;
        private System.Windows.Forms.Label JollyU;
        private System.Windows.Forms.Label label90;
        private System.Windows.Forms.Label label28;
        private System.Windows.Forms.Panel panel15;
        private System.Windows.Forms.Label label19;
        private System.Windows.Forms.Panel panel14;
        private System.Windows.Forms.Label label18;
        private System.Windows.Forms.Panel panel13;
        private System.Windows.Forms.Label label17;
        private System.Windows.Forms.Panel panel12;
        private System.Windows.Forms.Label label36;
        private System.Windows.Forms.Label label34;
        private System.Windows.Forms.Label label37;
        private System.Windows.Forms.Label label27;
        private System.Windows.Forms.Label label38;
        private System.Windows.Forms.Label label26;
        private System.Windows.Forms.Label label39;
        private System.Windows.Forms.Label label25;
        private System.Windows.Forms.Panel panel8;
        private System.Windows.Forms.Panel panel7;
        private System.Windows.Forms.Panel panel9;
        private System.Windows.Forms.Panel panel6;
        private System.Windows.Forms.Panel panel10;
        private System.Windows.Forms.Panel panel11;
        private System.Windows.Forms.Panel panel17;
        private System.Windows.Forms.Panel panel18;
        /// <summary>
        /// The constructor selects its first entry.
        /// </summary>
        private System.Windows.Forms.ComboBox comboJolly;
        private System.Windows.Forms.Label JollyX;
        private System.Windows.Forms.Label JollyY;
        private System.Windows.Forms.Label JollyZ;
        private System.Windows.Forms.Label JollyA;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.RadioButton rbC;
        private System.Windows.Forms.RadioButton rbV;
        private System.Windows.Forms.RadioButton rbU;
        private System.Windows.Forms.RadioButton rbW;
        private System.Windows.Forms.RadioButton rbZ;
        private System.Windows.Forms.RadioButton rbY;
        private System.Windows.Forms.RadioButton rbX;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Panel panel27;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button button5;
        private System.Windows.Forms.Button button7;
        private System.Windows.Forms.Button button11;
        private System.Windows.Forms.Button button3;
        private System.Windows.Forms.Button button10;
        private System.Windows.Forms.Button button2;
        private System.Windows.Forms.Button button9;
        private System.Windows.Forms.Button button6;
        private System.Windows.Forms.Button button4;
        private System.Windows.Forms.TextBox textBox3;
        private System.Windows.Forms.Button button8;
        private System.Windows.Forms.Panel panel28;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.ToolStripMenuItem directConnectToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem directDisconnectToolStripMenuItem;
        private System.Windows.Forms.Timer timer4;
        private System.Windows.Forms.Panel panel29;
        private System.Windows.Forms.DataVisualization.Charting.Chart chart2;
        private System.Windows.Forms.Panel panel30;
        private System.Windows.Forms.Panel panel31;
        private System.Windows.Forms.Panel panel33;
        private System.Windows.Forms.ToolStripMenuItem clearTraceToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripSeparator clearToolStripMenuItem;
        private System.Windows.Forms.CheckBox chkStep;
        private System.Windows.Forms.Button button13;
        private System.Windows.Forms.ToolStripMenuItem optionToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem clearScopeToolStripMenuItem;
        /// <summary>
        /// A separate item from coloreToolStripMenuItem; the constructor does not hide this one.
        /// </summary>
        private System.Windows.Forms.ToolStripMenuItem coloreToolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem loadISO2thToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem coloreISO2thToolStripMenuItem;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Button button12;
        private System.Windows.Forms.Button button14;
        private System.Windows.Forms.Button button15;
        private System.Windows.Forms.Button button16;
        private System.Windows.Forms.ToolStripMenuItem t1006ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem t1006ToolStripMenuItem1;
        private System.Windows.Forms.Button button17;
        private System.Windows.Forms.Label label20;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.TextBox textBox2;
        private System.Windows.Forms.TextBox textBox1;
        private System.Windows.Forms.Button button18;
        private System.Windows.Forms.Button button19;
        private System.Windows.Forms.Button button20;
        private System.Windows.Forms.ToolStripMenuItem toolToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem selnovelDecoderToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem updateManagerToolStripMenuItem;
        private System.Diagnostics.Process process1;
        private System.Windows.Forms.ToolStripMenuItem eI400ToolStripMenuItem;
        private System.Windows.Forms.Label label99;
        /// <summary>
        /// When checked, DrawArco also adds each arc's end point to chart1.Series[0].
        /// </summary>
        private System.Windows.Forms.CheckBox chkPoint;
        private System.Windows.Forms.Button button21;
        /// <summary>
        /// Visible only when the folder tested in the constructor exists.
        /// </summary>
        private System.Windows.Forms.Button button22;
        private System.Windows.Forms.Button button23;
        private System.Windows.Forms.ToolStripMenuItem eI800ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem analisiToolStripMenuItem;
        private System.Windows.Forms.Button button24;
        private System.Windows.Forms.ToolStripMenuItem readConfigurazioneXMLToolStripMenuItem;
        private System.Windows.Forms.CheckBox checkBox2;
        private System.Windows.Forms.ProgressBar progressBar1;
        private System.Windows.Forms.RadioButton rbB;
        private System.Windows.Forms.Panel pnZeroB;
        private System.Windows.Forms.Panel panel23;
        private System.Windows.Forms.Label label22;
        private System.Windows.Forms.Panel panel34;
        private System.Windows.Forms.Label label23;
        private System.Windows.Forms.Panel panel35;
        private System.Windows.Forms.Label label24;
        private System.Windows.Forms.Label JollyB;
        private System.Windows.Forms.Label label30;
        private System.Windows.Forms.ToolStripMenuItem testConfigurazioneToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem loadToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem saveToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem coilToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem t1110ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem eIxxxToolStripMenuItem;
    }
}
