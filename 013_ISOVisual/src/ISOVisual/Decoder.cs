/*
 * Shows a readable description of a machine error in a small form, decoding either a 64-bit error
 * mask or a semicolon-separated error record. The constructor that is used fixes the mode, and the
 * user may still edit the text box before pressing Decode. In mask mode, the Decode handler lists
 * the textError entry for each set bit. In record mode, it adds the single string built by
 * ParseError, which picks enum types to name the code and its parameters from the process number
 * and board type. The Close button only closes the form.
 */
using System;
using System.Text;
using System.Windows.Forms;

namespace ISOVisual
{
    public partial class Decoder : Form
    {
        /// <summary>
        /// 0 selects mask decoding and 1 selects record parsing; only the constructors set it, and
        /// any other value would make Decode only clear the list.
        /// </summary>
        int mode = 0;
        /// <summary>
        /// The mask is shown in decimal so that Decode can read it back with ulong.TryParse; for
        /// example, errore 5 shows "5", which later decodes bits 0 and 2.
        /// </summary>
        public Decoder(ulong errore)
        {
            InitializeComponent();
            textBox1.Text = errore.ToString();
            mode = 0;
        }
        /// <summary>
        /// The record text is shown as given and is parsed only on Decode, so a malformed record
        /// never makes construction fail.
        /// </summary>
        public Decoder(string errore)
        {
            InitializeComponent();
            textBox1.Text = errore;
            mode = 1;
        }
        /// <summary>
        /// Shifts the value right by n places and tests the lowest bit; for reg 10 (binary 1010), n
        /// 1 gives true and n 2 gives false. For ulong, C# uses only the low six bits of the shift
        /// count, so n 64 behaves like n 0.
        /// </summary>
        public static bool read_bit(ulong reg, byte n)
        {
            return (((reg >> n) & 1) == 1);
        }
        /// <summary>
        /// Same test on a 32-bit int, where the shift count is masked to five bits. ParseError only
        /// asks for bits 0 to 17.
        /// </summary>
        public static bool read_bitdw(int reg, byte n)
        {
            return (((reg >> n) & 1) == 1);
        }
        /// <summary>
        /// Indexed by bit position: the Decode loop reads entry x for bit x, so the 64 entries must
        /// stay in bit order. The number written inside each text is only a label and is never
        /// parsed.
        /// </summary>
        private string[] textError = {
            " 0 : Fault asse X",
            "1 : Fault asse Y",
            "2 : Fault asse Z",
            "3 : Fault asse W",
            "4 : Errore Inseguimento Asse X",
            "5 : Errore Inseguimento Asse Y",
            "6 : Errore Inseguimento Asse Z",
            "7 : Errore Inseguimento Asse W",
            "8 : Errore Riferimento Asse X",
            "9 : Errore Riferimento Asse Y",
            "10: Errore Riferimento Asse Z",
            "11: Errore Riferimento Asse W",
            "12: Errore Tolleranza Asse X",
            "13: Errore Tolleranza Asse Y",
            "14: Errore Tolleranza Asse Z",
            "15: Errore Tolleranza Asse W",
            "16: Errore FC Asse X",
            "17: Errore FC Asse Y",
            "18: Errore FC Asse Z",
            "19: Errore FC Asse W",
            "20: FC Testa Alta 1",
            "21: FC Testa Alta 2",
            "22: errore Barriere",
            "23: Interruttore Termico",
            "24: Pressostato Aria",
            "25: Fugo premuto",
            "26: Ausiliari non inseriti",
            "27: Errore Prelievo basso su Movimento X",
            "28: Errore Configurazione 1",
            "29: Errore Configurazione 2",
            "30: Errore Configurazione 3",
            "31: Coloquio PC",
            "32: Colloquio Espansioni",
            "33: Extracorsa Tastatore (solo in tastatura)",
            "34: Inverter Fresa",
            "35: Termico Magazzino",
            "36: Errore Fresa ferma",
            "37: Free",
            "38: Free",
            "39: Free",
            "40: Fault asse V",
            "41: Fault asse U",
            "42: Fault asse C",
            "43: Fault asse 8",
            "44: Errore Inseguimento Asse V",
            "45: Errore Inseguimento Asse U",
            "46: Errore Inseguimento Asse C",
            "47: Errore Inseguimento Asse 8",
            "48: Errore Riferimento Asse V",
            "49: Errore Riferimento Asse U",
            "50: Errore Riferimento Asse C",
            "51: Errore Riferimento Asse 8",
            "52: Errore Tolleranza Asse V",
            "53: Errore Tolleranza Asse U",
            "54: Errore Tolleranza Asse C",
            "55: Errore Tolleranza Asse 8",
            "56: Errore FC Asse V",
            "57: Errore FC Asse U",
            "58: Errore FC Asse C",
            "59: Errore FC Asse 8",
            "60: Errore Tastaura Peso Bobina",
            "61: Free",
            "62: Free",
            "63: Generico non codificato",
        };

