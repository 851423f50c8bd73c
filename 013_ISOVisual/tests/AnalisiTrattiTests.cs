using System;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace ISOVisual.Tests
{
    /// <summary>Trace analysis: an ISO file opened in FrmAnalisiTratti is listed segment by segment.</summary>
    [Collection("X display")]
    public class AnalisiTrattiTests
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;

        /// <summary>Writes the lines to an ISO file and opens it in the form, as its file dialog does.</summary>
        static void Apri(FrmAnalisiTratti f, params string[] righe)
        {
            string path = Path.Combine(Path.GetTempPath(), "isovisual_tratti_" + Guid.NewGuid().ToString("N") + ".iso");
            File.WriteAllLines(path, righe);
            try
            {
                OpenFileDialog dlg = (OpenFileDialog)typeof(FrmAnalisiTratti).GetField("openFileDialog2", Any).GetValue(f);
                dlg.FileName = path;
                typeof(FrmAnalisiTratti).GetMethod("openFileDialog2_FileOk", Any).Invoke(f, new object[] { dlg, new CancelEventArgs() });
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void OpenedFileIsListedPerSegment()
        {
            using (FrmAnalisiTratti f = new FrmAnalisiTratti())
            {
                Apri(f, "G00 X0 Y0", "G01 X10 Y0 F1000", "G01 X10 Y10", "G01 X0 Y10");
                var t = f.tracciato;
                Assert.Equal(4, t.Count);
                Assert.Equal(0, t[0].type);
                // Three straight cuts of 10 at feed 1000, heading 0, 90 and 180 degrees.
                for (int i = 1; i < 4; i++)
                {
                    Assert.Equal(1, t[i].type);
                    Assert.Equal(10.0, t[i].lenght, 6);
                    Assert.Equal(1000.0, t[i].feed);
                    Assert.Equal((i - 1) * 90.0, t[i].angoloIni * 180.0 / Math.PI, 6);
                }
                ListBox list2 = (ListBox)typeof(FrmAnalisiTratti).GetField("listBox2", Any).GetValue(f);
                Assert.Equal(4, list2.Items.Count);
            }
        }

        [Fact]
        public void CommentsAndNonMotionCodesAddNoSegment()
        {
            // The cut ends in a comment; G28 (home return) is no arc.
            using (FrmAnalisiTratti f = new FrmAnalisiTratti())
            {
                Apri(f, "G00 X0 Y0", "G01 X10 Y0 F1000 (taglio)", "G28 X0 Y0");
                var t = f.tracciato;
                Assert.Equal(2, t.Count);
                Assert.Equal(1, t[1].type);
                Assert.Equal(10.0, t[1].lenght, 6);
            }
        }

        [Fact]
        public void ArcLengthIsRadiusTimesSweep()
        {
            // Clockwise from (0,0) to (50,50) about (0,50): a 270° arc of R50; then a semicircle of R50.
            using (FrmAnalisiTratti f = new FrmAnalisiTratti())
            {
                Apri(f, "G00 X0 Y0", "G02 X50 Y50 R50 F1000", "G02 X150 Y50 R50");
                var t = f.tracciato;
                Assert.Equal(3, t.Count);
                Assert.Equal(2, t[1].type);
                // The centre is found to 0.01, hence the tolerance.
                Assert.Equal(235.62, t[1].lenght, 0.01);
                Assert.Equal(2, t[2].type);
                Assert.Equal(157.08, t[2].lenght, 0.01);
            }
        }
    }
}
