using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using Timer = System.Windows.Forms.Timer;
using Xunit;

namespace ISOVisual.Tests
{
    /// <summary>
    /// The ISO plot job: the file is read again and drawn by timer1_Tick, as "Load ISO" and "Replot" start it;
    /// the machine's position drawn from its ASSI reply; and the ISO program written from a DXF drawing.
    /// </summary>
    [Collection("X display")]
    public class IsoPlotTests
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;

        static object Field(Form1 f, string name) => typeof(Form1).GetField(name, Any).GetValue(f);
        static void SetField(Form1 f, string name, object v) => typeof(Form1).GetField(name, Any).SetValue(f, v);
        static void Call(Form1 f, string handler) => typeof(Form1).GetMethod(handler, Any).Invoke(f, new object[] { f, EventArgs.Empty });

        /// <summary>Loads the lines as the first ISO path (what Load ISO does after its dialog) and plots them.</summary>
        static Chart Plot(Form1 f, params string[] iso)
        {
            string path = Path.Combine(Path.GetTempPath(), "isovisual_test_" + Guid.NewGuid().ToString("N") + ".iso");
            File.WriteAllLines(path, iso);
            try
            {
                SetField(f, "qualeISO", (short)1);
                SetField(f, "ISOpath", path);
                Call(f, "button13_Click");
                Assert.True(((Timer)Field(f, "timer1")).Enabled);
                Call(f, "timer1_Tick");
                return (Chart)Field(f, "chart1");
            }
            finally
            {
                File.Delete(path);
            }
        }

        static double Dist(DataPoint p, double cx, double cy) => Math.Sqrt(Math.Pow(p.XValue - cx, 2) + Math.Pow(p.YValues[0] - cy, 2));

        [Fact]
        public void PlotsRapidsLinesAndArcsInXY()
        {
            using (Form1 f = new Form1())
            {
                Chart chart = Plot(f, "(pezzo)", "G00 X0 Y0", "G01 X10 Y0 F3000", "G02 X20 Y0 R5", "G03 X30 Y0 R5", "M30");

                // The rapid goes to series 3 too; the trace (series 1) holds the rapid, the line end and both arcs.
                Assert.Equal(new[] { 0.0, 0.0 }, new[] { chart.Series[3].Points.Single().XValue, chart.Series[3].Points.Single().YValues[0] });
                var trace = chart.Series[1].Points.ToList();
                Assert.Equal(10.0, trace[1].XValue);
                Assert.Equal(0.0, trace[1].YValues[0]);

                // G02 from (10,0) to (20,0) R5: half circle round (15,0) over the top; G03 R5 to (30,0): round (25,0) below.
                var g02 = trace.Skip(2).TakeWhile(p => p.XValue <= 20.0001).ToList();
                var g03 = trace.Skip(2 + g02.Count).ToList();
                Assert.All(g02, p => Assert.InRange(Dist(p, 15, 0), 4.99, 5.01));
                Assert.All(g03, p => Assert.InRange(Dist(p, 25, 0), 4.99, 5.01));
                Assert.InRange(g02.Max(p => p.YValues[0]), 4.99, 5.01);
                Assert.InRange(g03.Min(p => p.YValues[0]), -5.01, -4.99);
                Assert.InRange(g03.Last().XValue, 29.99, 30.01);
                Assert.InRange(g03.Last().YValues[0], -0.01, 0.01);

                // The list shows the program, the last line selected once the plot is done.
                ListBox list = (ListBox)Field(f, "listBox1");
                Assert.Equal(6, list.Items.Count);
                Assert.Equal(5, list.SelectedIndex);
            }
        }

        [Fact]
        public void NegatedRadiusMovesTheArcCentreAcrossTheChord()
        {
            using (Form1 f = new Form1())
            {
                // R10 over a chord of 10: the centre lies 8.66 off the chord, on the side the radius sign picks.
                Chart chart = Plot(f, "G00 X10 Y0", "G02 X20 Y0 R10");
                var arc = chart.Series[1].Points.Skip(1).ToList();
                Assert.All(arc, p => Assert.InRange(Dist(p, 15, 8.66), 9.99, 10.01));

                Call(f, "raggioNegatoToolStripMenuItem_Click");
                chart.Series[1].Points.Clear();
                Plot(f, "G00 X10 Y0", "G02 X20 Y0 R10");
                arc = chart.Series[1].Points.Skip(1).ToList();
                Assert.All(arc, p => Assert.InRange(Dist(p, 15, -8.66), 9.99, 10.01));
            }
        }

        [Fact]
        public void WordBeforeACommentIsKept()
        {
            using (Form1 f = new Form1())
            {
                Chart chart = Plot(f, "G00 X0 Y0", "G01 X10 Y5 (taglio)");
                DataPoint end = chart.Series[1].Points.Last();
                Assert.Equal(new[] { 10.0, 5.0 }, new[] { end.XValue, end.YValues[0] });
            }
        }

