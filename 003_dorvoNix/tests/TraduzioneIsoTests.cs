/*
 * Tests the ISO translation chain. ISOtraslate.ParseCmd and the driver's beldenoISOClass.ParseCmd
 * rewrite program lines into controller commands. inTxCnc numbers the translated lines into
 * fileisodst, and ISOWorkThread sends a translated program through SetIsoList. Lookahead plans
 * feeds ahead of corners and stops, and ListRemove sends queued moves through SetIso. The board is
 * replaced by delegates on beldenoISOClass, which are set before each call and put back to null in
 * finally blocks. The delegates, decimal separators, board type and offsets are static state
 * shared by every test, so each test sets the values it depends on.
 */
using System;
using System.Globalization;
using Xunit;

namespace dorvoNix.Tests
{
    public class TraduzioneIsoTests
    {
        /// <summary>
        /// Wraps ISOtraslate.ParseCmd, returning the rewritten line through comando and discarding
        /// the reply text.
        /// </summary>
        static bool Traduci(string riga, out string comando)
        {
            comando = riga;
            string risposta;
            return ISOtraslate.ParseCmd(ref comando, out risposta);
        }

        [Fact]
        public void ParseCmd_SostaInSecondiDiventaMillisecondi()
        {
            beldenoISOClass.Init(Comune.Cartella());
            string c;
            // A dwell in seconds becomes milliseconds: F0.5 turns into F500.
            Assert.True(Traduci("G04 F0.5", out c));
            Assert.Equal("G04 F500", c);
        }

        [Fact]
        public void ParseCmd_ZeroVelNorm_DipendeDalLivelloFirmware()
        {
            beldenoISOClass.Init(Comune.Cartella());
            beldenoISOClass.nDecIn = '.';
            beldenoISOClass.nDecOut = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator[0];
            beldenoISOClass.ZeroVelNorm = 0.25f;
            beldenoISOClass.board = beldenoISOClass.TBoardType.BOARDTYPE_T1110;
            string c;
            // At firmware level 3 the macro is refused and leaves an empty command. At level 4 it
            // becomes G615 with ZeroVelNorm 0.25 times 1000, that is F250.
            beldenoISOClass.Livello = 3;
            Assert.False(Traduci("(ZEROVELNORM)", out c));
            Assert.Equal("", c);
            beldenoISOClass.Livello = 4;
            Assert.True(Traduci("(ZEROVELNORM)", out c));
            Assert.Equal("G615 F250", c.Trim());
        }

        [Fact]
        public void ParseCmd_G52_VSullaTesta0RestaVComeG54()
        {
            beldenoISOClass.Init(Comune.Cartella());
            beldenoISOClass.nDecIn = '.';
            beldenoISOClass.nDecOut = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator[0];
            beldenoISOClass.board = beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP;
            // The head selection is static, so it is saved here and restored in finally for the
            // other tests.
            byte testa = beldenoISOClass.fTesta;
            try
            {
                string c;
                // On head 0, G54 V is renamed G52 V, and G52 V10 becomes G56 with the value
                // negated and given three decimals. On head 1 the same line targets U instead of
                // V.
                beldenoISOClass.fTesta = 0;
                Traduci("G54 V", out c);
                Assert.Equal("G52 V", c);
                Traduci("G52 V10", out c);
                Assert.Equal("G56 V-10.000", c);
                beldenoISOClass.fTesta = 1;
                Traduci("G52 V10", out c);
                Assert.Equal("G56 U-10.000", c);
            }
            finally
            {
                beldenoISOClass.fTesta = testa;
            }
        }

