// Remoto.TCP: the local TCP server on 127.0.0.1:<port> through which a second program (or
// ISOVisual) reaches the board this instance holds, and the client with a connect timeout used to
// find such a server. Written from what its clients send (TXCNC;<cmd>;<param>, ISWORK, CLOSE, ...).
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Remoto
{
    public partial class TCP
    {
        private TcpListener listener;
        private Thread listenThread;
        private volatile bool running;

        private readonly System.Collections.Generic.List<TcpClient> clients = new System.Collections.Generic.List<TcpClient>();

        public TCP()
        {
        }

        /// <summary>Starts listening on 127.0.0.1:port; each client is served on its own thread.</summary>
        public void ConnectTCP(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            running = true;
            listenThread = new Thread(ListenForClients);
            listenThread.IsBackground = true;
            listenThread.Start();
        }

        /// <summary>Stops listening and closes every client connection.</summary>
        public void DisconnectTCP()
        {
            running = false;
            try { listener.Stop(); } catch { }
            lock (clients)
            {
                foreach (TcpClient c in clients)
                    try { c.Close(); } catch { }
                clients.Clear();
            }
        }

        private void ListenForClients()
        {
            while (running)
            {
                TcpClient c;
                try { c = listener.AcceptTcpClient(); }
                catch { break; }
                lock (clients) clients.Add(c);
                Thread t = new Thread(HandleClientComm);
                t.IsBackground = true;
                t.Start(c);
            }
        }

        /// <summary>
        /// One request per read (each client writes a request and waits for its reply), answered
        /// by Rispondi.
        /// </summary>
        private void HandleClientComm(object o)
        {
            TcpClient c = (TcpClient)o;
            byte[] buffer = new byte[65536];
            try
            {
                NetworkStream stream = c.GetStream();
                while (running)
                {
                    int n = stream.Read(buffer, 0, buffer.Length);
                    if (n <= 0) break;
                    string request = Encoding.ASCII.GetString(buffer, 0, n);
                    bool release;
                    string reply = Rispondi(request, out release);
                    byte[] data = Encoding.ASCII.GetBytes(reply);
                    stream.Write(data, 0, data.Length);
                    stream.Flush();
                    if (release)
                    {
                        Thread t = new Thread(() => dorvoNix.beldenoISOClass.inCloseCnc());
                        t.IsBackground = true;
                        t.Start();
                    }
                }
            }
            catch { }
            lock (clients) clients.Remove(c);
            try { c.Close(); } catch { }
            dorvoNix.beldenoISOClass.TCP_Close();
        }

        /// <summary>A TcpClient whose Connect gives up (throws) after the given milliseconds.</summary>
        public class TcpClientWithTimeout
        {
            private readonly string host;
            private readonly int port;
            private readonly int timeout;

            public TcpClientWithTimeout(string host, int port, int timeout_milliseconds)
            {
                this.host = host;
                this.port = port;
                this.timeout = timeout_milliseconds;
            }

            public TcpClient Connect()
            {
                TcpClient c = new TcpClient();
                IAsyncResult ar = c.BeginConnect(host, port, null, null);
                if (!ar.AsyncWaitHandle.WaitOne(timeout))
                {
                    try { c.Close(); } catch { }
                    throw new TimeoutException("TcpClientWithTimeout: " + host + ":" + port);
                }
                try { c.EndConnect(ar); }
                catch { try { c.Close(); } catch { } throw; }
                return c;
            }
        }
    }
}
