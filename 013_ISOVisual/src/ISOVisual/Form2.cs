// Form2: the options dialog (Tool > Option). It was not in the repository; written from its caller
// (new Form2(this).ShowDialog()) and from the option.ini values Form1 keeps: the scope window,
// mode and tracks, the jog feed, the UpdateManager path and the filter level. OK saves them.
using System;
using System.Windows.Forms;

namespace ISOVisual
{
    public partial class Form2 : Form
    {
        Form1 frm;

        public Form2(Form1 form1)
        {
            InitializeComponent();
            frm = form1;
            numWindow.Value = Math.Max(numWindow.Minimum, Math.Min(numWindow.Maximum, frm.windowScope));
            numMode.Value = Math.Max(numMode.Minimum, Math.Min(numMode.Maximum, frm.scopeMode));
            numTrack1.Value = Math.Max(numTrack1.Minimum, Math.Min(numTrack1.Maximum, frm.track1));
            numTrack2.Value = Math.Max(numTrack2.Minimum, Math.Min(numTrack2.Maximum, frm.track2));
            numTrack3.Value = Math.Max(numTrack3.Minimum, Math.Min(numTrack3.Maximum, frm.track3));
            numJog.Value = Math.Max(numJog.Minimum, Math.Min(numJog.Maximum, frm.JogFeed));
            numFiltro.Value = Math.Max(numFiltro.Minimum, Math.Min(numFiltro.Maximum, frm.filterLevel));
            txtUpdate.Text = frm.UpdatePath;
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            frm.windowScope = (long)numWindow.Value;
            frm.scopeMode = (int)numMode.Value;
            frm.track1 = (int)numTrack1.Value;
            frm.track2 = (int)numTrack2.Value;
            frm.track3 = (int)numTrack3.Value;
            frm.JogFeed = (int)numJog.Value;
            frm.filterLevel = (int)numFiltro.Value;
            frm.UpdatePath = txtUpdate.Text;
            frm.saveOption();
            this.Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }
    }
}
