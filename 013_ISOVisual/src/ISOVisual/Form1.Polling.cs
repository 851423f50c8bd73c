/*
 * Polls a controller over a TCP stream once per timer tick and mirrors its state on the form. The
 * shared cmd field decides what a tick does. When cmd is empty, the tick runs the full status
 * cycle (ASSI, ASSIEXP, MONITOR, GETLIVE, GETMICROZERO and any pending connection-check step),
 * filling the Jolly labels, flag panels, I/O pins, charts and the scope speeds vx, vy and vz.
 * Otherwise it sends the single request named by cmd, built from para1 to para3. Most commands
 * clear cmd after one exchange, but GETVER chains to GETDATIASSI and then to MASK, and COIL
 * repeats until para1 is "98". Every request goes through the local Exchange helper, which writes
 * one ASCII request to clientStream and reads one reply into bufferrx.
 */
using System;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Net.Sockets;
using System.Windows.Forms;

using System.Windows.Forms.DataVisualization.Charting;

using dorvoNix;


namespace ISOVisual
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Runs one polling step per tick. Any exception from parsing or indexing a reply ends the
        /// step early and is shown in a message box. cmd keeps whatever value it had at that point,
        /// so an unfinished command is tried again on the next tick.
        /// </summary>
        private void timer2_Tick(object sender, EventArgs e)
        {
            // Sends one request to the controller and returns its reply
            string Exchange(string request)
            {
                // Relies on clientStream having been taken from client earlier in the tick, since
                // this helper has no stream of its own.
                byte[] data = Encoding.ASCII.GetBytes(request);
                clientStream.Write(data, 0, data.Length);
                clientStream.Flush();
                // The reply is whatever this single Read returns, at most bufferrx.Length bytes,
                // decoded as ASCII. The call blocks until some data arrives.
                int count = clientStream.Read(bufferrx, 0, bufferrx.Length);
                return Encoding.ASCII.GetString(bufferrx, 0, count);
            }

            if (client.Connected)
            {
                try
                {
                    string[] fields;
                    string reply;
                    // Refreshes the shared clientStream that Exchange writes to and reads from, so
                    // it must run before the first Exchange of the tick.
                    clientStream = client.GetStream();

                    // An empty cmd means no command is pending, so the tick runs the status cycle
                    // instead of a single request.
                    if (cmd == string.Empty)
                    {
                        // Main axes
                        reply = Exchange("ASSI");
                        // Replies are ';'-separated, with the command name echoed in fields[0]. A
                        // reply that does not echo it is skipped and the old values stay shown. In
                        // ASSI, each of X, Y, Z and A has a five-field block starting at axis*5+1:
                        // first value, raw speed, third value, then two flags. For example, Z uses
                        // fields 11 to 15.
                        fields = reply.Split(';');
                        if (fields[0] == "ASSI")
                        {
                            // The combo index picks which value of each block the Jolly labels
                            // show: 0 the first field, 1 a scaled speed, 2 the third field and 3
                            // the raw second field.
                            switch (comboJolly.SelectedIndex)
                            {
                                case 0:
                                    JollyX.Text = fields[1].Replace(nDecIn, nDecOut);
                                    JollyY.Text = fields[6].Replace(nDecIn, nDecOut);
                                    JollyZ.Text = fields[11].Replace(nDecIn, nDecOut);
                                    JollyA.Text = fields[16].Replace(nDecIn, nDecOut);
                                    break;
                                case 1:
                                    // With fewer than 21 fields there is no speed block, so the
                                    // speed is computed as 60 * Enc_mm * raw / Enc_imp. For
                                    // example, Enc_mm 5, Enc_imp 1000 and raw 200 give 60 * 5 *
                                    // 200 / 1000 = 60.00. With 21 or more fields, fields 21 to 24
                                    // are shown as sent.
                                    if (fields.Length < 21)
                                    {
                                        JollyX.Text = (60.0 * Enc_mm[0] * float.Parse(fields[2].Replace(nDecIn, nDecOut)) / Enc_imp[0]).ToString("0.00");
                                        JollyY.Text = (60.0 * Enc_mm[1] * float.Parse(fields[7].Replace(nDecIn, nDecOut)) / Enc_imp[1]).ToString("0.00");
                                        JollyZ.Text = (60.0 * Enc_mm[2] * float.Parse(fields[12].Replace(nDecIn, nDecOut)) / Enc_imp[2]).ToString("0.00");
                                        JollyA.Text = (60.0 * Enc_mm[3] * float.Parse(fields[17].Replace(nDecIn, nDecOut)) / Enc_imp[3]).ToString("0.00");
                                    }
                                    else
                                    {
                                        JollyX.Text = fields[21].Replace(nDecIn, nDecOut);
                                        JollyY.Text = fields[22].Replace(nDecIn, nDecOut);
                                        JollyZ.Text = fields[23].Replace(nDecIn, nDecOut);
                                        JollyA.Text = fields[24].Replace(nDecIn, nDecOut);
                                    }
                                    break;
                                case 2:
                                    JollyX.Text = fields[3].Replace(nDecIn, nDecOut);
                                    JollyY.Text = fields[8].Replace(nDecIn, nDecOut);
                                    JollyZ.Text = fields[13].Replace(nDecIn, nDecOut);
                                    JollyA.Text = fields[18].Replace(nDecIn, nDecOut);
                                    break;
                                case 3:
                                    JollyX.Text = fields[2].Replace(nDecIn, nDecOut);
                                    JollyY.Text = fields[7].Replace(nDecIn, nDecOut);
                                    JollyZ.Text = fields[12].Replace(nDecIn, nDecOut);
                                    JollyA.Text = fields[17].Replace(nDecIn, nDecOut);
                                    break;
                            }

                            // The panel arrays are ordered X, Y, Z, A so that the index matches
                            // the block number. The fourth and fifth fields of each block turn a
                            // panel green only when they are exactly "1", and red for any other
                            // text.
                            Control[] firstFlagPanels = { panel18, panel11, panel6, panel7 };
                            Control[] secondFlagPanels = { panel17, panel10, panel9, panel8 };
                            for (int axis = 0; axis < 4; axis++)
                                firstFlagPanels[axis].BackColor = fields[axis * 5 + 4] == "1" ? Color.Green : Color.Red;
                            for (int axis = 0; axis < 4; axis++)
                                secondFlagPanels[axis].BackColor = fields[axis * 5 + 5] == "1" ? Color.Green : Color.Red;

                            // track1, track2 and track3 select the axis each scope trace follows.
                            // Values 0 to 3 are read here from ASSI; any other value, or a zero
                            // raw speed, sets the trace to 0, leaving ASSIEXP to supply axes 4 to
                            // 7. scopeMode 1 scales the value like Jolly case 1 and scopeMode 2
                            // plots the raw field. Any other mode keeps the previous value.
                            if (track1 < 4 && float.Parse(fields[track1 * 5 + 2].Replace(nDecIn, nDecOut)) != 0f)
                            {
                                if (scopeMode == 1)
                                {
                                    if (fields.Length < 21)
                                        vx = 60f * Enc_mm[track1] * float.Parse(fields[track1 * 5 + 2].Replace(nDecIn, nDecOut)) / Enc_imp[track1];
                                    else
                                        vx = float.Parse(fields[21 + track1].Replace(nDecIn, nDecOut));
                                }
                                else if (scopeMode == 2)
                                {
                                    vx = float.Parse(fields[track1 * 5 + 2].Replace(nDecIn, nDecOut));
                                }
                            }
                            else vx = 0f;

                            if (track2 < 4 && float.Parse(fields[track2 * 5 + 2].Replace(nDecIn, nDecOut)) != 0f)
                            {
                                if (scopeMode == 1)
                                {
                                    if (fields.Length < 21)
                                        vy = 60f * Enc_mm[track2] * float.Parse(fields[track2 * 5 + 2].Replace(nDecIn, nDecOut)) / Enc_imp[track2];
                                    else
                                        vy = float.Parse(fields[21 + track2].Replace(nDecIn, nDecOut));
                                }
                                else if (scopeMode == 2)
                                {
                                    vy = float.Parse(fields[track2 * 5 + 2].Replace(nDecIn, nDecOut));
                                }
                            }
                            else vy = 0f;

                            if (track3 < 4 && float.Parse(fields[track3 * 5 + 2].Replace(nDecIn, nDecOut)) != 0f)
                            {
                                if (scopeMode == 1)
                                {
                                    if (fields.Length < 21)
                                        vz = 60f * Enc_mm[track3] * float.Parse(fields[track3 * 5 + 2].Replace(nDecIn, nDecOut)) / Enc_imp[track3];
                                    else
                                        vz = float.Parse(fields[21 + track3].Replace(nDecIn, nDecOut));
                                    // Only the third trace, and only in scopeMode 1, is divided by
                                    // 1000 when it follows axis 2 or 3, so 1500 becomes 1.5.
                                    if (track3 == 2 || track3 == 3) vz /= 1000f;
                                }
                                else if (scopeMode == 2)
                                {
                                    vz = float.Parse(fields[track3 * 5 + 2].Replace(nDecIn, nDecOut));
                                }
                            }
                            else vz = 0f;

                            // A point is added to the path plot only while the raw X or Y speed is
                            // non-zero, so a machine standing still adds no repeated points at one
                            // spot.
                            if (float.Parse(fields[2].Replace(nDecIn, nDecOut)) != 0f || float.Parse(fields[7].Replace(nDecIn, nDecOut)) != 0f)
                            {
                                double posX = float.Parse(fields[1].Replace(nDecIn, nDecOut));
                                double posY = float.Parse(fields[6].Replace(nDecIn, nDecOut));
                                chart1.Series[4].Points.AddXY(posX, posY);
                            }

                            // The single strip line on each axis marks the current position;
                            // earlier strips are cleared so just one marker is kept. This parse
                            // applies the decimal separator swap as well.
                            StripLine stripX = new StripLine();
                            // An Interval of 0 draws one strip at IntervalOffset instead of a
                            // repeating band. StripWidth sets its width in axis units.
                            stripX.Interval = 0;
                            stripX.IntervalOffset = float.Parse(fields[1].Replace(nDecIn, nDecOut));
                            stripX.StripWidth = 1;
                            stripX.BackColor = Color.Blue;
                            chart1.ChartAreas[0].AxisX.StripLines.Clear();
                            chart1.ChartAreas[0].AxisX.StripLines.Add(stripX);

                            StripLine stripY = new StripLine();
                            stripY.Interval = 0;
                            stripY.IntervalOffset = float.Parse(fields[6].Replace(nDecIn, nDecOut));
                            stripY.StripWidth = 1;
                            stripY.BackColor = Color.Blue;
                            chart1.ChartAreas[0].AxisY.StripLines.Clear();
                            chart1.ChartAreas[0].AxisY.StripLines.Add(stripY);
                        }

                        // Extra axes
                        reply = Exchange("ASSIEXP");
                        // ASSIEXP uses the same five-field blocks for V, U, C, B; its speed block
                        // starts at field 21 and it is taken as present from 21 fields up.
                        fields = reply.Split(';');
                        // V, U, C and B use the same five-field layout as ASSI, with panels and
                        // labels matched by block index.
                        if (fields[0] == "ASSIEXP")
                        {
                            switch (comboJolly.SelectedIndex)
                            {
                                case 0:
                                    JollyV.Text = fields[1].Replace(nDecIn, nDecOut);
                                    JollyU.Text = fields[6].Replace(nDecIn, nDecOut);
                                    JollyC.Text = fields[11].Replace(nDecIn, nDecOut);
                                    JollyB.Text = fields[16].Replace(nDecIn, nDecOut);
                                    break;
                                case 1:
                                    // Extra axes use 30 instead of 60 in this conversion and take
                                    // Enc slots 4 to 6. For example, Enc_mm 5, Enc_imp 1000 and
                                    // raw 200 give 30 * 5 * 200 / 1000 = 30.00.
                                    if (fields.Length < 21)
                                    {
                                        JollyV.Text = (30.0 * Enc_mm[4] * float.Parse(fields[2].Replace(nDecIn, nDecOut)) / Enc_imp[4]).ToString("0.00");
                                        JollyU.Text = (30.0 * Enc_mm[5] * float.Parse(fields[7].Replace(nDecIn, nDecOut)) / Enc_imp[5]).ToString("0.00");
                                        JollyC.Text = (30.0 * Enc_mm[6] * float.Parse(fields[12].Replace(nDecIn, nDecOut)) / Enc_imp[6]).ToString("0.00");
                                    }
                                    else
                                    {
                                        JollyV.Text = fields[21].Replace(nDecIn, nDecOut);
                                        JollyU.Text = fields[22].Replace(nDecIn, nDecOut);
                                        JollyC.Text = fields[23].Replace(nDecIn, nDecOut);
                                        JollyB.Text = fields[24].Replace(nDecIn, nDecOut);
                                    }
                                    break;
                                case 2:
                                    JollyV.Text = fields[3].Replace(nDecIn, nDecOut);
                                    JollyU.Text = fields[8].Replace(nDecIn, nDecOut);
                                    JollyC.Text = fields[13].Replace(nDecIn, nDecOut);
                                    JollyB.Text = fields[18].Replace(nDecIn, nDecOut);
                                    break;
                                case 3:
                                    JollyV.Text = fields[2].Replace(nDecIn, nDecOut);
                                    JollyU.Text = fields[7].Replace(nDecIn, nDecOut);
                                    JollyC.Text = fields[12].Replace(nDecIn, nDecOut);
                                    JollyB.Text = fields[17].Replace(nDecIn, nDecOut);
                                    break;
                            }

                            // Panel order V, U, C, B matches the block index, as in the main-axis
                            // flags.
                            Control[] firstFlagPanels = { panel16, panel22, panel26, panel35 };
                            Control[] secondFlagPanels = { panel5, panel21, panel25, panel34 };
                            for (int axis = 0; axis < 4; axis++)
                                firstFlagPanels[axis].BackColor = fields[axis * 5 + 4] == "1" ? Color.Green : Color.Red;
                            for (int axis = 0; axis < 4; axis++)
                                secondFlagPanels[axis].BackColor = fields[axis * 5 + 5] == "1" ? Color.Green : Color.Red;

                            // Trace values 4 to 7 map to block track-4 of this reply, so track1 =
                            // 6 reads its raw speed from field (6-4)*5+2 = 12. A trace below 4 or
                            // a zero raw speed keeps the value set in the ASSI part of this tick.
                            // Here scopeMode 1 always computes from the Enc arrays, with no block
                            // at field 21.
                            if (track1 > 3 && float.Parse(fields[(track1 - 4) * 5 + 2].Replace(nDecIn, nDecOut)) != 0f)
                            {
                                if (scopeMode == 1)
                                    vx = 60f * Enc_mm[track1] * float.Parse(fields[(track1 - 4) * 5 + 2].Replace(nDecIn, nDecOut)) / Enc_imp[track1];
                                else if (scopeMode == 2)
                                    vx = float.Parse(fields[(track1 - 4) * 5 + 2].Replace(nDecIn, nDecOut));
                            }
                            // Same mapping for the second trace: track2 = 5 reads field (5-4)*5+2
                            // = 7.
                            if (track2 > 3 && float.Parse(fields[(track2 - 4) * 5 + 2].Replace(nDecIn, nDecOut)) != 0f)
                            {
                                if (scopeMode == 1)
                                    vy = 60f * Enc_mm[track2] * float.Parse(fields[(track2 - 4) * 5 + 2].Replace(nDecIn, nDecOut)) / Enc_imp[track2];
                                else if (scopeMode == 2)
                                    vy = float.Parse(fields[(track2 - 4) * 5 + 2].Replace(nDecIn, nDecOut));
                            }
                            // Same mapping for the third trace. Unlike ASSI, no division by 1000
                            // is applied to extra axes.
                            if (track3 > 3 && float.Parse(fields[(track3 - 4) * 5 + 2].Replace(nDecIn, nDecOut)) != 0f)
                            {
                                if (scopeMode == 1)
                                    vz = 60f * Enc_mm[track3] * float.Parse(fields[(track3 - 4) * 5 + 2].Replace(nDecIn, nDecOut)) / Enc_imp[track3];
                                else if (scopeMode == 2)
                                    vz = float.Parse(fields[(track3 - 4) * 5 + 2].Replace(nDecIn, nDecOut));
                            }
                        }

                        // Speed scope
                        if (vx != 0f || vy != 0f || vz != 0f)
                        {
                            // elapsedTime grows only by the stopwatch time since the previous
                            // plotted sample. Because the stopwatch restarts in both branches,
                            // stretches where all three speeds are zero are left out of the time
                            // axis rather than drawn as a flat line.
                            elapsedTime += sampleTime.ElapsedMilliseconds;
                            sampleTime.Reset();
                            sampleTime.Start();
                            // Keeps the visible window windowScope wide once enough time has
                            // passed. With windowScope 10000 and elapsedTime 25000, the axis
                            // starts at 15000; before that it stays at 0.
                            chart2.ChartAreas[0].AxisX.Minimum = Math.Max(0L, elapsedTime - windowScope);
                            double time = elapsedTime;
                            chart2.Series[0].Points.AddXY(time, (double)vx);
                            chart2.Series[1].Points.AddXY(time, (double)vy);
                            // Series 3 carries the third trace, and series 2 holds the plane speed
                            // computed below.
                            chart2.Series[3].Points.AddXY(time, (double)vz);
                            // Only the first two traces form the plane speed: vx 3 and vy 4 give
                            // 5, shown as a whole number.
                            double planeSpeed = Math.Sqrt(vx * vx + vy * vy);
                            label12.Text = planeSpeed.ToString("0");
                            chart2.Series[2].Points.AddXY(time, planeSpeed);
                        }
                        else
                        {
                            // Restarting here means the next plotted interval counts only from
                            // this tick.
                            sampleTime.Reset();
                            sampleTime.Start();
                        }

                        // Inputs and outputs
                        reply = Exchange("MONITOR");
                        fields = reply.Split(';');
                        // MONITOR carries four input bytes in fields 1 to 4 and four output bytes
                        // in fields 5 to 8, giving 32 bits on each side. Both arrays are filled
                        // before any pin is read. byte.Parse throws on text that is not a number
                        // from 0 to 255, which ends the tick.
                        if (fields[0] == "MONITOR")
                        {
                            for (int i = 0; i < 4; i++)
                                input[i] = byte.Parse(fields[1 + i]);
                            for (int i = 0; i < 4; i++)
                                output[i] = byte.Parse(fields[5 + i]);

                            Control[] inputPins =
                            {
                                Pin1, Pin2, Pin3, Pin4, Pin5, Pin6, Pin7, Pin8,
                                Pin9, Pin10, Pin11, Pin12, Pin13, Pin14, Pin15, Pin16,
                                Pin17, Pin18, Pin19, Pin20, Pin21, Pin22, Pin23, Pin24,
                                Pin25, Pin26, Pin27, Pin28, Pin29, Pin30, Pin31, Pin32
                            };
                            // Pins are passed to ReadInput by 1-based number, so Pin1 is number 1.
                            // A pin is lime when ReadInput returns true and green otherwise.
                            for (int i = 0; i < inputPins.Length; i++)
                                inputPins[i].BackColor = ReadInput((byte)(i + 1)) ? Color.Lime : Color.Green;

                            Control[] outputPins =
                            {
                                Pout1, Pout2, Pout3, Pout4, Pout5, Pout6, Pout7, Pout8,
                                Pout9, Pout10, Pout11, Pout12, Pout13, Pout14, Pout15, Pout16,
                                Pout17, Pout18, Pout19, Pout20, Pout21, Pout22, Pout23, Pout24,
                                Pout25, Pout26, Pout27, Pout28, Pout29, Pout30, Pout31, Pout32
                            };
                            // Outputs use the same 1-based numbering: red when ReadOutput returns
                            // true, brown otherwise.
                            for (int i = 0; i < outputPins.Length; i++)
                                outputPins[i].BackColor = ReadOutput((byte)(i + 1)) ? Color.Red : Color.Brown;
                        }

                        // Live state
                        reply = Exchange("GETLIVE");
                        // Substring(8) drops the first eight characters, the length of "GETLIVE"
                        // plus one. The rest is split on '*' into a status text, a decoder text, a
                        // "max;value" pair and a lookahead flag.
                        string[] liveParts = reply.Substring(8).Split('*');
                        // The title shows the status text and a counter that rises by one on every
                        // GETLIVE reply. The post-increment shows the value before the increase.
                        Text = "IsoVisual    " + liveParts[0] + " - live" + (live++).ToString();
                        label4.Text = liveParts[1];
                        // The decoder text is read after its first ':' and split on '/' or a
                        // carriage return, so "E:12/abc\r" gives "12" as the error count and "abc"
                        // as its text. A count that does not parse becomes 0, but a text without
                        // ':' or '/' throws and ends the tick.
                        string[] decoderParts = liveParts[1].Split(':')[1].Split('/', '\r');
                        if (!ulong.TryParse(decoderParts[0], out erroreDecoder)) erroreDecoder = 0;
                        erroreDecoderStr = decoderParts[1];
                        // The inner catch covers a reply with too few '*' or ';' parts. It falls
                        // back to max 100, value 0 and lookahead false instead of ending the tick.
                        try
                        {
                            if (!int.TryParse(liveParts[2].Split(';')[0], out max)) max = 100;
                            if (!int.TryParse(liveParts[2].Split(';')[1], out value)) value = 0;
                            if (!bool.TryParse(liveParts[3], out lookahead)) lookahead = false;
                        }
                        catch
                        {
                            max = 100;
                            value = 0;
                            lookahead = false;
                        }
                        // Maximum is set before Value so that Value is checked against the new
                        // range. A value outside the bar's range still throws here, and the outer
                        // catch reports it.
                        progressBar1.Maximum = max;
                        progressBar1.Value = value;
                        // The two buttons work as a pair: lime marks lookahead on button23, or off
                        // on button24.
                        button23.BackColor = lookahead ? Color.Lime : SystemColors.ButtonFace;
                        button24.BackColor = lookahead ? SystemColors.ButtonFace : Color.Lime;

                        // Micro zero flags
                        reply = Exchange("GETMICROZERO").Substring(13);
                        // The reply has had its first 13 characters removed, the length of
                        // "GETMICROZERO" plus one. What remains is one ';'-separated flag per axis
                        // in the order X, Y, Z, W, V, U, C, B, and at least eight flags are needed
                        // or indexing throws. mZero is a field, so each flag is kept past this
                        // tick.
                        string[] zeroFlags = reply.Split(';');
                        Control[] zeroPanels = { pnZeroX, pnZeroY, pnZeroZ, pnZeroW, pnZeroV, pnZeroU, pnZeroC, pnZeroB };
                        for (int i = 0; i < zeroPanels.Length; i++)
                        {
                            mZero[i] = zeroFlags[i] == "1";
                            zeroPanels[i].BackColor = mZero[i] ? Color.LightGreen : Color.DarkGreen;
                        }

                        // Connection check sequence
                        if (fCheck == 1)
                        {
                            // fCheck steps a connection check, sending one request per tick.
                            // Values 1, 3, 5 and 7 each send their request and move on to 2, 4, 6
                            // and 0. Even values do nothing in this handler, so the next step runs
                            // only once fCheck holds the following odd value.
                            para1 = "^";
                            para2 = "SIM";
                            reply = Exchange("TXCNC;" + para1 + ";" + para2);
                            // Substring(6) drops the first six characters, the length of "TXCNC;",
                            // and shows the rest.
                            label2.Text = reply.Substring(6);
                            button4.BackColor = Color.LightGreen;
                            fCheck = 2;
                        }
                        else if (fCheck == 3)
                        {
                            para1 = "G67 O1";
                            para2 = "SIM";
                            reply = Exchange("TXCNC;" + para1 + ";" + para2);
                            label2.Text = reply.Substring(6);
                            button4.BackColor = Color.Green;
                            fCheck = 4;
                        }
                        else if (fCheck == 5)
                        {
                            // Builds a three-character string: '~' followed by two '\0'
                            // characters, since a new char[3] starts zero-filled.
                            char[] tilde = new char[3];
                            tilde[0] = '~';
                            para1 = new string(tilde);
                            para2 = "SIM";
                            reply = Exchange("TXCNC;" + para1 + ";" + para2);
                            button4.BackColor = Color.DarkGreen;
                            label2.Text = reply.Substring(6);
                            fCheck = 6;
                        }
                        else if (fCheck == 7)
                        {
                            para1 = "0";
                            para2 = "0";
                            reply = Exchange("WORK;" + para1 + ";" + para2);
                            button4.BackColor = Color.DarkGreen;
                            // The text after the first five characters, up to the first '$', must
                            // read "True" or "False" (bool.Parse ignores case). Otherwise it
                            // throws, the tick ends and fCheck stays at 7.
                            bool working = bool.Parse(reply.Substring(5).Split('$')[0]);
                            label99.Text = "Work: " + working.ToString();
                            label2.Text = reply.Substring(6);
                            fCheck = 0;
                        }
                    }
                    else if (cmd == "MASK")
                    {
                        // MASK reads both 32-bit masks in one tick, then clears cmd. Each label is
                        // checked by its 1-based number against the four mask bytes and turns
                        // yellow when ReadBit returns true.
                        reply = Exchange("MONITOR_IN_MASK");
                        fields = reply.Split(';');
                        if (fields[0] == "MONITOR_IN_MASK")
                        {
                            byte[] inMask = new byte[4];
                            for (int i = 0; i < 4; i++)
                                inMask[i] = byte.Parse(fields[1 + i]);

                            Control[] inLabels =
                            {
                                lbIn1, lbIn2, lbIn3, lbIn4, lbIn5, lbIn6, lbIn7, lbIn8,
                                lbIn9, lbIn10, lbIn11, lbIn12, lbIn13, lbIn14, lbIn15, lbIn16,
                                lbIn17, lbIn18, lbIn19, lbIn20, lbIn21, lbIn22, lbIn23, lbIn24,
                                lbIn25, lbIn26, lbIn27, lbIn28, lbIn29, lbIn30, lbIn31, lbIn32
                            };
                            for (int i = 0; i < inLabels.Length; i++)
                                inLabels[i].BackColor = ReadBit(inMask, (byte)(i + 1)) ? Color.Yellow : Color.White;
                        }

                        reply = Exchange("MONITOR_OUT_MASK");
                        fields = reply.Split(';');
                        if (fields[0] == "MONITOR_OUT_MASK")
                        {
                            byte[] outMask = new byte[4];
                            for (int i = 0; i < 4; i++)
                                outMask[i] = byte.Parse(fields[1 + i]);

                            Control[] outLabels =
                            {
                                lbOut1, lbOut2, lbOut3, lbOut4, lbOut5, lbOut6, lbOut7, lbOut8,
                                lbOut9, lbOut10, lbOut11, lbOut12, lbOut13, lbOut14, lbOut15, lbOut16,
                                lbOut17, lbOut18, lbOut19, lbOut20, lbOut21, lbOut22, lbOut23, lbOut24,
                                lbOut25, lbOut26, lbOut27, lbOut28, lbOut29, lbOut30, lbOut31, lbOut32
                            };
                            for (int i = 0; i < outLabels.Length; i++)
                                outLabels[i].BackColor = ReadBit(outMask, (byte)(i + 1)) ? Color.Yellow : Color.White;
                        }
                        // Clearing cmd here ends the GETVER, GETDATIASSI, MASK chain, even if a
                        // reply was skipped, and returns later ticks to the status cycle.
                        cmd = string.Empty;
                    }
                    else if (cmd == "SETINP")
                    {
                        // One-shot commands send their request once, discard the reply text and
                        // clear cmd, so the next tick resumes the status cycle. para1 to para3 are
                        // used with whatever values they hold when the tick runs.
                        Exchange("SETINP;0;" + para1 + ";" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "SETINPZERO")
                    {
                        Exchange("SETINPZERO;0;" + para1 + ";" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "SETTAC")
                    {
                        // The cmd name SETTAC maps to the request name SETTACCA.
                        Exchange("SETTACCA;0;" + para1 + ";" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "SETADC")
                    {
                        Exchange("SETADC;0;" + para1 + ";" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "HOME")
                    {
                        Exchange("HOME;" + para1 + ";" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "DATI")
                    {
                        // These TXCNC subcommands carry only para2; para1 is not sent.
                        Exchange("TXCNC;DATAFORM;" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "DATIEXP")
                    {
                        Exchange("TXCNC;DATAFORMEXP;" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "LOG")
                    {
                        Exchange("TXCNC;LOGFILE;" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "GETVER")
                    {
                        // Substring(7) drops the first seven characters, the length of "GETVER;".
                        // cmd then moves to GETDATIASSI instead of clearing, so the following
                        // ticks load encoder data and then the masks before polling resumes.
                        reply = Exchange("GETVER;" + para1 + ";" + para2);
                        label3.Text = reply.Substring(7);
                        cmd = "GETDATIASSI";
                    }
                    else if (cmd == "REC_GIOCO")
                    {
                        Exchange("TXCNC;REC_GIOCO;" + para2 + ";" + para3);
                        cmd = string.Empty;
                    }
                    else if (cmd == "RESET")
                    {
                        Exchange("TXCNC;RESET;" + para2 + ";" + para3);
                        cmd = string.Empty;
                    }
                    else if (cmd == "STOP")
                    {
                        Exchange("TXCNC;STOP;" + para2 + ";" + para3);
                        cmd = string.Empty;
                    }
                    else if (cmd == "BOOT")
                    {
                        Exchange("BOOT;" + para2 + ";" + para3);
                        cmd = string.Empty;
                    }
                    else if (cmd == "UPDATE")
                    {
                        Exchange("UPDATE;" + para2 + ";" + para3);
                        cmd = string.Empty;
                    }
                    else if (cmd == "OFFSETAXIS")
                    {
                        Exchange("OFFSETAXIS;" + para1 + ";" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "TERMINALE")
                    {
                        // Shows the reply after its first six characters, as the connection-check
                        // steps do.
                        reply = Exchange("TXCNC;" + para1 + ";" + para2);
                        label2.Text = reply.Substring(6);
                        cmd = string.Empty;
                    }
                    else if (cmd == "CHECKCONN1")
                    {
                        // CHECKCONN1 and CHECKCONN2 each send para1 and para2 once as a TXCNC
                        // request and colour button4 light green or green, like fCheck steps 1 and
                        // 3 but without showing the reply.
                        Exchange("TXCNC;" + para1 + ";" + para2);
                        button4.BackColor = Color.LightGreen;
                        cmd = string.Empty;
                    }
                    else if (cmd == "CHECKCONN2")
                    {
                        Exchange("TXCNC;" + para1 + ";" + para2);
                        button4.BackColor = Color.Green;
                        cmd = string.Empty;
                    }
                    else if (cmd == "GETPROBEZERO")
                    {
                        reply = Exchange("TXCNC;" + para1 + ";" + para2);
                        // Shows the reply after its first eight characters, behind a "Probe: "
                        // prefix.
                        label5.Text = "Probe: " + reply.Substring(8);
                        cmd = string.Empty;
                    }
                    else if (cmd == "GETTASTATAB")
                    {
                        Exchange("GETTASTATAB;" + para1 + ";" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "SETDISABLETRATTI")
                    {
                        Exchange("TXCNC;LEN_TRATTI;" + para2);
                        cmd = string.Empty;
                    }
                    else if (cmd == "LOAD_DATA_XML")
                    {
                        Exchange("TXCNC;LOAD_DATA;");
                        cmd = string.Empty;
                    }
                    else if (cmd == "GETDATIASSI")
                    {
                        // Encoder data: X...Y...Z...W...V...U...C..., each "mm,impulses"
                        string rest = Exchange("GETDATIASSI").Substring(13);
                        // Each pass splits on the next axis letter, stores the "mm,impulses" pair
                        // in front of it in slot axis and keeps what follows. After C, the
                        // remainder fills slot 6. For "10,1000Y5,500Z..." the first pass sets
                        // Enc_mm[0] = 10 and Enc_imp[0] = 1000 and continues with "5,500Z...". A
                        // missing letter makes parts[1] throw.
                        char[] axisSeparators = { 'Y', 'Z', 'W', 'V', 'U', 'C' };
                        for (int axis = 0; axis < axisSeparators.Length; axis++)
                        {
                            string[] parts = rest.Split(axisSeparators[axis]);
                            // Convert.ToSingle parses with the current culture, which is why the
                            // decimal separator is swapped first.
                            Enc_mm[axis] = Convert.ToSingle(parts[0].Split(',')[0].Replace(nDecIn, nDecOut));
                            Enc_imp[axis] = Convert.ToSingle(parts[0].Split(',')[1].Replace(nDecIn, nDecOut));
                            rest = parts[1];
                        }
                        Enc_mm[6] = Convert.ToSingle(rest.Split(',')[0].Replace(nDecIn, nDecOut));
                        Enc_imp[6] = Convert.ToSingle(rest.Split(',')[1].Replace(nDecIn, nDecOut));
                        // Hands on to MASK, so the chain continues on the next tick.
                        cmd = "MASK";
                    }
                    else if (cmd == "COIL")
                    {
                        // COIL keeps cmd set, so it sends a request on every tick until para1 is
                        // "98"; that final request still goes out. para1 and para2 are reset to
                        // "0" once the request is built, so only the first tick carries the
                        // caller's values and later ticks send "COILDATA;0;0".
                        if (para1 == "98") cmd = string.Empty;
                        string request = "COILDATA;" + para1 + ";" + para2;
                        para1 = "0";
                        para2 = "0";
                        reply = Exchange(request);
                        fields = reply.Split(';');
                        // Reply fields 1 to 4 fill the structure, and only the first needs the
                        // decimal swap. frmCoil receives a fresh structure on every COIL tick.
                        FrmCoil.COIL coil = default(FrmCoil.COIL);
                        coil.quota = float.Parse(fields[1].Replace(nDecIn, nDecOut));
                        coil.pwm = int.Parse(fields[2]);
                        coil.adc = int.Parse(fields[3]);
                        coil.qTasta = int.Parse(fields[4]);
                        frmCoil.Update(coil);
                    }
                    else if (cmd == "COIL_CONFIG")
                    {
                        // Like COIL, the parameters are used once and then reset to "0", but this
                        // sends a single request and clears cmd.
                        string request = "COILDATACONFIG;" + para1 + ";" + para2;
                        para1 = "0";
                        para2 = "0";
                        Exchange(request);
                        cmd = string.Empty;
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
            else
            {
                // When the client is no longer connected, the tick sends nothing; it closes the
                // client and re-enables button3.
                client.Close();
                button3.Enabled = true;
            }
        }

    }
}
