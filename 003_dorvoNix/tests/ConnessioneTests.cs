/*
 * These tests check the TCP link between driver instances: semicolon-separated ASCII requests such
 * as "TXCNC;ISWORK;" and their replies. AltraIstanza plays another instance listening on loopback
 * port 6000, and Remoto.TCP is the driver's own server, bound to a free port. inOpenCnc probes
 * port 6000 first and then either refuses or becomes a client that relays commands. A CLOSE
 * request makes the holder release the board. All state lives in statics, so each test resets
 * flags with Azzera and restores replaced delegates in finally.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

namespace dorvoNix.Tests
{
    /// <summary>
    /// The open/relay path through 127.0.0.1:6000 (the port the driver names) and the local server.
    /// </summary>
    public class ConnessioneTests
    {
        /// <summary>
        /// Another instance holding the board, as seen on port 6000: answers each request with the
        /// reply given for it and records what it received.
        /// </summary>
        sealed class AltraIstanza : IDisposable
        {
            /// <summary>
            /// The fixed port means only one of these fakes can exist at a time.
            /// </summary>
            readonly TcpListener l = new TcpListener(IPAddress.Loopback, 6000);
            readonly Func<string, string> risposta;
            public readonly System.Collections.Concurrent.ConcurrentQueue<string> Ricevuti = new System.Collections.Concurrent.ConcurrentQueue<string>();

            public AltraIstanza(Func<string, string> risposta)
            {
                this.risposta = risposta;
                // the port is shared with whatever else runs on this machine: wait (bounded) for it
                for (int i = 0; ; i++)
                {
                    try { l.Start(); break; }
                    catch (SocketException) { if (i >= 300) throw; Thread.Sleep(100); }
                }
                // One background thread accepts clients, and each client gets its own thread.
                // Background threads do not keep the test process alive.
                new Thread(() =>
                {
                    try
                    {
                        while (true)
                        {
                            TcpClient c = l.AcceptTcpClient();
                            new Thread(() =>
                            {
                                try
                                {
                                    NetworkStream s = c.GetStream();
                                    byte[] b = new byte[4096];
                                    int n;
                                    while ((n = s.Read(b, 0, b.Length)) > 0)
                                    {
                                        // Each Read is treated as one whole request. There is no
                                        // framing, so two requests that arrive in one read are
                                        // recorded and answered as one.
                                        string req = Encoding.ASCII.GetString(b, 0, n);
                                        Ricevuti.Enqueue(req);
                                        byte[] r = Encoding.ASCII.GetBytes(risposta(req));
                                        s.Write(r, 0, r.Length);
                                    }
                                }
                                catch { }
                            }) { IsBackground = true }.Start();
                        }
                    }
                    catch { }
                }) { IsBackground = true }.Start();
            }

            /// <summary>
            /// Stopping the listener makes AcceptTcpClient throw, and the empty catch then ends the
            /// accept thread.
            /// </summary>
            public void Dispose() { l.Stop(); }
        }

        /// <summary>
        /// Clears the flags a previous test may have left set, since statics outlive each test.
        /// </summary>
        static void Azzera()
        {
            beldenoISOClass.GiaConnesso = false;
            beldenoISOClass.ConnessioneRifiutata = false;
            beldenoISOClass.DebugMode = 0;
        }

        [Fact]
        public void InOpenCnc_AltraIstanzaNonSpecial_RifiutaConMeno4()
        {
            Azzera();
            string dir = Comune.Cartella();
            using (new AltraIstanza(r => "ISWORK;x;0;"))
            {
                // The other instance answers ISWORK with "0" in its third field. Without the sixth
                // argument, inOpenCnc returns -4 and does not mark itself connected.
                Assert.Equal(-4, Comune.Entro(10000, () => beldenoISOClass.inOpenCnc(0, 100, 0, 0, dir)));
                Assert.False(beldenoISOClass.GiaConnesso);
            }
        }

        [Fact]
        public void InOpenCnc_AltraIstanzaLibera_DiventaClientEInoltraIComandi()
        {
            Azzera();
            string dir = Comune.Cartella();
            using (AltraIstanza altra = new AltraIstanza(r =>
                r.StartsWith("TXCNC;ISWORK;") ? "ISWORK;x;0;" :
                r.StartsWith("TXCNC;CLOSE;") ? "TXCNC;CLOSE;0" : "TXCNC;$;131072"))
            {
                // With the sixth argument true and the same ISWORK reply, inOpenCnc returns 0 and
                // becomes a client of the other instance.
                Assert.Equal(0, Comune.Entro(10000, () => beldenoISOClass.inOpenCnc(0, 103, 0, 0, dir, true)));
                Assert.True(beldenoISOClass.GiaConnesso);

                StringBuilder sb = new StringBuilder();
                int res = Comune.Entro(10000, () => beldenoISOClass.inTxCnc("G67 O1", ref sb));
                // The relayed reply "TXCNC;$;131072" is split: 131072 (0x00020000) becomes the
                // return value and "$" goes into the StringBuilder.
                Assert.Equal(0x00020000, res);
                Assert.Equal("$", sb.ToString());

                Assert.Equal(0, Comune.Entro(10000, () => beldenoISOClass.inCloseCnc()));
                Assert.False(beldenoISOClass.GiaConnesso);
                // The order of requests: the ISWORK probe from open, the command with ";TCP"
                // added, and CLOSE from inCloseCnc.
                Assert.Equal(new[] { "TXCNC;ISWORK;", "TXCNC;G67 O1;TCP", "TXCNC;CLOSE;" }, altra.Ricevuti.ToArray());
            }
        }

        [Fact]
        public void Server_RispondeAiComandiDiUnClient()
        {
            Azzera();
            // h1 is zeroed so the server answers as an instance without a board handle.
            beldenoISOClass.h1 = IntPtr.Zero;
            beldenoISOClass.ConnectionCompleted = true;
            Remoto.TCP server = new Remoto.TCP();
            // Binding port 0 lets the OS pick a free port. Once the listener stops, the driver's
            // server can bind that port.
            TcpListener libera = new TcpListener(IPAddress.Loopback, 0);
            libera.Start();
            int porta = ((IPEndPoint)libera.LocalEndpoint).Port;
            libera.Stop();
            server.ConnectTCP(porta);
            try
            {
                using (TcpClient c = new Remoto.TCP.TcpClientWithTimeout("127.0.0.1", porta, 2000).Connect())
                {
                    // The read timeout makes a silent server fail the test instead of blocking
                    // Read forever.
                    c.ReceiveTimeout = 5000;
                    NetworkStream s = c.GetStream();
                    Func<string, string> scambio = req =>
                    {
                        byte[] d = Encoding.ASCII.GetBytes(req);
                        s.Write(d, 0, d.Length);
                        byte[] b = new byte[4096];
                        int n = s.Read(b, 0, b.Length);
                        return Encoding.ASCII.GetString(b, 0, n);
                    };
                    // no board held: nothing is running
                    Assert.Equal("ISWORK;x;0;", scambio("TXCNC;ISWORK;"));
                    // a relayed command reaches inTxCnc, which answers 1 (no board handle)
                    Assert.Equal("TXCNC;;1", scambio("TXCNC;M10;TCP"));
                    // ISOVisual's I/O poll: input and output bytes as the PLC thread last read them
                    beldenoISOClass.inp[0] = 5;
                    beldenoISOClass.outp[1] = 3;
                    // The reply holds four input bytes and then four output bytes: inp[0]=5 is the
                    // first number and outp[1]=3 is the sixth.
                    Assert.Equal("MONITOR;5;0;0;0;0;3;0;0", scambio("MONITOR"));
                    beldenoISOClass.inp[0] = 0;
                    beldenoISOClass.outp[1] = 0;
                    // ISOVisual's input click: pin and wanted state as "True"/"False"
                    ushort pin = 0;
                    bool stato = false;
                    // The lambda records the pin and state the server passes, so "SETINP;0;5;True"
                    // can be checked as pin 5 with state true.
                    beldenoISOClass.SetInputMask = (h, n, nc) => { pin = n; stato = nc; return true; };
                    Assert.Equal("SETINP;$", scambio("SETINP;0;5;True"));
                    Assert.Equal(5, pin);
                    Assert.True(stato);
                    // ISOVisual's coil form poll: four numbers, as it parses them
                    string[] coil = scambio("COILDATA;0;0").Split(';');
                    // The fields are parsed as ISOVisual does: a float and then three integers.
                    // With nothing set, all three integers sum to zero.
                    Assert.Equal("COILDATA", coil[0]);
                    Assert.Equal(0f, float.Parse(coil[1]));
                    Assert.Equal(0, int.Parse(coil[2]) + int.Parse(coil[3]) + int.Parse(coil[4]));
                    // unknown request: its tag comes back alone
                    Assert.Equal("NIENTE;", scambio("NIENTE"));
                }
            }
            finally
            {
                server.DisconnectTCP();
                beldenoISOClass.ConnectionCompleted = false;
                beldenoISOClass.SetInputMask = null;
            }
        }

        [Fact]
        public void InitCnc_ChiedeAllIstanzaCheTieneLaSchedaDiRilasciarla()
        {
            Azzera();
            using (AltraIstanza altra = new AltraIstanza(r => "TXCNC;CLOSE;0"))
            {
                // InitCnc sends CLOSE to whatever is listening on port 6000 and does not end up
                // marked connected.
                Comune.Entro(10000, () => { beldenoISOClass.InitCnc(); return 0; });
                Assert.False(beldenoISOClass.GiaConnesso);
                Assert.Equal(new[] { "TXCNC;CLOSE;" }, altra.Ricevuti.ToArray());
            }
        }

        [Fact]
        public void Server_SuClose_RilasciaLaSchedaESmetteDiAscoltare()
        {
            Azzera();
            beldenoISOClass.Init(Comune.Cartella());
            beldenoISOClass.h1 = IntPtr.Zero;
            Remoto.TCP server = new Remoto.TCP();
            TcpListener libera = new TcpListener(IPAddress.Loopback, 0);
            libera.Start();
            int porta = ((IPEndPoint)libera.LocalEndpoint).Port;
            libera.Stop();
            server.ConnectTCP(porta);
            // ServerTCP is set so that closing the board can reach this server and stop it.
            beldenoISOClass.ServerTCP = server;
            try
            {
                using (TcpClient c = new Remoto.TCP.TcpClientWithTimeout("127.0.0.1", porta, 2000).Connect())
                {
                    c.ReceiveTimeout = 5000;
                    NetworkStream s = c.GetStream();
                    byte[] d = Encoding.ASCII.GetBytes("TXCNC;CLOSE;");
                    s.Write(d, 0, d.Length);
                    byte[] b = new byte[4096];
                    Assert.Equal("TXCNC;CLOSE;0", Encoding.ASCII.GetString(b, 0, s.Read(b, 0, b.Length)));
                }
                // the instance closes the board (inCloseCnc) and with it the server
                bool chiuso = false;
                // Polls up to 50 times, 100 ms apart, about 5 s. Each try connects with a 200 ms
                // timeout, and a failed connect means the server has stopped listening.
                for (int i = 0; i < 50 && !chiuso; i++)
                {
                    Thread.Sleep(100);
                    try { new Remoto.TCP.TcpClientWithTimeout("127.0.0.1", porta, 200).Connect().Close(); }
                    catch { chiuso = true; }
                }
                Assert.True(chiuso);
                // chiudi is set once the CLOSE request has gone through inCloseCnc.
                Assert.True(beldenoISOClass.chiudi);
            }
            finally
            {
                server.DisconnectTCP();
                beldenoISOClass.ServerTCP = null;
            }
        }

        [Fact]
        public void TcpClientWithTimeout_NessunServer_Eccezione()
        {
            TcpListener libera = new TcpListener(IPAddress.Loopback, 0);
            libera.Start();
            int porta = ((IPEndPoint)libera.LocalEndpoint).Port;
            libera.Stop();
            // Nothing listens on the port just freed, so Connect throws within the 200 ms timeout.
            Assert.ThrowsAny<Exception>(() => new Remoto.TCP.TcpClientWithTimeout("127.0.0.1", porta, 200).Connect());
        }

        [Fact]
        public void SetMaskZero_StatoChiesto_ImpostatoNonInvertito()
        {
            // ISOVisual's zero click sends the wanted state: the same state twice leaves it set
            bool maschera = false;
            // Get reports the current mask and Set stores the new one. A toggling implementation
            // would end with false after two calls.
            beldenoISOClass.GetInputAxeMask = (h, a, i) => maschera;
            beldenoISOClass.SetInputAxeMask = (h, a, i, nc) => { maschera = nc; return true; };
            try
            {
                beldenoISOClass.SetMaskZero(2, true);
                beldenoISOClass.SetMaskZero(2, true);
                Assert.True(maschera);
            }
            finally
            {
                beldenoISOClass.GetInputAxeMask = null;
                beldenoISOClass.SetInputAxeMask = null;
            }
        }

        [Fact]
        public void SetGioco_Livello18_OffsetDegliAssi()
        {
            // REC_GIOCO: up to level 18 the backlash goes to the axis offsets
            System.Collections.Generic.List<float> offset = new System.Collections.Generic.List<float>();
            // Level 18 selects the path that sends the backlash to the axis offsets. SetAxisOffset
            // should receive 0.1 and then 0.2, in that order.
            beldenoISOClass.Livello = 18;
            beldenoISOClass.SetWork = (h, on) => true;
            beldenoISOClass.SetAxisOffset = (h, i, o) => { offset.Add(o); return 0; };
            try
            {
                beldenoISOClass.SetGioco(0.1f, 0.2f);
                Assert.Equal(new[] { 0.1f, 0.2f }, offset);
            }
            finally
            {
                // The level and delegates are restored so later tests see defaults.
                beldenoISOClass.Livello = 0;
                beldenoISOClass.SetWork = null;
                beldenoISOClass.SetAxisOffset = null;
            }
        }
    }
}
