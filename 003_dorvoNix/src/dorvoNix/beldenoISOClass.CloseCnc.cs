/*
 * Shuts down the CNC link and makes command transmission one caller at a time. When the process is
 * only a TCP client of another instance (GiaConnesso), closing just sends a close request over the
 * socket. Otherwise inCloseCnc removes the communication handlers, unloads the native modules,
 * deletes data and closes the report logs, and inCloseCncNotConnected runs a shorter version of
 * the same steps. Both set chiudi, which makes a pending inTxCnc stop waiting for the connection
 * and return -1.
 */
using System;
using System.Text;

using System.Windows.Forms;

using Remoto;
using System.Threading;
using System.Net.Sockets;

namespace dorvoNix
{
    public partial class beldenoISOClass
    {

        #region chiudi CNC

        public static int inCloseCnc()
        {
            // A refused connection has nothing to release, so the method returns 0 without
            // touching any state.
            if (ConnessioneRifiutata)
                return 0;

            // Clearing GiaConnesso first means a later call runs the full local shutdown instead
            // of this branch; the close request is sent only while the socket is still connected,
            // and 0 is returned either way.
            if (GiaConnesso)
            {
                // sono un client TCP lato server blocco e chiudo le variabili

                GiaConnesso = false;
                Int32 cmdlength;
                cmdlength = -2;
                if (client.Connected)
                {
                    // sonoclient TCP
                    ASCIIEncoding encoding = new ASCIIEncoding();
                    byte[] outStream = encoding.GetBytes("TXCNC;CLOSE;");
                    clientStream = client.GetStream();
                    clientStream.Write(outStream, 0, outStream.Length);
                    clientStream.Flush();
                    // Reads the other side's reply into bufferrx before the socket is closed.
                    int rxbyte = clientStream.Read(bufferrx, 0, bufferrx.Length);
                    client.Close();
                }
                return 0;
            }

            ReportCmd("CloseCNC...Inizio",true);
            SetTorretta(0,true);
            InterIso.BIARC_DeInit();
            ReportCmd("CloseCNC...dopo BIARC",true);
            // chiudi also releases any caller still waiting in the connection loop of inTxCnc.
            esci = true;
            chiudi = true;
            if (h1 != IntPtr.Zero)
            {
                uint cntTX, cntTO, cntRX, cntCRC;
                // The out arguments come back as TX, RX, TO, CRC, and the string below prints them
                // in that same order.
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                dbgStr = "CONNECT:" + cntTX.ToString() + "," + cntRX.ToString() + "," + cntTO.ToString() + "," + cntCRC.ToString();
                ReportCmd(dbgStr, true);

                StopAll(h1);
                Thread.Sleep(500);
                // If removing the handler fails, both modules are unloaded and 1 is returned,
                // skipping the expansion handlers, DeleteData and the report closing below.
                if (!DelComHandler(out h1))
                {
                    ReportCmd("CloseCNC...Errore Handler",true);
                    unLoadDLL(module);
                    unLoadDLL(module1);
                    return 1;
                }
                unLoadDLL(module);
                unLoadDLL(module1);

            }
            if (h_exp != IntPtr.Zero)
            {
                DelComHandler(out h_exp);
                DeleteDataExp(APPLICATIONDIR);
            }
            if (h_expIO1 != IntPtr.Zero)
            {
                DelComHandler(out h_expIO1);
            }
            DeleteData(APPLICATIONDIR);
            ReportCmd("CloseCNC...Fine",true);
            WindowsProcess.ResetHightSpeed();
            ListCmd.Clear();
            Thread.Sleep(500); //devo attendere che il thread di listen sia uscito
            ReportCloseCmd();
            ReportCloseInp();
            ReportCloseOut();
            ReportCloseDbg();
            ReportClosePoint();
            ReportCloseTrace();
            // Any exception from the server disconnect is swallowed, so GiaConnesso is still
            // cleared and 0 returned.
            try { ServerTCP.DisconnectTCP(); } catch {}
            GiaConnesso = false;
            return 0;
        }

        /// <summary>
        /// Follows the local path of inCloseCnc but without reading statistics, StopAll, the
        /// expansion handlers or the TCP server disconnect.
        /// </summary>
        public static int inCloseCncNotConnected()
        {
            ReportCmd("CloseCNCNotConnected...Inizio",true);
            SetTorretta(0,true);
            InterIso.BIARC_DeInit();
            ReportCmd("CloseCNCNotConnected...dopo BIARC",true);
            esci = true;
            chiudi = true;
            if (h1 != IntPtr.Zero)
            {
                if (!DelComHandler(out h1))
                {
                    ReportCmd("CloseCNC...Errore Handler",true);
                    unLoadDLL(module);
                    unLoadDLL(module1);
                    return 1;
                }
                unLoadDLL(module);
                unLoadDLL(module1);

            }
            DeleteData(APPLICATIONDIR);
            ReportCmd("CloseCNCNotConnected...Fine",true);
            WindowsProcess.ResetHightSpeed();
            ListCmd.Clear();
            Thread.Sleep(500); //devo attendere che il thread di listen sia uscito
            ReportCloseCmd();
            ReportCloseInp();
            ReportCloseOut();
            ReportCloseDbg();
            ReportClosePoint();
            ReportCloseTrace();
            GiaConnesso = false;
            return 0;
        }

        #endregion

        #region Tx Programma di Pezzo

        // aggiunto a seguito di problema sulla comunicazione contemporanea
        public static int inTxCnc(string Comando, ref StringBuilder Risposta)
        {
            int res = -1;
            // A client that is already connected skips the wait; otherwise the loop polls every
            // millisecond, pumping window messages, and returns -1 as soon as a close sets chiudi.
            if (!GiaConnesso)
                while (!ConnectionCompleted)
                {
                    Thread.Sleep(1);
                    Application.DoEvents();
                    if (chiudi)
                        return res;
                }

            // mut is held across the whole exchange, so concurrent callers cannot interleave their
            // commands and replies.
            mut.WaitOne();

            res = (int)inTxCnc(Comando, ref Risposta, ".");

            mut.ReleaseMutex();
            return res;

        }

        #endregion
    }

}