        [Fact]
        public void CodesStartingWith1To3AreNoMoves()
        {
            using (Form1 f = new Form1())
            {
                // G28 (home return) and G17 (plane) draw nothing; G1 followed by a U word still cuts.
                Chart chart = Plot(f, "G00 X0 Y0", "G28 X5 Y5", "G17 X7 Y7", "G1 U2 X10 Y0");
                var trace = chart.Series[1].Points.ToList();
                Assert.Equal(new[] { 0.0, 10.0 }, trace.Select(p => p.XValue));
                Assert.Equal(new[] { 0.0, 0.0 }, trace.Select(p => p.YValues[0]));
            }
        }

        [Fact]
        public void XZPlanePlotsXAgainstZ()
        {
            using (Form1 f = new Form1())
            {
                Call(f, "xZToolStripMenuItem_Click");
                Chart chart = Plot(f, "G00 X0 Y50 Z0", "G01 X10 Y60 Z-3", "G01 Z-5");

                // The line with Z only carries no X or Y, so it draws nothing.
                var trace = chart.Series[1].Points.ToList();
                Assert.Equal(2, trace.Count);
                Assert.Equal(10.0, trace[1].XValue);
                Assert.Equal(-3.0, trace[1].YValues[0]);
            }
        }

        [Fact]
        public void XZPointMarksUseZ()
        {
            using (Form1 f = new Form1())
            {
                ((CheckBox)Field(f, "chkPoint")).Checked = true;
                Call(f, "xZToolStripMenuItem_Click");
                Chart chart = Plot(f, "G00 X0 Y50 Z0", "G01 X10 Y60 Z-3");
                Assert.Equal(-3.0, chart.Series[0].Points.Single().YValues[0]);
            }
        }

        [Fact]
        public void MachinePositionMarkReadsThePointOfTheReply()
        {
            // An Italian Windows (decimal comma) polls a machine that writes its numbers with a point.
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            TcpListener machine = new TcpListener(IPAddress.Loopback, 0);
            machine.Start();
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("it-IT");
                using (Form1 f = new Form1())
                using (TcpClient client = new TcpClient())
                {
                    client.Connect(IPAddress.Loopback, ((IPEndPoint)machine.LocalEndpoint).Port);
                    using (TcpClient link = machine.AcceptTcpClient())
                    {
                        byte[] reply = Encoding.ASCII.GetBytes("ASSI;12.5;0;0;1;1;7.25;0;0;1;1");
                        link.GetStream().Write(reply, 0, reply.Length);
                        SetField(f, "client", client);
                        Call(f, "timer2_Tick_1");
                    }
                    // The trace point and the strip lines that mark it stand at X 12.5, Y 7.25.
                    Chart chart = (Chart)Field(f, "chart1");
                    Assert.Equal(12.5, chart.Series[4].Points.Single().XValue, 3);
                    Assert.Equal(12.5, chart.ChartAreas[0].AxisX.StripLines.Single().IntervalOffset, 3);
                    Assert.Equal(7.25, chart.ChartAreas[0].AxisY.StripLines.Single().IntervalOffset, 3);
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
                machine.Stop();
            }
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void CompensatedLongArcKeepsItsLongWayRound(bool openLineFirst)
        {
            // An arc of R10 round (0,0) from 0 to 270 degrees (counter-clockwise, the long way), then
            // a line turning right by 45 degrees, converted with a tool offset of 1 to the right: the
            // inner corner pulls the arc's end back a little, and it still sweeps about 268 degrees.
            // An open line ahead of them must not change how the arc is read.
            string dir = Path.Combine(Path.GetTempPath(), "isovisual_dxf_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(dir, "DXF"));
            try
            {
                foreach (string part in new[] { "InitProg", "EndProg", "PreG0", "PostG0" })
                    File.WriteAllText(Path.Combine(dir, "DXF", part + ".iso"), "");
                string dxf = Path.Combine(dir, "pezzo.dxf");
                File.WriteAllLines(dxf, new[] { "0", "SECTION", "2", "ENTITIES" }.Concat(openLineFirst
                    ? new[] { "0", "LINE", "10", "-50.0", "20", "0.0", "11", "-50.0", "21", "10.0" } : new string[0]).Concat(new[] {
                    "0", "ARC", "10", "0.0", "20", "0.0", "40", "10.0", "50", "0.0", "51", "270.0",
                    "0", "LINE", "10", "0.0", "20", "-10.0", "11", "20.0", "21", "-30.0",
                    "0", "ENDSEC", "0", "EOF" }));

                Type conv = typeof(Form1).Assembly.GetType("CNC.DXF_ISO");
                Type optType = conv.GetNestedType("optionDXF");
                object opt = Activator.CreateInstance(optType);
                optType.GetField("CompensazioneUt").SetValue(opt, -1.0);
                optType.GetField("tollerance").SetValue(opt, 0.1);
                optType.GetField("fDec").SetValue(opt, "0.000");
                optType.GetField("ApplicationFolder").SetValue(opt, dir);
                string[] iso = (string[])conv.GetMethod("DXF2ISO").Invoke(Activator.CreateInstance(conv), new object[] { dxf, opt });

                // Counter-clockwise and over 180 degrees: G03 with a negative R of the offset radius.
                string arc = iso.Single(l => l.Contains("R"));
                Assert.Matches("^N[0-9]+G03X.*R-11\\.010$", arc);
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }
}
