/*
 * Event handlers for the main form: they open and close the CNC session and its TCP link on local
 * port 6000, queue commands for the controller, replay logged motion onto the charts, generate an
 * ellipse ISO program, and load or save machine configuration through beldenoISOClass. Most
 * buttons send nothing themselves; they write the shared fields cmd, para1 and para2, which hold
 * one pending request, so a later click overwrites a request still waiting there. Commands of type
 * TERMINALE carry a G-code line or a control character in para1, with "SIM" in para2. The board
 * must be opened with inOpenCncDebug before the socket connect runs.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using System.IO;
using System.Net.NetworkInformation;
using dorvoNix;

namespace ISOVisual
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Opens the socket only when not yet connected, queues GETVER as the first request and
        /// shows the control panels. timer2 is enabled both after a new connection and when already
        /// connected, but not when Connect fails, because that path returns early.
        /// </summary>
        private void connectToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            if (!connect)
            {
                client = new TcpClient();
                // Connect blocks the UI thread; if nothing is listening the client is closed and
                // connect stays false.
                try
                {
                    client.Connect("127.0.0.1", 6000);
                }
                catch (SocketException)
                {
                    client.Close();
                    return;
                }
                clientStream = client.GetStream();
                // The version request is left in the shared fields, so it is the first command
                // waiting once timer2 runs.
                para1 = "0";
                para2 = "0";
                cmd = "GETVER";
                
                // Set only after a successful connect; the disconnect handler relies on it to
                // decide whether client needs closing.
                connect = true;

                panel2.Visible = panel30.Visible = label3.Visible = label4.Visible = groupBox1.Visible = groupBox9.Visible = true;
                textBox1.Visible = textBox2.Visible = button18.Visible = button21.Visible = true;

            }
            timer2.Enabled = true;
        }

        /// <summary>
        /// Timers are stopped before the socket is closed, so no tick runs against a closed stream.
        /// The connect check means a click while not connected never touches client.
        /// </summary>
        private void disconnectToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            timer2.Enabled = timer4.Enabled = false;

            this.Text = "IsoVisual";
            label3.Text = label4.Text = label2.Text = "";
            panel2.Visible = panel30.Visible = label3.Visible = label4.Visible = groupBox1.Visible = groupBox9.Visible = false;
            textBox1.Visible = textBox2.Visible = button18.Visible = button21.Visible = false;

            if (connect)
                client.Close();
            connect = false;
        }

        private void clearToolStripMenuItem_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// While checkBox1 is ticked, this timer sets run repeatedly; button1 sets it once.
        /// </summary>
        private void timer3_Tick(object sender, EventArgs e)
        {
            run = true;
        }

        private void checkBox1_CheckedChanged(object sender, EventArgs e)
        {
            timer3.Enabled = checkBox1.Checked;
        }


        /// <summary>
        /// Replays a semicolon-separated log onto the charts. Column 0 is a timestamp, 1 and 2 are
        /// X and Y, 11 and 12 are logged velocities, and 13 is the scope-start flag. The trajectory
        /// goes into chart1 series 6, and the speed traces into chart2 series 0 to 2.
        /// </summary>
        private void loadPointRunToolStripMenuItem_Click(object sender, EventArgs e)
        {
            chart1.ChartAreas[0].CursorX.IsUserEnabled = false;
            chart1.ChartAreas[0].CursorX.IsUserSelectionEnabled = false;
            chart1.ChartAreas[0].CursorY.IsUserEnabled = false;
            chart1.ChartAreas[0].CursorY.IsUserSelectionEnabled = false;
            if (openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                

                int count = 0;
                string[] lines = new string[45000000];

                string[] sstr = new string[20];

                float oldvelx = 0, oldvely = 0, velx = 0, vely = 0;

                double dt = 0.01;
                bool startScope=false, step = false;

                // New filters are made for each load, so filter state doesn't carry from one file
                // to the next.
                FILTRO fX = new FILTRO(filterLevel), fY = new FILTRO(filterLevel);

                chart2.ChartAreas[0].AxisX.Minimum = 0;

                lines = System.IO.File.ReadAllLines(openFileDialog1.FileName);
                DateTime t0 = DateTime.Now;
                DateTime t = t0, old=t0;

                for (long i = 0; i < lines.Length; i++)
                {


                    sstr = lines[i].Split(';');
                    try
                    {
                        // Once a comma is seen in the X column, nDecIn switches to ',' and stays
                        // that way for the remaining lines and for later loads.
                        if(sstr[1].Contains(','))
                            nDecIn = ',';

                        // The input decimal separator is replaced by nDecOut before float.Parse,
                        // which parses with the current culture.
                        float x = float.Parse(sstr[1].Replace(nDecIn, nDecOut));
                        float y = float.Parse(sstr[2].Replace(nDecIn, nDecOut));
                        float diff_delta_x = float.Parse(sstr[9].Replace(nDecIn, nDecOut)) / 1000;
                        float diff_delta_y = float.Parse(sstr[10].Replace(nDecIn, nDecOut)) / 1000;
                        // If column 13 doesn't parse, TryParse sets startScope to false, and that
                        // line plots no scope points. A line with fewer than 14 columns throws,
                        // and the outer catch skips it.
                        bool.TryParse(sstr[13], out startScope);

                        // If the timestamp doesn't parse, t becomes DateTime.MinValue.
                        DateTime.TryParse(sstr[0], out t);
                        if (i == 0) old = t;

                        // step latches on the first line that has the start flag, so t0 is set
                        // once at the start of the scope run.
                        if (startScope && !step)
                        {
                            step = startScope;
                            t0 = t;
                        }

                        // oldX and oldY are fields, so a point equal to the last accepted point is
                        // skipped, even across separate loads. The continue also leaves old
                        // unchanged.
                        if (Math.Abs(x-oldX)==0 && Math.Abs(y-oldY)==0) continue;

                        try
                        {
                            // The first line only seeds old, oldX and oldY; it is never plotted.
                            if (i > 0)
                            {
                                TimeSpan dT = t -old;
                                // TotalMilliseconds covers the whole interval, so a 1.2 s gap
                                // gives dt = 1.2.
                                dt = dT.TotalMilliseconds / 1000.0;

                                // Samples less than 5 ms after the last accepted one are skipped
                                // without moving old, oldX or oldY. With lines at 0, 3 and 8 ms,
                                // the 3 ms line is dropped and the 8 ms line gets dt = 0.008.
                                if (dt < 0.005) continue;

                                old = t;

                                // Mode 1 derives velocity from the position change and passes it
                                // through the per-axis filter. For example, X going from 10.0 to
                                // 10.5 in dt 0.01 gives 50 before filtering. In any mode other
                                // than 1 or 2, velx and vely keep their previous values.
                                if (scopeMode == 1)
                                {
                                    velx = (float)((x - oldX) / dt);
                                    vely = (float)((y - oldY) / dt);
                               
                                    velx = (float)fX.Add(velx);
                                    vely = (float)fY.Add(vely);

                                }
                                // Mode 2 plots the velocities logged in columns 11 and 12 instead
                                // of computing them.
                                if (scopeMode == 2)
                                {
                                    velx = float.Parse(sstr[11].Replace(nDecIn, nDecOut));
                                    vely = float.Parse(sstr[12].Replace(nDecIn, nDecOut));
                                }

                                if (startScope)
                                {
                                    TimeSpan t_elapsed = t - t0;

                                    // Speed magnitude; velx 3 and vely 4 give 5.
                                    float vel = (float)Math.Sqrt(velx * velx + vely * vely);

                                    // The scope's X axis is the line index, not time. The minimum
                                    // follows it so only the last windowScope lines stay in view;
                                    // at i = 1500 with windowScope 1000 the axis starts at 500.
                                    chart2.ChartAreas[0].AxisX.Minimum = Math.Max(0, i - windowScope);

                                    chart2.Series[0].Points.AddXY(i, velx);
                                    chart2.Series[1].Points.AddXY(i, vely);
                                    chart2.Series[2].Points.AddXY(i, vel);

                                    // Step mode slows the replay by sleeping half the logged
                                    // interval on the UI thread, then pumping messages so the
                                    // chart repaints. A 20 ms gap sleeps 10 ms, because the cast
                                    // to int happens before the division.
                                    if (chkStep.Checked)
                                    {
                                        Thread.Sleep((int)dT.TotalMilliseconds / 2);
                                        Application.DoEvents();
                                    }

                                }

                                // The XY trajectory is plotted whether or not the scope has
                                // started.
                                chart1.Series[6].Points.AddXY(x,y);

                                if (chkStep.Checked)
                                    Application.DoEvents();
                            }
                        }
                        catch { }

                        oldX = x;
                        oldY = y;

                        oldvelx = velx;
                        oldvely = vely;

                    }
                    catch { }

                     
                }
            }
        }

        private void button1_Click(object sender, EventArgs e)
        {
            run = true;
        }

        /// <summary>
        /// Sends control character 16 followed by two NUL characters (a new char array is
        /// zero-filled) as a terminal command. The same click toggles timer4, and turning it off
        /// restores the button colour.
        /// </summary>
        private void button4_Click(object sender, EventArgs e)
        {
            char[] code = new char[3];
            code[0] = Convert.ToChar(16);
            para1 = new string(code);
            para2 = "SIM";
            cmd = "TERMINALE";

            timer4.Enabled = !timer4.Enabled;
            if (!timer4.Enabled)
                button4.BackColor = System.Drawing.SystemColors.ButtonFace;
        }

        /// <summary>
        /// Argument-less commands fill both parameters with "0".
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            para1 = "0";
            para2 = "0";
            cmd = "DATI";
        }

        private void button3_Click(object sender, EventArgs e)
        {
            para1 = "0";
            para2 = "0";
            cmd = "LOG";
        }

        private void button6_Click(object sender, EventArgs e)
        {
            para1 = "0";
            para2 = "0";
            cmd = "RESET";
        }

        /// <summary>
        /// The index is the ToTAG value minus one. para2 is the opposite of the current mZero
        /// entry, so each click asks to flip that input's zero state.
        /// </summary>
        private void pnZeroX_Click(object sender, EventArgs e)
        {
            short pin = (short)(ToTAG(sender) - 1);
            bool mz = !mZero[(byte)(ToTAG(sender) - 1)];

            para1 = pin.ToString();
            para2 = mz.ToString();
            cmd = "SETINPZERO";
        }

        /// <summary>
        /// Sends whatever is typed in textBox3 as a raw terminal line.
        /// </summary>
        private void button9_Click(object sender, EventArgs e)
        {
            para1 = textBox3.Text;
            para2 = "SIM";
            cmd = "TERMINALE";
        }

        private void button8_Click(object sender, EventArgs e)
        {
            para1 = "0";
            para2 = "0";
            cmd = "BOOT";
        }

        private void button7_Click(object sender, EventArgs e)
        {
            para1 = "0";
            para2 = "0";
            cmd = "STOP";
        }

        /// <summary>
        /// The index is the ToTAG value minus one, but ReadInput gets the unshifted value. para2 is
        /// the negated current state, so each click toggles the input.
        /// </summary>
        private void Pin1_Click(object sender, EventArgs e)
        {
            short pin = (short)(ToTAG(sender) - 1);

            para1 = pin.ToString();
            para2 = (!ReadInput((byte)(ToTAG(sender)))).ToString();
            cmd = "SETINP";
        }


        /// <summary>
        /// Starts a positive jog of the checked axis at F3000. If no axis radio button is checked,
        /// para1 keeps its old value, but cmd is still set to TERMINALE.
        /// </summary>
        private void button10_MouseDown(object sender, MouseEventArgs e)
        {
            if (rbX.Checked)
                para1 = "G6 X+ F3000";

            if (rbY.Checked)
                para1 = "G6 Y+ F3000";

            if (rbZ.Checked)
                para1 = "G6 Z+ F3000";

            if (rbW.Checked)
                para1 = "G6 W+ F3000";

            if (rbU.Checked)
                para1 = "G6 U+ F3000";

            if (rbV.Checked)
                para1 = "G6 V+ F3000";

            if (rbB.Checked)
                para1 = "G6 B+ F3000";

            if (rbC.Checked)
                para1 = "G6 C+ F3000";

            para2 = "SIM";
            cmd = "TERMINALE";
        }

        /// <summary>
        /// Same as the positive jog, with the minus direction.
        /// </summary>
        private void button5_MouseDown(object sender, MouseEventArgs e)
        {
            if (rbX.Checked)
                para1 = "G6 X- F3000";

            if (rbY.Checked)
                para1 = "G6 Y- F3000";

            if (rbZ.Checked)
                para1 = "G6 Z- F3000";

            if (rbW.Checked)
                para1 = "G6 W- F3000";

            if (rbU.Checked)
                para1 = "G6 U- F3000";

            if (rbV.Checked)
                para1 = "G6 V- F3000";

            if (rbB.Checked)
                para1 = "G6 B- F3000";

            if (rbC.Checked)
                para1 = "G6 C- F3000";

            para2 = "SIM";
            cmd = "TERMINALE";
        }

        /// <summary>
        /// Every branch sets the same bare "G6", so releasing the button sends "G6" whenever any
        /// axis is selected.
        /// </summary>
        private void button10_MouseUp(object sender, MouseEventArgs e)
        {
            if (rbX.Checked)
                para1 = "G6";

            if (rbY.Checked)
                para1 = "G6";

            if (rbZ.Checked)
                para1 = "G6";

            if (rbW.Checked)
                para1 = "G6";

            if (rbU.Checked)
                para1 = "G6";

            if (rbV.Checked)
                para1 = "G6";

            if (rbB.Checked)
                para1 = "G6";

            if (rbC.Checked)
                para1 = "G6";

            para2 = "SIM";
            cmd = "TERMINALE";
        }

        private void directConnectToolStripMenuItem_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// The socket side is closed first through the disconnect handler, then the CNC session.
        /// The return code of inCloseCnc is shown in label2.
        /// </summary>
        private void directDisconnectToolStripMenuItem_Click(object sender, EventArgs e)
        {
            disconnectToolStripMenuItem1.PerformClick();

            label2.Text = dorvoNix.beldenoISOClass.inCloseCnc().ToString();
            
            button4.BackColor = System.Drawing.SystemColors.ButtonFace;
        }

        /// <summary>
        /// Moves fCheck from each even value 0, 2, 4 or 6 to the odd value after it. Odd values,
        /// and anything above 7, are left alone, so ticks do nothing until fCheck is moved to the
        /// next even value.
        /// </summary>
        private void timer4_Tick(object sender, EventArgs e)
        {
            if (fCheck == 0) 
                fCheck = 1;                       
            else if (fCheck == 2) 
                fCheck = 3; 
            else if (fCheck == 4) 
                fCheck = 5; 
            else if (fCheck == 6) 
                fCheck = 7;
        }

        /// <summary>
        /// Closing the form always runs the full CNC and socket shutdown.
        /// </summary>
        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            directDisconnectToolStripMenuItem.PerformClick();
        }

        private void panel30_Paint(object sender, PaintEventArgs e)
        {

        }

        private void clearTraceToolStripMenuItem_Click(object sender, EventArgs e)
        {
            chart1.Series[4].Points.Clear();
        }

        /// <summary>
        /// Sends a G51 line naming X, Y, Z, W, U, V and C, each with a minus sign, through the
        /// terminal command.
        /// </summary>
        private void button11_Click(object sender, EventArgs e)
        {
            para1 = "G51 X- Y- Z- W- U- V- C-";
            para2 = "SIM";
            cmd = "TERMINALE";
        }

        /// <summary>
        /// Reloads the current ISO file into listBox1 after clearing chart1 series 1 and 3, then
        /// restarts timer1.
        /// </summary>
        private void button13_Click(object sender, EventArgs e)
        {
            chart1.Series[1].Points.Clear();
            chart1.Series[3].Points.Clear();

            listBox1.Items.Clear();
            listBox1.Items.AddRange(System.IO.File.ReadAllLines(ISOpath));
            timer1.Enabled = true;
        }

        /// <summary>
        /// Sends G67 when ReadOutput reports the output as set and G68 otherwise, so each click
        /// toggles it. ReadOutput gets pin + 1, which is the original ToTAG value.
        /// </summary>
        private void Pout1_Click(object sender, EventArgs e)
        {
            int pin = (short)(ToTAG(sender) - 1);

            if (ReadOutput((byte)(pin+1))) 
                para1 = "G67 P" + pin.ToString();
            else
                para1 = "G68 P" + pin.ToString();

            para2 = "SIM";
            cmd = "TERMINALE";
        }

        private void optionToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Form2 frm = new Form2(this);

            frm.ShowDialog();
        }

        /// <summary>
        /// Clears all four scope series and resets elapsedTime.
        /// </summary>
        private void clearScopeToolStripMenuItem_Click(object sender, EventArgs e)
        {
            chart2.Series[0].Points.Clear();
            chart2.Series[1].Points.Clear();
            chart2.Series[2].Points.Clear();
            chart2.Series[3].Points.Clear();
            elapsedTime = 0;
        }

        private void coloreToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            if (colorDialog1.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                chart1.Series[1].Color = colorDialog1.Color;
            }
        }

        /// <summary>
        /// qualeISO is set to 2 before the dialog opens, so it stays 2 even if the user cancels.
        /// </summary>
        private void loadISO2thToolStripMenuItem_Click(object sender, EventArgs e)
        {
            chart1.ChartAreas[0].CursorX.IsUserEnabled = false;
            chart1.ChartAreas[0].CursorX.IsUserSelectionEnabled = false;
            chart1.ChartAreas[0].CursorY.IsUserEnabled = false;
            chart1.ChartAreas[0].CursorY.IsUserSelectionEnabled = false;

            qualeISO = 2;
            if (openFileDialog1.ShowDialog() == DialogResult.OK)
            {

                ISOpath = openFileDialog1.FileName;
                listBox1.Items.Clear();
                listBox1.Items.AddRange(System.IO.File.ReadAllLines(ISOpath));
                timer1.Enabled = true;
            }
        }

        private void coloreISO2thToolStripMenuItem_Click(object sender, EventArgs e)
        {
                if (colorDialog1.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    chart1.Series[2].Color = colorDialog1.Color;
                }
        }

        /// <summary>
        /// Here cmd itself is GETPROBEZERO, not a terminal line.
        /// </summary>
        private void button12_Click(object sender, EventArgs e)
        {
            para1 = "GETPROBEZERO";
            para2 = "SIM";
            cmd = "GETPROBEZERO";
        }

        private void button12_Click_1(object sender, EventArgs e)
        {
            para1 = "CLEARPLC";
            para2 = "SIM";
            cmd = "TERMINALE";
        }

        /// <summary>
        /// Same three-character layout as button4, with control character 3 and no timer change.
        /// </summary>
        private void button14_Click(object sender, EventArgs e)
        {
            char[] code = new char[3];
            code[0] = Convert.ToChar(3);
            para1 = new string(code);
            para2 = "SIM";
            cmd = "TERMINALE";
        }

        /// <summary>
        /// Control character 30 in the same layout; the ellipse generator also triggers this button
        /// after writing temp.iso.
        /// </summary>
        private void button15_Click(object sender, EventArgs e)
        {
            char[] code = new char[3];
            code[0] = Convert.ToChar(30);
            para1 = new string(code);
            para2 = "SIM";
            cmd = "TERMINALE";
        }

        /// <summary>
        /// Control character 126 in the same layout.
        /// </summary>
        private void button16_Click(object sender, EventArgs e)
        {
            char[] code = new char[3];
            code[0] = Convert.ToChar(126);
            para1 = new string(code);
            para2 = "SIM";
            cmd = "TERMINALE";

        }

        /// <summary>
        /// Opens the board with inOpenCncDebug using code 101. Only a return of 0 goes on to the
        /// socket connect; any other code is shown in label2 and reported with a message box.
        /// </summary>
        private void t1006ToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            string StringDebugDiagnostic = "C:\\Selnovel\\VStudio\\";
            int iRet = beldenoISOClass.inOpenCncDebug((int)eIsoPorta.PT_AUTO, 101/*DSP 1006*/, 0, 0, StringDebugDiagnostic, false);
            label2.Text = iRet.ToString();
            if (iRet == 0)
                connectToolStripMenuItem1.PerformClick();
            else
                MessageBox.Show("Scheda non trovata");
        }

        /// <summary>
        /// Same sequence as the handler above, with board code 100.
        /// </summary>
        private void t1006ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string StringDebugDiagnostic = "C:\\Selnovel\\VStudio\\";
            int iRet = beldenoISOClass.inOpenCncDebug((int)eIsoPorta.PT_AUTO, 100/*DSP 1110*/, 0, 0, StringDebugDiagnostic, false);
            label2.Text = iRet.ToString();
            if (iRet == 0)
                connectToolStripMenuItem1.PerformClick();
            else
                MessageBox.Show("Scheda non trovata");

        }

        /// <summary>
        /// Control character 26 in the same three-character layout.
        /// </summary>
        private void button17_Click(object sender, EventArgs e)
        {
            char[] code = new char[3];
            code[0] = Convert.ToChar(26);
            para1 = new string(code);
            para2 = "SIM";
            cmd = "TERMINALE";
        }

        /// <summary>
        /// The text of both boxes is passed as typed, with no parsing or checks.
        /// </summary>
        private void button18_Click(object sender, EventArgs e)
        {
            para1 = textBox1.Text;
            para2 = textBox2.Text;
            cmd = "OFFSETAXIS";
        }

        /// <summary>
        /// Overwrites two loading parameters with fixed values and saves them with WriteXML.
        /// </summary>
        private void button19_Click(object sender, EventArgs e)
        {
            beldenoISOClass.correzioniMDB.Carico.AvanzamentoX = 500f;
            beldenoISOClass.correzioniMDB.Carico.TempoDiscesa = 1000;
            beldenoISOClass.correzioniMDB.WriteXML();
        }

        private void button20_Click(object sender, EventArgs e)
        {
            beldenoISOClass.correzioniMDB.DeleteFile();
        }

        private void selnovelDecoderToolStripMenuItem_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Runs UpdateManager.exe from UpdatePath only when a path is set.
        /// </summary>
        private void updateManagerToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (UpdatePath != "")
            {
                process1.StartInfo.FileName = UpdatePath+"\\UpdateManager.exe";
                process1.Start(); 
            }
        }

        /// <summary>
        /// Board code 102, and unlike the 100 and 101 handlers, the last argument is true.
        /// </summary>
        private void eI400ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string StringDebugDiagnostic = "C:\\Selnovel\\VStudio\\";
            int iRet = beldenoISOClass.inOpenCncDebug((int)eIsoPorta.PT_AUTO, 102/*DSP 400*/, 0, 0, StringDebugDiagnostic, true);
            label2.Text = iRet.ToString();
            if (iRet == 0)
                connectToolStripMenuItem1.PerformClick();
            else
                MessageBox.Show("Scheda non trovata");
        }

        private void button21_Click(object sender, EventArgs e)
        {
            para1 = "";
            para2 = "";
            cmd = "MASK";
        }

        /// <summary>
        /// Builds temp.iso for an ellipse. The program is Init.iso, then a G00 rapid to the first
        /// point, then the feed line, then G01 moves to every later point, then End.iso. Afterwards
        /// it clicks button15. The handler stops silently if the testEllisse folder is missing.
        /// </summary>
        private void button22_Click(object sender, EventArgs e)
        {

            string path = "C:\\Selnovel\\VStudio\\";
            if (!Directory.Exists(path + "\\testEllisse")) return;

            string[] initial = System.IO.File.ReadAllLines(path + "\\testEllisse\\Init.iso");
            string[] final = System.IO.File.ReadAllLines(path + "\\testEllisse\\End.iso");
            string[] sfile = System.IO.File.ReadAllLines(path + "\\testEllisse\\dati.txt");

            double xc, yc, stepMin;


            double a = double.Parse(sfile[0].Split(':')[1]);
            double b = double.Parse(sfile[1].Split(':')[1]);
            xc = double.Parse(sfile[2].Split(':')[1]);
            yc = double.Parse(sfile[3].Split(':')[1]);
            stepMin = double.Parse(sfile[4].Split(':')[1]);
            double startAngle = double.Parse(sfile[5].Split(':')[1]);
            double endAngle = double.Parse(sfile[6].Split(':')[1]);
            double chordheight = double.Parse(sfile[7].Split(':')[1]);

            List<PointF> points = Utili.CalculateEquidistantPoints(xc, yc, stepMin, a, b, startAngle, endAngle, chordheight);

            List<string> t = new List<string>();
            t.AddRange(initial);

            // Coordinates are written with six decimals, so the point (12.5, 3) becomes
            // G00X12.500000Y3.000000. This line needs at least one computed point.
            t.Add("G00X" + points[0].X.ToString("0.000000") + "Y" + points[0].Y.ToString("0.000000"));
            t.Add("F" + sfile[8].Split(':')[1]); 
            for (int i = 1; i < points.Count; i++)
                t.Add("G01X" + points[i].X.ToString("0.000000") + "Y" + points[i].Y.ToString("0.000000"));

            t.AddRange(final);
            System.IO.File.WriteAllLines(path + "\\temp.iso", t.ToArray());
            button15.PerformClick();
        }

        /// <summary>
        /// para1 is not set here, so whatever the last command left in it goes out with this one;
        /// button24 sends the same command with "0".
        /// </summary>
        private void button23_Click(object sender, EventArgs e)
        {
            para2 = "1";
            cmd = "SETDISABLETRATTI"; 
        }

        private void eI800ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string StringDebugDiagnostic = "C:\\Selnovel\\VStudio\\";
            int iRet = beldenoISOClass.inOpenCncDebug((int)eIsoPorta.PT_AUTO, 103/*DSP 800*/, 0, 0, StringDebugDiagnostic, true);
            label2.Text = iRet.ToString();
            if (iRet == 0)
                connectToolStripMenuItem1.PerformClick();
            else
                MessageBox.Show("Scheda non trovata");
        }

        private void tCPToolStripMenuItem_Click(object sender, EventArgs e)
        {
        }

        private void chart1_Resize(object sender, EventArgs e)
        {
        }

        private void panel2_VisibleChanged(object sender, EventArgs e)
        {
        }

        private void button10_Click(object sender, EventArgs e)
        {
        }

        private void analisiToolStripMenuItem_Click(object sender, EventArgs e)
        {
            FrmAnalisiTratti frmAnalisiTratti = new FrmAnalisiTratti();
            frmAnalisiTratti.ShowDialog();
        }

        private void button24_Click(object sender, EventArgs e)
        {
            para2 = "0";
            cmd = "SETDISABLETRATTI"; 
        }

        private void readConfigurazioneXMLToolStripMenuItem_Click(object sender, EventArgs e)
        {
            para2 = "0";
            cmd = "LOAD_DATA_XML";
        }

        /// <summary>
        /// Each click appends five more configurations named TEST1 to TEST5, each with empty
        /// sections, to globalConfig.Macchine and saves the whole list. Saving twice leaves
        /// repeated names in the file.
        /// </summary>
        private void saveToolStripMenuItem_Click(object sender, EventArgs e)
        {

            for (int i = 0; i < 5; i++)
            {
                SoltaTix.Configurazione conf = new SoltaTix.Configurazione();
                conf.Matricola = "TEST" + (i + 1).ToString();
                conf.Fresa = new SoltaTix.SezFresa();
                conf.Biarco = new SoltaTix.SezBiarco();
                conf.Iso = new SoltaTix.SezIso();
                conf.Tappeto = new SoltaTix.SezTappeto();
                conf.Coil = new SoltaTix.SezCoil();
                conf.Carico = new SoltaTix.SezCarico();
                conf.Scarico = new SoltaTix.SezScarico();
                conf.Debug = new SoltaTix.SezDebug();
                conf.Flags = new SoltaTix.SezFlags();
                conf.Lama = new SoltaTix.SezLama();

                beldenoISOClass.globalConfig.Macchine.Add(conf);
            }

            beldenoISOClass.globalConfig.Save(@"C:\Selnovel\VStudio\config.xml");

            
        }

        /// <summary>
        /// Takes the first machine named TEST4 from the saved file. If none exists, currentConf is
        /// null and the first TravasaSezione call throws.
        /// </summary>
        private void loadToolStripMenuItem_Click(object sender, EventArgs e)
        {
            SoltaTix.GlobalConfig conf = new SoltaTix.GlobalConfig();
            conf = beldenoISOClass.globalConfig.Load(@"C:\Selnovel\VStudio\config.xml");
            SoltaTix.Configurazione currentConf = conf.Macchine.FirstOrDefault(m => m.Matricola == "TEST4");

            // Creates a new configuration with a new empty object for each section, then fills
            // each one from the matching section of the loaded machine. The probe section on the
            // LansaTra side has type SezTastatura.
            beldenoISOClass.configurazioneBeldeno = new LansaTra.Configurazione();

            beldenoISOClass.configurazioneBeldeno.Biarco = new LansaTra.SezBiarco();
            beldenoISOClass.configurazioneBeldeno.Iso = new LansaTra.SezIso();
            beldenoISOClass.configurazioneBeldeno.Lama = new LansaTra.SezLama();
            beldenoISOClass.configurazioneBeldeno.Carico = new LansaTra.SezCarico();
            beldenoISOClass.configurazioneBeldeno.Scarico = new LansaTra.SezScarico();
            beldenoISOClass.configurazioneBeldeno.Tappeto = new LansaTra.SezTappeto();
            beldenoISOClass.configurazioneBeldeno.Debug = new LansaTra.SezDebug();
            beldenoISOClass.configurazioneBeldeno.Tastatore = new LansaTra.SezTastatura();
            beldenoISOClass.configurazioneBeldeno.Fresa = new LansaTra.SezFresa();
            beldenoISOClass.configurazioneBeldeno.Flags = new LansaTra.SezFlags();
            beldenoISOClass.configurazioneBeldeno.Coil = new LansaTra.SezCoil();

            beldenoISOClass.TravasaSezione(currentConf.Biarco, beldenoISOClass.configurazioneBeldeno.Biarco);
            beldenoISOClass.TravasaSezione(currentConf.Iso, beldenoISOClass.configurazioneBeldeno.Iso);
            beldenoISOClass.TravasaSezione(currentConf.Lama, beldenoISOClass.configurazioneBeldeno.Lama);
            beldenoISOClass.TravasaSezione(currentConf.Carico, beldenoISOClass.configurazioneBeldeno.Carico);
            beldenoISOClass.TravasaSezione(currentConf.Scarico, beldenoISOClass.configurazioneBeldeno.Scarico);
            beldenoISOClass.TravasaSezione(currentConf.Tappeto, beldenoISOClass.configurazioneBeldeno.Tappeto);
            beldenoISOClass.TravasaSezione(currentConf.Debug, beldenoISOClass.configurazioneBeldeno.Debug);
            beldenoISOClass.TravasaSezione(currentConf.Tastatore, beldenoISOClass.configurazioneBeldeno.Tastatore);
            beldenoISOClass.TravasaSezione(currentConf.Fresa, beldenoISOClass.configurazioneBeldeno.Fresa);
            beldenoISOClass.TravasaSezione(currentConf.Flags, beldenoISOClass.configurazioneBeldeno.Flags);
            beldenoISOClass.TravasaSezione(currentConf.Coil, beldenoISOClass.configurazioneBeldeno.Coil);

            double dist = beldenoISOClass.m_dErroreDistanza;

        }

        /// <summary>
        /// Coil data is prepared before the modal coil form opens.
        /// </summary>
        private void coilToolStripMenuItem_Click(object sender, EventArgs e)
        {
            SetCoilData();
            frmCoil.ShowDialog();
        }

        /// <summary>
        /// Non-modal decoder built from erroreDecoder; the next handler uses erroreDecoderStr
        /// instead.
        /// </summary>
        private void t1110ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Decoder frmDecoder = new Decoder(erroreDecoder);
            frmDecoder.Show();
        }

        private void eIxxxToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Decoder frmDecoder = new Decoder(erroreDecoderStr);
            frmDecoder.Show();
        }

        /// <summary>
        /// Keeps beldenoISOClass.fTestTotalFeed equal to the checkbox state.
        /// </summary>
        private void checkBox2_CheckedChanged(object sender, EventArgs e)
        {
            beldenoISOClass.fTestTotalFeed = checkBox2.Checked;
        }

        /// <summary>
        /// Plots a two-column X;Y file into chart1 series 6, pumping messages after each point so
        /// the chart redraws. Lines that fail to parse are skipped. No decimal separator is swapped
        /// here.
        /// </summary>
        private void provaTempoToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (openFileDialog1.ShowDialog() == DialogResult.OK)
            {

                int count = 0;

                string[] lines = System.IO.File.ReadAllLines(openFileDialog1.FileName);
                string[] sstr = new string[10];
                for (long index = 0; index < lines.Length; index++)
                {
                    sstr = lines[index].Split(';');
                    try
                    {
                        float x1 = float.Parse(sstr[0]);
                        float y1 = float.Parse(sstr[1]);

                        chart1.Series[6].Points.AddXY(x1, y1);
                        Application.DoEvents();
                    }
                    catch { }
                }
            }

        }

        /// <summary>
        /// The dialog result is not checked, so Cancel still applies the dialog's current colour to
        /// series 2.
        /// </summary>
        private void coloreToolStripMenuItem_Click(object sender, EventArgs e)
        {
            colorDialog1.ShowDialog();
            chart1.Series[2].Color = colorDialog1.Color;
        }

        /// <summary>
        /// piano 0 selects the XY plane; the next handler sets 1 for XZ.
        /// </summary>
        private void xYToolStripMenuItem_Click(object sender, EventArgs e)
        {
            piano = 0;
        }

        private void xZToolStripMenuItem_Click(object sender, EventArgs e)
        {
            piano = 1;
        }

        private void importDXFToolStripMenuItem_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Only toggles the menu check mark.
        /// </summary>
        private void raggioNegatoToolStripMenuItem_Click(object sender, EventArgs e)
        {
            raggioNegatoToolStripMenuItem.Checked = !raggioNegatoToolStripMenuItem.Checked;
        }

        private void toolStripMenuItem2_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Standard disposal: designer components are released only on an explicit dispose, then
        /// the base form is disposed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

    }
}
