/*
 * Lets the user view and navigate a chart of toolpath data: wheel zoom, mouse-drag panning and
 * zoom reset on chart1, a point file loaded from disk, and an ISO program replayed line by line in
 * timer1_Tick. chart1_MouseDown saves the view and the press position, chart1_MouseMove pans from
 * them while InMove is set, and chart1_MouseUp clears the flag. The ISO replay keeps the motion
 * mode and last coordinates across lines, draws into chart1 series chosen by piano (XY or XZ
 * plane) and qualeISO, and in step mode waits until the Run menu sets run. timer2_Tick_1 asks a
 * socket peer for a position and marks it with points and blue strip lines.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms.DataVisualization.Charting;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

using System.Net.Sockets;

namespace ISOVisual
{
    public partial class Form1 : Form
    {
        #region " Forms Events "

        /// <summary>
        /// Wheel zoom keeps the view's lower-left corner fixed and only moves the upper edges, so
        /// repeated turns grow or shrink the view toward that corner rather than around the
        /// pointer.
        /// </summary>
        private void Form1_MouseWheel(object sender, MouseEventArgs e)
        {
            if (e.Delta < 0)
            {
                double xMin = chart1.ChartAreas[0].AxisX.ScaleView.ViewMinimum;
                double xMax = chart1.ChartAreas[0].AxisX.ScaleView.ViewMaximum;
                double yMin = chart1.ChartAreas[0].AxisY.ScaleView.ViewMinimum;
                double yMax = chart1.ChartAreas[0].AxisY.ScaleView.ViewMaximum;

                double posXStart = xMin;
                // Turning the wheel down divides the span by 0.9, for example X view 0..100
                // becomes 0..111.1, so this direction zooms out.
                double posXFinish = xMin + (xMax - xMin) / 0.9;
                double posYStart = yMin;
                double posYFinish = yMin + (yMax - yMin) / 0.9;
                chart1.ChartAreas[0].AxisX.ScaleView.Zoom(posXStart, posXFinish);
                chart1.ChartAreas[0].AxisY.ScaleView.Zoom(posYStart, posYFinish);
            }

            if (e.Delta > 0)
            {
                double xMin = chart1.ChartAreas[0].AxisX.ScaleView.ViewMinimum;
                double xMax = chart1.ChartAreas[0].AxisX.ScaleView.ViewMaximum;
                double yMin = chart1.ChartAreas[0].AxisY.ScaleView.ViewMinimum;
                double yMax = chart1.ChartAreas[0].AxisY.ScaleView.ViewMaximum;

                double posXStart = xMin;
                // Turning the wheel up multiplies the span by 0.9, for example X view 0..100
                // becomes 0..90, so this direction zooms in.
                double posXFinish = xMin + (xMax - xMin) * 0.9;
                double posYStart = yMin;
                double posYFinish = yMin + (yMax - yMin) * 0.9;
                chart1.ChartAreas[0].AxisX.ScaleView.Zoom(posXStart, posXFinish);
                chart1.ChartAreas[0].AxisY.ScaleView.Zoom(posYStart, posYFinish);
            }
        }

        /// <summary>
        /// Reads a text file of "x;y" lines and adds each point to series 0 and series 1 of chart1,
        /// appending to what is already drawn.
        /// </summary>
        private void loadPointToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // With the cursors' user selection off, a left drag is not taken as a cursor selection
            // and is left to the mouse-down and mouse-move handlers for panning.
            chart1.ChartAreas[0].CursorX.IsUserEnabled = false;
            chart1.ChartAreas[0].CursorX.IsUserSelectionEnabled = false;
            chart1.ChartAreas[0].CursorY.IsUserEnabled = false;
            chart1.ChartAreas[0].CursorY.IsUserSelectionEnabled = false;

            if (this.openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                string[] sr = new string[15000];
                string[] words = new string[3];
                sr = File.ReadAllLines(openFileDialog1.FileName);

                char dec = '.';
                // The file's decimal mark is guessed from the first line only: a comma anywhere in
                // it makes every line's commas be read as decimal marks, otherwise the dot is
                // used. Both are swapped for nDecOut before parsing.
                if (sr.Length > 0 && sr[0].Contains(",")) dec = ',';

                for (long ni = 0; ni < sr.Length; ni++)
                {
                    words = sr[ni].Split(';');
                    // A line with fewer than two fields or with text that is not a number throws
                    // and is skipped by the empty catch, so headers and blank lines drop out. With
                    // a comma file, "1,5;2" gives the point (1.5, 2) once the comma is swapped for
                    // nDecOut.
                    try
                    {
                        chart1.Series[0].Points.AddXY(Single.Parse(words[0].Replace(dec, nDecOut)), Single.Parse(words[1].Replace(dec, nDecOut)));
                        chart1.Series[1].Points.AddXY(Single.Parse(words[0].Replace(dec, nDecOut)), Single.Parse(words[1].Replace(dec, nDecOut)));
                    }
                    catch
                    { }
                }
            }
        }

        /// <summary>
        /// Empties series 0 to 6 of chart1 and series 0 to 3 of chart2 but leaves the zoom and the
        /// strip lines as they are.
        /// </summary>
        private void clearAreaToolStripMenuItem_Click(object sender, EventArgs e)
        {
            chart1.Series[0].Points.Clear();
            chart1.Series[1].Points.Clear();
            chart1.Series[2].Points.Clear();
            chart1.Series[3].Points.Clear();
            chart1.Series[4].Points.Clear();
            chart1.Series[5].Points.Clear();
            chart1.Series[6].Points.Clear();
            chart2.Series[0].Points.Clear();
            chart2.Series[1].Points.Clear();
            chart2.Series[2].Points.Clear(); chart2.Series[3].Points.Clear();
            elapsedTime = 0;
        }

        /// <summary>
        /// Ties the axis range to the chart's pixel size: a chart 800 pixels wide gets an X axis
        /// from -4800 to 4800. The pan in chart1_MouseMove stops at these minimums.
        /// </summary>
        private void Form1_Resize(object sender, EventArgs e)
        {
            this.chart1.ChartAreas[0].AxisX.Minimum = -this.chart1.Width * 6;
            this.chart1.ChartAreas[0].AxisY.Minimum = -this.chart1.Height * 6;
            this.chart1.ChartAreas[0].AxisX.Maximum = this.chart1.Width * 6;
            this.chart1.ChartAreas[0].AxisY.Maximum = this.chart1.Height * 6;
        }

        /// <summary>
        /// Stores the view and the press pixel as the fixed reference for the whole drag, so each
        /// move pans from the view as it was at the press rather than adding up small steps.
        /// </summary>
        private void chart1_MouseDown(object sender, MouseEventArgs e)
        {
            ViewXmin = chart1.ChartAreas[0].AxisX.ScaleView.ViewMinimum;
            ViewXmax = chart1.ChartAreas[0].AxisX.ScaleView.ViewMaximum;
            ViewYmin = chart1.ChartAreas[0].AxisY.ScaleView.ViewMinimum;
            ViewYmax = chart1.ChartAreas[0].AxisY.ScaleView.ViewMaximum;

            Xpress = e.X;
            Ypress = e.Y;
            InMove = true;
        }

        /// <summary>
        /// Panning only happens while a button is held, at least one axis is zoomed and the pointer
        /// is inside the chart's client size.
        /// </summary>
        private void chart1_MouseMove(object sender, MouseEventArgs e)
        {
            if (InMove)
                if (chart1.ChartAreas[0].AxisX.ScaleView.IsZoomed || chart1.ChartAreas[0].AxisY.ScaleView.IsZoomed)
                {
                    if (e.X > 0 && e.Y > 0 && e.X < chart1.Width && e.Y < chart1.Height)
                    {
                        // The shift is the axis value under the press pixel minus the value under
                        // the pointer, added to both view edges. Dragging right makes the shift
                        // negative and moves the view left. If the new minimum would drop to the
                        // axis minimum or below, the view is placed at that minimum with its width
                        // kept: with a minimum of -4800 and a view of -4795..-4695 shifted by -10,
                        // the view becomes -4800..-4700. Only the lower edge is held this way.
                        if ((ViewXmin + (chart1.ChartAreas[0].AxisX.PixelPositionToValue(Xpress) - chart1.ChartAreas[0].AxisX.PixelPositionToValue(e.X))) > chart1.ChartAreas[0].Axes[0].Minimum) chart1.ChartAreas[0].AxisX.ScaleView.Zoom(ViewXmin + (chart1.ChartAreas[0].AxisX.PixelPositionToValue(Xpress) - chart1.ChartAreas[0].AxisX.PixelPositionToValue(e.X)), ViewXmax + (chart1.ChartAreas[0].AxisX.PixelPositionToValue(Xpress) - chart1.ChartAreas[0].AxisX.PixelPositionToValue(e.X))); else chart1.ChartAreas[0].AxisX.ScaleView.Zoom(chart1.ChartAreas[0].Axes[0].Minimum, (ViewXmax + chart1.ChartAreas[0].Axes[0].Minimum) - ViewXmin);
                        // Same pan for Y with Axes[1]; the pixel-to-value mapping already accounts
                        // for the Y axis growing upward while pixel Y grows downward.
                        if ((ViewYmin + (chart1.ChartAreas[0].AxisY.PixelPositionToValue(Ypress) - chart1.ChartAreas[0].AxisY.PixelPositionToValue(e.Y))) > chart1.ChartAreas[0].Axes[1].Minimum) chart1.ChartAreas[0].AxisY.ScaleView.Zoom(ViewYmin + (chart1.ChartAreas[0].AxisY.PixelPositionToValue(Ypress) - chart1.ChartAreas[0].AxisY.PixelPositionToValue(e.Y)), ViewYmax + (chart1.ChartAreas[0].AxisY.PixelPositionToValue(Ypress) - chart1.ChartAreas[0].AxisY.PixelPositionToValue(e.Y))); else chart1.ChartAreas[0].AxisY.ScaleView.Zoom(chart1.ChartAreas[0].Axes[1].Minimum, (ViewYmax + chart1.ChartAreas[0].Axes[1].Minimum) - ViewYmin);
                    }
                }
        }

        private void chart1_MouseUp(object sender, MouseEventArgs e)
        {
            InMove = false;
        }

        private void resetZoomToolStripMenuItem_Click(object sender, EventArgs e)
        {
            chart1.ChartAreas[0].AxisX.ScaleView.ZoomReset();
            chart1.ChartAreas[0].AxisY.ScaleView.ZoomReset();
            zz = 1;
        }

        /// <summary>
        /// Loads an ISO program into listBox1 and starts the replay. qualeISO set to 1 makes the
        /// whole toolpath go into series 1, the series that loaded points also use.
        /// </summary>
        private void loadISOToolStripMenuItem_Click(object sender, EventArgs e)
        {
            chart1.ChartAreas[0].CursorX.IsUserEnabled = false;
            chart1.ChartAreas[0].CursorX.IsUserSelectionEnabled = false;
            chart1.ChartAreas[0].CursorY.IsUserEnabled = false;
            chart1.ChartAreas[0].CursorY.IsUserSelectionEnabled = false;

            qualeISO = 1;
            if (this.openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                ISOpath = openFileDialog1.FileName;
                listBox1.Items.Clear();
                listBox1.Items.AddRange(File.ReadAllLines(ISOpath));
                // Parsing is deferred to the next timer1 tick, which reads the file again from
                // ISOpath, so list box row ni and parsed line ni are the same line.
                timer1.Enabled = true;
            }
        }

        private void esciToolStripMenuItem_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Replays the ISO program from ISOpath onto chart1 in one run. The motion flags and
        /// newX/newY/newZ/radius live for the whole run rather than one line, so a mode and any
        /// coordinate not written on a line carry over from earlier lines.
        /// </summary>
        private void timer1_Tick(object sender, EventArgs e)
        {
            string[] sr = new string[15000];
            string[] words = new string[10];
            bool GC, G01, G02, G03;
            double newX = 0, newY = 0, newZ = 0, radius = 0;
            GC = G01 = G02 = G03 = false;

            // Switching the timer off first makes each load replay the program once, even while
            // step mode holds this handler open with DoEvents.
            timer1.Enabled = false;

            // Any of these characters starts a new word. '(' opens a comment that runs to the next
            // character in LimitC. The slots filled with Char.MinValue only match a NUL character
            // in the line.
            char[] Limit = new char[32];
            char[] LimitC = new char[16];

            Limit[0] = 'G';
            Limit[1] = 'S';
            Limit[2] = 'T';
            Limit[3] = 'M';
            Limit[4] = 'F';
            Limit[5] = 'X';
            Limit[6] = 'Y';
            Limit[7] = 'Z';
            Limit[8] = 'A';
            Limit[9] = 'R';
            Limit[10] = '(';
            Limit[11] = 'D';
            Limit[12] = 'P';
            Limit[13] = ')';
            Limit[14] = 'B';
            Limit[15] = '#';
            Limit[16] = 'H';
            Limit[17] = '<';
            Limit[18] = '>';
            Limit[19] = '[';
            Limit[20] = 'L';
            Limit[21] = 'I';
            Limit[22] = 'J';
            Limit[23] = 'N';
            Limit[24] = 'W';
            Limit[25] = Char.MinValue;
            Limit[26] = Char.MinValue;
            Limit[27] = Char.MinValue;
            Limit[28] = Char.MinValue;
            Limit[29] = Char.MinValue;
            Limit[30] = Char.MinValue;
            Limit[31] = Char.MinValue;

            LimitC[0] = ')';
            LimitC[1] = Char.MinValue;
            LimitC[2] = Char.MinValue;
            LimitC[3] = Char.MinValue;
            LimitC[4] = Char.MinValue;
            LimitC[5] = Char.MinValue;
            LimitC[6] = Char.MinValue;
            LimitC[7] = Char.MinValue;
            LimitC[8] = Char.MinValue;
            LimitC[9] = Char.MinValue;
            LimitC[10] = Char.MinValue;
            LimitC[11] = Char.MinValue;
            LimitC[12] = Char.MinValue;
            LimitC[13] = Char.MinValue;
            LimitC[14] = Char.MinValue;
            LimitC[15] = Char.MinValue;

            sr = File.ReadAllLines(ISOpath);
            long ni = 0;

            // The IsDisposed test stops the replay if the form was closed while DoEvents ran in
            // step mode.
            while (ni < sr.Length && !IsDisposed)
            {

                listBox1.SelectedIndex = (Int32)ni;

                Int32 indexS = 0;
                Int16 index = 0;

                Int32 bigIndex = 0;
                Int32 bigIndex2 = 0;
                indexS = -1;
                bigIndex2 = 0;

                // Splits the line into words, each running from one delimiter up to the next and
                // keeping any trailing spaces. "G01 X10.5 Y2" gives "G01 ", "X10.5 " and "Y2": the
                // first delimiter at 0 yields nothing, each later one closes the word begun at
                // bigIndex2, and the rest after the last delimiter is the final word. With ten
                // passes a line gives at most ten words, which fills the words array, and text
                // after that is dropped.
                for (Int32 j = 0; j < 10; j++)
                {
                    bigIndex = indexS + 1;
                    indexS = sr[ni].IndexOfAny(Limit, bigIndex);
                    if (indexS == -1)
                    {
                        if (bigIndex2 < sr[ni].Length) words[index++] = sr[ni].Substring(bigIndex2);
                        break;
                    }


                    // The text before a comment becomes a word. The search then jumps past the
                    // closing ')' and the next word starts after it. If the comment is never
                    // closed, the rest of the line is dropped.
                    if (sr[ni][indexS] == Limit[10])
                    {
                        if (bigIndex > 0 && indexS > bigIndex2) words[index++] = sr[ni].Substring(bigIndex2, indexS - bigIndex2);
                        indexS = sr[ni].IndexOfAny(LimitC, indexS + 1);
                        if (indexS == -1)
                        {
                            break;
                        }
                        bigIndex = indexS;
                        bigIndex2 = indexS + 1;
                    }
                    else if (bigIndex > 0)
                    {
                        // Text before the first delimiter is not emitted here, because bigIndex2
                        // stays 0 and that text starts the first word. "N10 G01" gives "N10 " and
                        // "G01".
                        words[index++] = sr[ni].Substring(bigIndex2, indexS - bigIndex2);
                        bigIndex2 = indexS;
                    }
                }

                // Blank lines and comment-only lines give no word and are skipped without touching
                // the motion state.
                if (index == 0 || words[index - 1].Length == 0)
                { ni++; continue; }

                // Each word is tested in order and only its first matching branch acts. A G word
                // sets the motion mode, an M or "@" word clears it, and X, Y, Z and R words update
                // the target and the radius.
                Int32 i2 = 0;
                bool foundX = false, foundY = false;
                while (i2 < index)
                {
                    try
                    {
                        // G1, G2 and G3 must not be followed by another digit, so G17, G20 or G28
                        // are no moves. The order of the other tests matters because Contains
                        // matches substrings: "G04" must come before "G0", and each two-digit form
                        // shares a branch with its one-digit form.
                        if (words[i2].Contains("G100"))
                        {
                            GC = false;
                            G02 = false;
                            G03 = false;
                            G01 = false;
                        }
                        else if (Regex.IsMatch(words[i2], "G0?1(?![0-9])"))
                        {
                            GC = false;
                            G02 = false;
                            G03 = false;
                            G01 = true;
                        }
                        else if (Regex.IsMatch(words[i2], "G0?2(?![0-9])"))
                        {
                            GC = false;
                            G02 = true;
                            G03 = false;
                            G01 = false;
                        }
                        else if (Regex.IsMatch(words[i2], "G0?3(?![0-9])"))
                        {
                            GC = false;
                            G02 = false;
                            G03 = true;
                            G01 = false;
                        }
                        else if (words[i2].Contains("G04") || words[i2].Contains("G4"))
                        {
                            GC = false;
                            G02 = false;
                            G03 = false;
                            G01 = false;
                        }
                        else if (words[i2].Contains("G00") || words[i2].Contains("G0"))
                        {
                            GC = true;
                            G02 = false;
                            G03 = false;
                            G01 = false;
                        }
                        else if (words[i2].Contains("G"))
                        {
                            GC = false;
                            G02 = false;
                            G03 = false;
                            G01 = false;
                        }
                        else if (words[i2].Contains("M"))
                        {
                            GC = false;
                            G02 = false;
                            G03 = false;
                            G01 = false;
                        }
                        else if (words[i2].Contains("@"))
                        {
                            GC = false;
                            G02 = false;
                            G03 = false;
                            G01 = false;
                        }
                        else if (words[i2].Contains("X"))
                        {
                            // Substring(1) drops the axis letter. TryParse writes 0 when the
                            // number is bad, so a malformed X becomes 0 rather than keeping the
                            // previous value.
                            Double.TryParse(words[i2].Substring(1).Replace(nDecIn, nDecOut), out newX);
                            foundX = true;
                        }
                        else if (words[i2].Contains("Y"))
                        {
                            Double.TryParse(words[i2].Substring(1).Replace(nDecIn, nDecOut), out newY);
                            foundY = true;
                        }
                        else if (words[i2].Contains("Z"))
                            Double.TryParse(words[i2].Substring(1).Replace(nDecIn, nDecOut), out newZ);
                        else if (words[i2].Contains("R"))
                            Double.TryParse(words[i2].Substring(1).Replace(nDecIn, nDecOut), out radius);
                        i2++;
                    }
                    catch
                    { }
                }
                // A line with neither X nor Y ends any mode. A Z-only line therefore draws
                // nothing, and a later line with only coordinates draws nothing until a new G word
                // sets a mode again.
                if (!foundX && !foundY)
                {
                    GC = false;
                    G02 = false;
                    G03 = false;
                    G01 = false;
                }
                // With piano 0 the point is (X, Y) and with piano 1 it is (X, Z). Rapid moves also
                // go into series 3 so they can be told apart from cutting moves.
                if (GC)
                {
                    if (piano == 0)
                    {
                        chart1.Series[3].Points.AddXY(newX, newY);
                        chart1.Series[qualeISO].Points.AddXY(newX, newY);

                    }
                    else if (piano == 1)
                    {
                        chart1.Series[3].Points.AddXY(newX, newZ);
                        chart1.Series[qualeISO].Points.AddXY(newX, newZ);
                    }
                    // The end point is kept as the start of the next arc, so every drawn move
                    // updates lastX, lastY and lastZ.
                    lastX = newX;
                    lastY = newY;
                    lastZ = newZ;
                    // Clearing run after each drawn move makes step mode pause here. Lines that
                    // draw nothing leave run as it was and do not pause.
                    run = false;
                }
                else if (G01)
                {
                    // For a G01 line, series 0 gets the point only while chkPoint is checked;
                    // series qualeISO always does. A modal example: "G01 X10" then "Y5" draws a
                    // line to (10, 5) because X and G01 carry over.
                    if (piano == 0)
                    {
                        if (chkPoint.Checked) chart1.Series[0].Points.AddXY(newX, newY);
                        chart1.Series[qualeISO].Points.AddXY(newX, newY);
                    }
                    else if (piano == 1)
                    {
                        if (chkPoint.Checked) chart1.Series[0].Points.AddXY(newX, newZ);
                        chart1.Series[qualeISO].Points.AddXY(newX, newZ);
                    }
                    lastX = newX;
                    lastY = newY;
                    lastZ = newZ;
                    run = false;
                }
                else if (G02)
                {
                    // The menu's check flips the sign of the R value passed to DrawArco for every
                    // arc.
                    if (raggioNegatoToolStripMenuItem.Checked) SegnoRaggio = -1; else SegnoRaggio = 1;
                    if (piano == 0)
                    {
                        // The arc runs from the last end point to the new one. The direction
                        // argument for G02 is 1 in the XY plane and 0 in the XZ plane, the
                        // opposite of G03's.
                        DrawArco(SegnoRaggio * radius, lastX, newX, lastY, newY, 1, qualeISO);
                    }
                    else if (piano == 1)
                    {
                        DrawArco(SegnoRaggio * radius, lastX, newX, lastZ, newZ, 0, qualeISO);
                    }
                    lastX = newX;
                    lastY = newY;
                    lastZ = newZ;
                    run = false;
                }
                else if (G03)
                {
                    if (raggioNegatoToolStripMenuItem.Checked) SegnoRaggio = -1; else SegnoRaggio = 1;
                    if (piano == 0)
                    {
                        DrawArco(SegnoRaggio * radius, lastX, newX, lastY, newY, 0, qualeISO);
                    }
                    else if (piano == 1)
                    {
                        DrawArco(SegnoRaggio * radius, lastX, newX, lastZ, newZ, 1, qualeISO);
                    }
                    lastX = newX;
                    lastY = newY;
                    lastZ = newZ;
                    run = false;
                }
                // In step mode the UI thread spins on DoEvents, which keeps the form responsive,
                // until the Run menu sets run or the form is disposed.
                if (chkStep.Checked)
                {
                    while (!run && !IsDisposed)
                    {
                        System.Threading.Thread.Sleep(1);
                        System.Windows.Forms.Application.DoEvents();
                    }
                }
                ni++;
            }
            timer3.Enabled = false;
        }

        private void iSOStepToolStripMenuItem_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Sets run, which lets timer1_Tick go past the step-mode wait for the current line.
        /// </summary>
        private void runToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            run = true;
        }

        /// <summary>
        /// Each tick sends the ASCII request "ASSI" on the client's stream and parses one reply of
        /// ';'-separated fields. The first field must echo "ASSI" and field 1 is X. Field 6 is the
        /// second coordinate for piano 0 and field 11 for piano 1.
        /// </summary>
        private void timer2_Tick_1(object sender, EventArgs e)
        {
            Int32 res = 0;
            Int32 bigIndex, indexFound;
            Int16 bigIndex2 = 0;
            string[] words = new string[50];

            clientStream = client.GetStream();

            ASCIIEncoding encoder = new ASCIIEncoding();
            Byte[] df = encoder.GetBytes("ASSI");
            string bufferr;
            try
            {
                clientStream.Write(df, 0, df.Length);
                clientStream.Flush();
                // One Read is taken as the whole reply. A write or read failure skips this tick
                // without drawing.
                res = clientStream.Read(bufferrx, 0, bufferrx.Length);
                bufferr = encoder.GetString(bufferrx, 0, res);
            }
            catch
            {
                return;
            }
            indexFound = -1;
            bigIndex = 0;
            bigIndex2 = 0;
            // Splits the reply on ';' into at most 50 fields, counting them in bigIndex2.
            // "ASSI;1.5;a;b;c;d;2.0" gives seven fields, with "1.5" at index 1 and "2.0" at index
            // 6.
            for (Int32 j = 0; j < 50; j++)
            {
                words[j] = string.Empty;
                bigIndex = indexFound + 1;
                indexFound = bufferr.IndexOf(";", bigIndex);
                if (indexFound == -1)
                {
                    words[bigIndex2++] = bufferr.Substring(bigIndex);
                    break;
                }

                else
                {
                    words[bigIndex2++] = bufferr.Substring(bigIndex, indexFound - bigIndex);
                    bigIndex = indexFound + 1;
                }
            }
            // The count test makes sure the coordinate field exists: piano 0 needs at least 7
            // fields to read index 6 and piano 1 at least 12 to read index 11. Shorter replies are
            // ignored.
            if (words[0] == "ASSI" && bigIndex2 > (piano == 1 ? 11 : 6))
            {
                if (piano == 0)
                {
                    // The position goes into both series 4 and 5, building a trail of reported
                    // points.
                    chart1.Series[4].Points.AddXY(Single.Parse(words[1].Replace(nDecIn, nDecOut)), Single.Parse(words[6].Replace(nDecIn, nDecOut)));
                    chart1.Series[5].Points.AddXY(Single.Parse(words[1].Replace(nDecIn, nDecOut)), Single.Parse(words[6].Replace(nDecIn, nDecOut)));
                }
                else if (piano == 1)
                {
                    chart1.Series[4].Points.AddXY(Single.Parse(words[1].Replace(nDecIn, nDecOut)), Single.Parse(words[11].Replace(nDecIn, nDecOut)));
                    chart1.Series[5].Points.AddXY(Single.Parse(words[1].Replace(nDecIn, nDecOut)), Single.Parse(words[11].Replace(nDecIn, nDecOut)));
                }

                // A blue strip with Interval 0 is drawn once, at IntervalOffset. Clearing the
                // axis's strip lines first leaves only the newest X mark, so the two strips form a
                // crosshair at the last reported position.
                System.Windows.Forms.DataVisualization.Charting.StripLine xx = new System.Windows.Forms.DataVisualization.Charting.StripLine();
                xx.Interval = 0f;
                xx.IntervalOffset = Single.Parse(words[1].Replace(nDecIn, nDecOut));
                xx.StripWidth = 1f;
                xx.BackColor = System.Drawing.Color.Blue;
                chart1.ChartAreas[0].AxisX.StripLines.Clear();
                chart1.ChartAreas[0].AxisX.StripLines.Add(xx);

                System.Windows.Forms.DataVisualization.Charting.StripLine xy = new System.Windows.Forms.DataVisualization.Charting.StripLine();
                xy.Interval = 0f;
                if (piano == 0)
                {
                    xy.IntervalOffset = Single.Parse(words[6].Replace(nDecIn, nDecOut));
                }
                else if (piano == 1)
                {
                    xy.IntervalOffset = Single.Parse(words[11].Replace(nDecIn, nDecOut));
                }
                xy.StripWidth = 1f;
                xy.BackColor = System.Drawing.Color.Blue;
                chart1.ChartAreas[0].AxisY.StripLines.Clear();
                chart1.ChartAreas[0].AxisY.StripLines.Add(xy);

            }
        }

        #endregion
    }



}