        [Fact]
        public void InTxCnc_RigheDelProgrammaTradotteENumerateNelFileIso()
        {
            beldenoISOClass.Init(Comune.Cartella());
            beldenoISOClass.nDecIn = '.';
            beldenoISOClass.nDecOut = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator[0];
            beldenoISOClass.board = beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP;
            beldenoISOClass.ZeroVelNorm = 0.1f;
            beldenoISOClass.KVelG2G3Norm = 1000;
            // the board side: idle (no work running)
            beldenoISOClass.GetWork = h => false;
            beldenoISOClass.inISO = true;
            // Line numbering starts at 0 and the destination list is emptied, so the expected N0
            // to N3 prefixes are exact.
            beldenoISOClass.lineNum = 0;
            ISOtraslate.fileisodst.Clear();
            try
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                foreach (string riga in new[] { "M10", "G04 F0.5", "*commento", "(ZEROVELNORM)" })
                {
                    // Each line returns 0 with reply "$", including the comment line, which
                    // produces no output.
                    Assert.Equal(0u, ISOtraslate.inTxCnc(riga, ref sb, "."));
                    Assert.Equal("$", sb.ToString());
                }
                // The comment line takes no number. The macro expands to two lines: G615 F100 from
                // ZeroVelNorm 0.1 times 1000, and G630F1000 from KVelG2G3Norm.
                Assert.Equal(new[] { "N0M10\r\n", "N1G04 F500\r\n", "N2G615 F100\r\n", "N3G630F1000\r\n" }, ISOtraslate.fileisodst.ToArray());
            }
            finally
            {
                beldenoISOClass.inISO = false;
                beldenoISOClass.GetWork = null;
                ISOtraslate.fileisodst.Clear();
            }
        }

