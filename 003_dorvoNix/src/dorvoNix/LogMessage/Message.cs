// LogMessage.Message: the small progress window shown during the T1006 firmware update
// (Show, SetString, FrmClose). Written from its callers.
using System.Drawing;
using System.Windows.Forms;

namespace LogMessage
{
    public class Message : Form
    {
        private readonly Label lblMessage;

        public Message()
        {
            Text = "dorvoNix";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(320, 80);
            TopMost = true;
            lblMessage = new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter };
            Controls.Add(lblMessage);
        }

        public void SetString(string s)
        {
            lblMessage.Text = s;
            Refresh();
            Application.DoEvents();
        }

        public void FrmClose()
        {
            Close();
        }
    }
}