        private void button2_Click(object sender, EventArgs e)
        {
            this.Close();
        }
        string ParseError(string errore)
        {
            // Fields after the sixth are ignored, while an empty field between two semicolons
            // makes int.Parse throw.
            string[] err = errore.Split(';');
            dorvoNix.beldenoISOClass.TBoardType type;
            // The record must hold at least six semicolon-separated integer fields: board type,
            // process, code and three parameters. Fewer fields throw IndexOutOfRangeException, and
            // a non-numeric field throws FormatException; the Decode click handler catches them
            // and shows a message.
            int t = int.Parse(err[0]);
            int proc = int.Parse(err[1]);
            int code = int.Parse(err[2]);
            int[] wparm = new int[3];
            wparm[0] = int.Parse(err[3]);
            wparm[1] = int.Parse(err[4]);
            wparm[2] = int.Parse(err[5]);
            // The cast does not check the value, so an unknown board number simply matches none of
            // the board types compared below.
            type = (dorvoNix.beldenoISOClass.TBoardType)t;
            // Stays empty when code is 0 or no branch applies, and Decode then adds an empty line.
            string testo = "";
            // caso di evento di sistema (non processo)
            if (proc == -1)
            {
                if (code != 0)
                {
                    // Enum ToString returns the plain number for a value the enum does not define,
                    // so an unknown code still shows as its digits.
                    testo = ((dorvoNix.beldenoISOClass.e_errors)code).ToString();
                    switch (code)
                    {
                        case (int)dorvoNix.beldenoISOClass.e_errors.error_network_status:
                            // For network status errors only the first parameter is decoded, as a
                            // network sub-reason; the other two are ignored.
                            testo += " - " + ((dorvoNix.beldenoISOClass.e_errors_network)wparm[0]).ToString();
                            break;
                        case (int)dorvoNix.beldenoISOClass.e_errors.error_bad_config:
                            testo += " - " + ((dorvoNix.beldenoISOClass.e_errors_config)wparm[0]).ToString();
                            break;
                    }
                }
            }
            else if (proc < 4)
            {
                // caso processo generico
                if (code != 0)
                {
                    // This branch takes every process below 4 except -1, including other negative
                    // numbers, whatever the board type.
                    testo = ((dorvoNix.beldenoISOClass.e_errors)code).ToString();
                    switch (code)
                    {
                        case (int)dorvoNix.beldenoISOClass.e_errors.error_card_generic:
                            testo += " - " + ((dorvoNix.beldenoISOClass.e_fault_errors)wparm[0]).ToString();
                            // The second parameter is a bit mask of driver faults: each set bit
                            // from 0 to 17 appends its name in ascending order, so 5 appends the
                            // names for bits 0 and 2. The > 0 test skips negative masks entirely.
                            if (wparm[1] > 0)
                            {
                                for (byte x = 0; x < 18; x++)
                                {
                                    if (read_bitdw(wparm[1], x))
                                    {
                                        testo += " - " + ((dorvoNix.beldenoISOClass.e_errors_DriverFaults)x).ToString();
                                    }
                                }
                            }
                            break;
                    }
                }
            }
            else if (proc < 6)
            {
                // altri 2 processi di solito drivers
                if (type == dorvoNix.beldenoISOClass.TBoardType.CARD_ISOM6AXIS || type == dorvoNix.beldenoISOClass.TBoardType.CARD_ISOM6AXIS_CONCAT)
                {
                    // Processes 4 and 5 are decoded only for the two 6-axis board types (general
                    // error enum) or the LIN board (LIN enums); any other board type leaves the
                    // text empty.
                    if (code != 0)
                    {
                        testo = ((dorvoNix.beldenoISOClass.e_errors)code).ToString();
                        switch (code)
                        {
                            case (int)dorvoNix.beldenoISOClass.e_errors.error_card_generic:
                                testo += " - " + ((dorvoNix.beldenoISOClass.e_fault_errors)wparm[0]).ToString();
                                if (wparm[1] > 0)
                                {
                                    for (byte x = 0; x < 18; x++)
                                    {
                                        if (read_bitdw(wparm[1], x))
                                        {
                                            testo += " - " + ((dorvoNix.beldenoISOClass.e_errors_DriverFaults)x).ToString();
                                        }
                                    }
                                }
                                break;
                        }
                    }
                }
                if (type == dorvoNix.beldenoISOClass.TBoardType.CARD_ISOMOTION_LIN)
                {
                    if (code != 0)
                    {
                        // The LIN board names the same code number through e_errors_lin, so a
                        // given number can read differently than on other boards.
                        testo = ((dorvoNix.beldenoISOClass.e_errors_lin)code).ToString();
                        switch (code)
                        {
                            case (int)dorvoNix.beldenoISOClass.e_errors_lin.error_lin_driver:
                                testo += " - " + ((dorvoNix.beldenoISOClass.e_fault_errors)wparm[0]).ToString();
                                if (wparm[1] > 0)
                                {
                                    for (byte x = 0; x < 18; x++)
                                    {
                                        if (read_bitdw(wparm[1], x))
                                        {
                                            testo += " - " + ((dorvoNix.beldenoISOClass.e_errors_DriverFaults)x).ToString();
                                        }
                                    }
                                }
                                break;
                            // For programming-program errors, the first parameter is read as a LIN
                            // motion error code instead of a fault type.
                            case (int)dorvoNix.beldenoISOClass.e_errors_lin.error_lin_programmingprogram:
                                testo += " - " + ((dorvoNix.beldenoISOClass.e_motion_errors_lin)wparm[0]).ToString();
                                break;
                        }
                    }
                }
            }
            else
            {
                // For processes 6 and above, only the concatenated 6-axis board uses the general
                // enum; every other board type, including unknown numbers, falls to the LIN
                // decoding below.
                if (type == dorvoNix.beldenoISOClass.TBoardType.CARD_ISOM6AXIS_CONCAT)
                {
                    if (code != 0)
                    {
                        testo = ((dorvoNix.beldenoISOClass.e_errors)code).ToString();
                        switch (code)
                        {
                            case (int)dorvoNix.beldenoISOClass.e_errors.error_card_generic:
                                testo += " - " + ((dorvoNix.beldenoISOClass.e_fault_errors)wparm[0]).ToString();
                                if (wparm[1] > 0)
                                {
                                    for (byte x = 0; x < 18; x++)
                                    {
                                        if (read_bitdw(wparm[1], x))
                                        {
                                            testo += " - " + ((dorvoNix.beldenoISOClass.e_errors_DriverFaults)x).ToString();
                                        }
                                    }
                                }
                                break;
                        }
                    }
                }
                else
                {
                    if (code != 0)
                    {
                        testo = ((dorvoNix.beldenoISOClass.e_errors_lin)code).ToString();
                        switch (code)
                        {
                            case (int)dorvoNix.beldenoISOClass.e_errors_lin.error_lin_driver:
                                testo += " - " + ((dorvoNix.beldenoISOClass.e_fault_errors)wparm[0]).ToString();
                                if (wparm[1] > 0)
                                {
                                    for (byte x = 0; x < 18; x++)
                                    {
                                        if (read_bitdw(wparm[1], x))
                                        {
                                            testo += " - " + ((dorvoNix.beldenoISOClass.e_errors_DriverFaults)x).ToString();
                                        }
                                    }
                                }
                                break;
                            case (int)dorvoNix.beldenoISOClass.e_errors_lin.error_lin_programmingprogram:
                                testo += " - " + ((dorvoNix.beldenoISOClass.e_motion_errors_lin)wparm[0]).ToString();
                                break;
                        }
                    }
                }
            }
            // Holds at most one line of text, with sub-reasons joined by " - ".
            return testo;
        }
        private void button1_Click(object sender, EventArgs e)
        {
            // Clearing first means each press shows only the latest decode, even when that decode
            // adds nothing.
            listBox1.Items.Clear();
            // se errore è numerico
            if (mode == 0)
            {
                ulong err=0;
                // Text that is not a plain unsigned decimal in the ulong range, such as a negative
                // number or letters, fails TryParse and leaves the list empty without a message.
                if (ulong.TryParse(textBox1.Text, out err))
                {
                    // Scans bits 0 to 63 in ascending order; a mask of 9 adds entries 0 and 3.
                    for (byte x = 0; x < 64; x++)
                    {
                        if (read_bit(err, x))
                        {
                            listBox1.Items.Add(textError[x]);
                        }
                    }
                }
            }
            // errore di tipo asssembly
            if (mode == 1)
            {
                // A well-formed record adds exactly one line; a malformed one shows a message instead.
                try
                {
                    listBox1.Items.Add(ParseError(textBox1.Text));
                }
                catch (Exception ex)
                {
                    // Only the exception's text is shown, and the list stays empty because it was
                    // cleared before parsing.
                    MessageBox.Show(ex.Message);
                }
            }
        }
    }
}