        [Fact]
        public void ISOWorkThread_TraduceTempIsoEInviaIlFileTemp()
        {
            string dir = Comune.Cartella();
            beldenoISOClass.Init(dir);
            beldenoISOClass.pathExe = dir;
            System.IO.Directory.CreateDirectory(beldenoISOClass.BASETEMPFILE);
            System.IO.Directory.CreateDirectory(beldenoISOClass.REPORTDIR);
            // The program read by the work thread: two M codes around a half-second dwell.
            System.IO.File.WriteAllLines(dir + "TEMP.ISO", new[] { "M10", "G04 F0.5", "M11" });
            beldenoISOClass.nDecIn = '.';
            beldenoISOClass.nDecOut = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator[0];
            beldenoISOClass.board = beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP;
            beldenoISOClass.Livello = 10;
            beldenoISOClass.lookaheadMode = false;
            beldenoISOClass.fIsoLinePack = 0;
            beldenoISOClass.fError = 0;
            beldenoISOClass.lineNum = 0;
            // The output counters array is allocated at statOutputMax length before the thread
            // runs.
            beldenoISOClass.statistiche.outputOnOffCounter = new int[beldenoISOClass.statOutputMax];
            // the board side: idle, takes every chunk file it is given
            System.Collections.Generic.List<string> inviati = new System.Collections.Generic.List<string>();
            beldenoISOClass.GetWork = h => false;
            beldenoISOClass.GetIsoLoading = h => false;
            beldenoISOClass.PLCSetMem = (h, m, v) => 0;
            // SetIsoList records the contents of each chunk file it receives and always accepts
            // it.
            beldenoISOClass.SetIsoList = (h, f) => { inviati.Add(System.IO.File.ReadAllText(f)); return true; };
            try
            {
                // what ISOWorkThreadInit does before starting the thread (it also pumps the UI
                // messages, which needs a display)
                beldenoISOClass.fisosrc = System.IO.File.ReadAllLines(beldenoISOClass.pathExe + "TEMP.ISO");
                // ISOWorkThread runs directly on the test thread, wrapped in Comune.Entro with
                // 10000.
                Comune.Entro(10000, () => { ISOtraslate.ISOWorkThread(); return 0; });
                Assert.False(beldenoISOClass.inISO);
                string chunk = Assert.Single(inviati);
                // The program lines start at index 2 of the chunk, after two leading lines, and
                // keep their order with the dwell already in milliseconds.
                string[] righe = chunk.Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries);
                Assert.Contains("M10", righe[2]);
                Assert.Contains("G04 F500", righe[3]);
                Assert.Contains("M11", righe[4]);
                // The chunk is kept on disk as temp$1.iso under BASETEMPFILE.
                Assert.True(System.IO.File.Exists(beldenoISOClass.BASETEMPFILE + "\\temp$1.iso"));
                // recovery rebuilds the program from the chunks
                ISOtraslate.RecoveryIsoFile();
                Assert.Contains("M11", System.IO.File.ReadAllText(beldenoISOClass.BASETEMPFILE + "\\tempIsoRecovery.iso"));
            }
            finally
            {
                beldenoISOClass.fTrajRun = false;
                beldenoISOClass.fWaitEnd = false;
                beldenoISOClass.GetWork = null;
                beldenoISOClass.GetIsoLoading = null;
                beldenoISOClass.PLCSetMem = null;
                beldenoISOClass.SetIsoList = null;
            }
        }

        [Fact]
        public void Lookahead_RallentaPrimaDelloSpigoloEDellaFine()
        {
            beldenoISOClass.nDecIn = '.';
            beldenoISOClass.nDecOut = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator[0];
            // deceleration 1, window of 30 moves, corners from 20 degrees
            ISOtraslate.Lookahead la = new ISOtraslate.Lookahead(1, 30, 20);
            Assert.Equal(ISOtraslate.Lookahead.RESULT.NONE, la.Add("G01 X100 Y0 F10"));
            Assert.Equal(ISOtraslate.Lookahead.RESULT.NONE, la.Add("G01 X101 Y0"));
            Assert.Equal(ISOtraslate.Lookahead.RESULT.NONE, la.Add("N3G01 X101 Y50"));
            // A non-move line ends the buffered moves, so GETLINE hands back all three moves plus
            // the M11.
            Assert.Equal(ISOtraslate.Lookahead.RESULT.GETLINE, la.Add("M11"));
            string[] righe = la.GetLine();
            Assert.Equal(4, righe.Length);
            // the 1 mm move before the 90 degree corner (corner speed cos(45)*10 = 7.071) may only go
            // as fast as it can brake to it: sqrt(7.071^2 + 2*1*1) = 7.211; the last move brakes to a
            // stop over 50 mm (sqrt(100) = 10, the programmed feed)
            Assert.Equal("G01 X100 Y0 F10.000", righe[0]);
            Assert.Equal("G01 X101 Y0 F7.211", righe[1]);
            Assert.Equal("N3G01 X101 Y50 F10.000", righe[2]);
            Assert.Equal("M11", righe[3]);
            // With the buffer empty, a lone non-move line comes back as GETLINE_NoMov and is read
            // with GetLine_NoMov.
            Assert.Equal(ISOtraslate.Lookahead.RESULT.GETLINE_NoMov, la.Add("M13"));
            Assert.Equal(new[] { "M13" }, la.GetLine_NoMov());
        }

        [Fact]
        public void Lookahead_FinestraPienaRilasciaLaPrimaMossa()
        {
            beldenoISOClass.nDecIn = '.';
            beldenoISOClass.nDecOut = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator[0];
            // A window of 2 moves: the third move overflows it.
            ISOtraslate.Lookahead la = new ISOtraslate.Lookahead(1, 2, 20);
            la.Add("G01 X10 Y0 F5");
            la.Add("G01 X20 Y0");
            // The first move is released, still carrying F5 from the first line, formatted to
            // three decimals.
            Assert.Equal(ISOtraslate.Lookahead.RESULT.GETLINE_MOV, la.Add("G01 X30 Y0"));
            Assert.Equal(new[] { "G01 X10 Y0 F5.000" }, la.GetLine(false, false));
            // After SetLookaheadTotalFeed(true), the M5 flushes the two held moves and the M5,
            // with every move at F5.000.
            la.SetLookaheadTotalFeed(true);
            la.Add("M5");
            Assert.Equal(new[] { "G01 X20 Y0 F5.000", "G01 X30 Y0 F5.000", "M5" }, la.GetLine());
        }

        [Fact]
        public void Lookahead_ModoSemplice_APacchi()
        {
            ISOtraslate.Lookahead la = new ISOtraslate.Lookahead(1, 30, 20);
            // With the second argument 2, lines come back exactly as written, with no feed added,
            // once a non-move line closes the batch.
            Assert.Equal(ISOtraslate.Lookahead.RESULT.NONE, la.Add("G01 X1 Y1", 2));
            Assert.Equal(ISOtraslate.Lookahead.RESULT.GETLINE, la.Add("M11", 2));
            Assert.Equal(new[] { "G01 X1 Y1", "M11" }, la.GetLine());
        }

        // ListRemove sending to the controller (not to the ISO file), with the blade offset
        // OffsetT 1: SetIso keeps every payload and refuses those that start with rifiuta.
        static bool ListRemoveAlControllo(string riga, System.Collections.Generic.List<string> inviati, string rifiuta = "-")
        {
            string dir = Comune.Cartella();
            beldenoISOClass.Init(dir);
            System.IO.Directory.CreateDirectory(beldenoISOClass.REPORTDIR);
            beldenoISOClass.nDecIn = '.';
            beldenoISOClass.nDecOut = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator[0];
            beldenoISOClass.inISO = false;
            beldenoISOClass.emergency = false;
            beldenoISOClass.lastISO = string.Empty;
            beldenoISOClass.lastAccSet = 0;
            beldenoISOClass.XYacc = 500;
            beldenoISOClass.fUte45 = 0;
            beldenoISOClass.OffsetL = 0;
            beldenoISOClass.OffsetT = 1;
            ISOtraslate.fAccXY = 0;
            ISOtraslate.lastAcc[beldenoISOClass.ASSEX] = 0;
            // Start and end positions are zeroed, so the blade-offset repositioning is computed
            // from the origin.
            ISOtraslate.Xini = ISOtraslate.Yini = ISOtraslate.XCorreFine = ISOtraslate.YCorreFine = 0;
            // Every payload is recorded. One starting with the rifiuta text is refused, and the
            // default "-" matches none of the lines used here.
            beldenoISOClass.SetIso = (h, l, n) => { inviati.Add(l); return !l.StartsWith(rifiuta); };
            // Error code 7 is what ListRemove should copy into fErrorVal1 after a refusal.
            beldenoISOClass.GetLastErrorCode = h => 7;
            ISOtraslate.ListCmd.Clear();
            ISOtraslate.ListCmd.Add(riga);
            try
            {
                return ISOtraslate.ListRemove();
            }
            finally
            {
                beldenoISOClass.OffsetT = 0;
                beldenoISOClass.SetIso = null;
                beldenoISOClass.GetLastErrorCode = null;
            }
        }

        [Fact]
        public void ListRemove_Offset_G600InviatoAlControlloPrimaDelRiposizionamento()
        {
            var inviati = new System.Collections.Generic.List<string>();
            // A at or above m_G1Limit asks for the machine acceleration XYacc
            Assert.True(ListRemoveAlControllo("G01 X10 Y0 F100 A200", inviati));
            // Three payloads in order: G600 with XYacc 500 as the acceleration, the G00
            // repositioning for OffsetT 1, then the G01 cut.
            Assert.Equal(3, inviati.Count);
            Assert.StartsWith("G600 X500", inviati[0]);
            Assert.StartsWith("G00X", inviati[1]);
            Assert.StartsWith("G01X10", inviati[2]);
        }

        [Theory]
        [InlineData("G01 X10 Y0 F100", "G00")]
        [InlineData("G01 X10 Y0 F100 A200", "G600")]
        public void ListRemove_Offset_RiposizionamentoOG600Rifiutato_TaglioNonInviato(string riga, string rifiutata)
        {
            var inviati = new System.Collections.Generic.List<string>();
            // Refusing either the G00 or the G600 stops the sequence before the cut. ListRemove
            // returns false, empties ListCmd and stores error 7.
            Assert.False(ListRemoveAlControllo(riga, inviati, rifiutata));
            Assert.DoesNotContain(inviati, l => l.Contains("G01"));
            Assert.Empty(ISOtraslate.ListCmd);
            Assert.Equal(7, beldenoISOClass.fErrorVal1);
        }

        [Fact]
        public void ListRemove_ArcoStretto_SostaEG615InviatiEConRaggioCorretto()
        {
            // an Italian system (decimal comma) reading an ISO program with decimal points
            CultureInfo prima = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new CultureInfo("it-IT");
            beldenoISOClass.fTangenzialitaOn = true;
            beldenoISOClass.Livello = 2;
            beldenoISOClass.ZeroVelNorm = 0.25f;
            beldenoISOClass.m_RaggioMin = 3;
            beldenoISOClass.m_FeedRed = beldenoISOClass.m_AccRed = 1;
            try
            {
                var inviati = new System.Collections.Generic.List<string>();
                // radius 2, below m_RaggioMin 3: dwell, slow G615, the arc (R grown by OffsetT), G615 back
                Assert.True(ListRemoveAlControllo("G02 X2 Y2 R2 F100", inviati));
                string nl = Environment.NewLine;
                // The last payload is one block: dwell G04 F5, slow G615 F1000, then the G02.
                Assert.StartsWith("G04 F5" + nl + "G615 F1000" + nl + "G02X", inviati[inviati.Count - 1]);
                // The block ends with the radius grown from 2 to 3 by OffsetT 1, the feed, then
                // G615 F250 from ZeroVelNorm 0.25 times 1000.
                Assert.EndsWith("R3.000F100.000" + nl + "G615 F250" + nl, inviati[inviati.Count - 1]);
            }
            finally
            {
                // The thread culture and the tangential flag are restored, because the other tests
                // parse with the current culture.
                System.Threading.Thread.CurrentThread.CurrentCulture = prima;
                beldenoISOClass.fTangenzialitaOn = false;
            }
        }

        [Fact]
        public void ListRemoveDriver_Offset_RiposizionamentoRifiutato_TaglioNonInviato()
        {
            beldenoISOClass.Init(Comune.Cartella());
            System.IO.Directory.CreateDirectory(beldenoISOClass.REPORTDIR);
            beldenoISOClass.inISO = false;
            beldenoISOClass.lastISO = string.Empty;
            beldenoISOClass.fUte45 = 0;
            beldenoISOClass.OffsetL = 0;
            beldenoISOClass.OffsetT = 1;
            beldenoISOClass.Xini = beldenoISOClass.Yini = beldenoISOClass.XCorreFine = beldenoISOClass.YCorreFine = 0;
            // the board refuses the first line (the G00 to the corrected start) and takes the rest
            var inviati = new System.Collections.Generic.List<string>();
            beldenoISOClass.GetIsoLoading = h => false;
            beldenoISOClass.GetACalibrationRunning = (h, a) => false;
            beldenoISOClass.IsoBufferFree = h => 1000;
            // The first line, the G00 to the corrected start, is refused and every later line is
            // accepted. The G01 must still never be sent.
            beldenoISOClass.SetIso = (h, l, n) => { inviati.Add(l); return inviati.Count > 1; };
            beldenoISOClass.ListCmd.Clear();
            beldenoISOClass.ListCmd.Add("G01 X10 Y0 F100");
            try
            {
                Assert.False(beldenoISOClass.ListRemove());
                Assert.DoesNotContain(inviati, l => l.Contains("G01"));
            }
            finally
            {
                beldenoISOClass.OffsetT = 0;
                beldenoISOClass.GetIsoLoading = null;
                beldenoISOClass.GetACalibrationRunning = null;
                beldenoISOClass.IsoBufferFree = null;
                beldenoISOClass.SetIso = null;
            }
        }

        // The driver's own parser (beldenoISOClass.ParseCmd), as inTxCnc calls it

        [Fact]
        public void ParseCmdDriver_M45_AccodaIlFattoreArchiNormale()
        {
            beldenoISOClass.Init(Comune.Cartella());
            beldenoISOClass.KVelG2G3Norm = 1000;
            string c = "M45", r;
            // M45 is replaced by the normal arc factor command built from KVelG2G3Norm: G630F1000.
            Assert.True(beldenoISOClass.ParseCmd(ref c, out r));
            Assert.Equal("G630F1000", c);
        }

        [Fact]
        public void ParseCmdDriver_201SoloOffsetT_OffsetLAZero()
        {
            beldenoISOClass.Init(Comune.Cartella());
            beldenoISOClass.nDecIn = '.';
            beldenoISOClass.nDecOut = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator[0];
            beldenoISOClass.Livello = 0;
            beldenoISOClass.OffsetL = 3;
            string c = "@201,1.5", r;
            // The parser returns false with reply "$". It sets OffsetT to 1.5 and puts OffsetL
            // from 3 back to 0.
            Assert.False(beldenoISOClass.ParseCmd(ref c, out r));
            Assert.Equal("$", r);
            Assert.Equal(1.5f, beldenoISOClass.OffsetT);
            Assert.Equal(0f, beldenoISOClass.OffsetL);
            // OffsetT is reset because ListRemove and the other tests read it.
            beldenoISOClass.OffsetT = 0;
        }

        [Fact]
        public void ConvRigaNum2_SenzaVirgola_SecondoValoreZero()
        {
            float a, b;
            // With only "X5" and no comma in the line, the call returns 1 with the first value 5
            // and the second value 0.
            Assert.Equal(1, beldenoISOClass.ip_ConvRigaASCII_NUM2(out a, out b, "@51 X5", "X"));
            Assert.Equal(5f, a);
            Assert.Equal(0f, b);
        }
    }
}
