// Remoto.TCP: the commands the local server answers, written from what its clients send:
// dorvoNix itself in client mode (TXCNC;<cmd>;TCP relay, TXCNC;ISWORK;, TXCNC;CLOSE;,
// TXCNC;LOAD_DATA;) and 013_ISOVisual's service commands (ASSI, MONITOR, GETLIVE, ...).
using System;
using System.Text;
using dorvoNix;

namespace Remoto
{
    public partial class TCP
    {
        /// <summary>
        /// Scheda is true when the controller handle h1 is non-zero. Every hardware query that
        /// passes h1 is guarded by it, so with no board the replies carry 0 or false in those
        /// fields instead of calling into the controller.
        /// </summary>
        private static bool Scheda { get { return beldenoISOClass.h1 != IntPtr.Zero; } }

        private static string Num(double v)
        {
            // The value gets three decimals, then nDecOut is swapped for nDecIn, the reverse of
            // the swap applied before parsing incoming numbers (REC_GIOCO, OFFSETAXIS). For
            // example, 1.5 becomes "1.500" before the separator swap.
            return v.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
        }

        /// <summary>pos;vel;err;enabled;calibrated of one axis, as ASSI/ASSIEXP carry them.</summary>
        private static string Asse(ushort a)
        {
            // InfoAxis is read whether or not a board is present; only the enabled and calibrated
            // flags are forced to 0 without one.
            beldenoISOClass.TInfoAxisDataType i = beldenoISOClass.InfoAxis[a];
            bool en = Scheda && beldenoISOClass.GetAEnable(beldenoISOClass.h1, a);
            bool cal = Scheda && beldenoISOClass.GetACalibration(beldenoISOClass.h1, a);
            return Num(i.pos) + ";" + Num(i.vel) + ";" + Num(i.err) + ";" + (en ? "1" : "0") + ";" + (cal ? "1" : "0");
        }

        private static string Assi(string tag, ushort[] assi)
        {
            // The reply is the tag, then five fields per axis from Asse, then one more field per
            // axis. Four axes give 20 + 4 = 24 fields after the tag.
            StringBuilder sb = new StringBuilder(tag);
            foreach (ushort a in assi) sb.Append(";").Append(Asse(a));
            // This second pass appends each axis velocity multiplied by 60, in the same axis
            // order. A vel of 2.5 is sent as "150.000".
            foreach (ushort a in assi) sb.Append(";").Append(Num(beldenoISOClass.InfoAxis[a].vel * 60.0));
            return sb.ToString();
        }

        /// <summary>Four bytes of 32 bits read one by one (bit n-1 for line n).</summary>
        private static string Maschera(Func<ushort, bool> bit)
        {
            byte[] bytes = new byte[4];
            if (Scheda)
                for (ushort n = 1; n <= 32; n++)
                    if (bit(n)) bytes[(n - 1) / 8] |= (byte)(1 << ((n - 1) % 8));
            return bytes[0] + ";" + bytes[1] + ";" + bytes[2] + ";" + bytes[3];
        }

        /// <summary>
        /// Answers one request. release is set for TXCNC;CLOSE;, after which this instance gives
        /// the controller up (inCloseCnc) once the reply has gone.
        /// </summary>
        public string Rispondi(string request, out bool release)
        {
            // release starts false and is set only by CLOSE. Missing second or third fields become
            // empty strings, so short requests do not fail here; they fail later at a Parse call,
            // inside the try.
            release = false;
            string[] p = request.Split(';');
            string p1 = p.Length > 1 ? p[1] : "";
            string p2 = p.Length > 2 ? p[2] : "";
            // Any exception from parsing or from a controller call becomes "<cmd>;ERR;<message>".
            // Semicolons in the message are turned into commas so the client's field split is not
            // disturbed.
            try
            {
                switch (p[0])
                {
                    case "TXCNC":
                        switch (p1)
                        {
                            case "ISWORK":
                                // The IsWork result is sent as a number, or 0 without a board,
                                // followed by a trailing ";".
                                return "ISWORK;x;" + (Scheda ? beldenoISOClass.IsWork() : 0).ToString() + ";";
                            case "CLOSE":
                                release = true;
                                return "TXCNC;CLOSE;0";
                            case "LOAD_DATA":
                                beldenoISOClass.LoadDataTCP();
                                return "TXCNC;$;0";
                            case "DATAFORM":
                                beldenoISOClass.DataForm();
                                return "TXCNC;$;0";
                            case "DATAFORMEXP":
                                beldenoISOClass.DataFormExp();
                                return "TXCNC;$;0";
                            case "LOGFILE":
                                // ISOVisual's LOG button: the report files are closed and reopened,
                                // so what was written so far is on disk
                                beldenoISOClass.LogFileClose();
                                return "TXCNC;$;0";
                            case "REC_GIOCO":
                                // The second value is optional and defaults to "0". Both values
                                // get the nDecIn to nDecOut swap before float.Parse. An empty p2
                                // throws and yields an ERR reply.
                                beldenoISOClass.SetGioco(float.Parse(p2.Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut)),
                                    float.Parse((p.Length > 3 ? p[3] : "0").Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut)));
                                return "TXCNC;$;0";
                            case "RESET":
                                ISOtraslate.SinkReset();
                                return "TXCNC;$;0";
                            case "LEN_TRATTI":
                                // ISOVisual's lookahead on/off buttons (1/0); GETLIVE reports the result
                                beldenoISOClass.SetLookahead(p2 == "1");
                                return "TXCNC;$;0";
                            case "GETPROBEZERO":
                                // ISOVisual shows what follows "TXCNC;$;": the probe's zero measure
                                return "TXCNC;$;" + Num(Scheda ? beldenoISOClass.MyGetProbeZero() : 0);
                            case "STOP":
                                ISOtraslate.StopCicloCarico(true);
                                return "TXCNC;$;0";
                            default:
                                // Unknown TXCNC sub-commands go to inTxCnc with p1 only; any later
                                // fields of the request are not forwarded. The reply is the text
                                // inTxCnc left in sb, then its integer result.
                                StringBuilder sb = new StringBuilder();
                                int res = beldenoISOClass.inTxCnc(p1, ref sb);
                                return "TXCNC;" + sb.ToString() + ";" + res.ToString();
                        }
                    case "ASSI":
                        // ASSI covers X, Y, Z, W and ASSIEXP covers V, U, C, B, each with the same
                        // field layout.
                        return Assi("ASSI", new ushort[] { beldenoISOClass.ASSEX, beldenoISOClass.ASSEY, beldenoISOClass.ASSEZ, beldenoISOClass.ASSEW });
                    case "ASSIEXP":
                        return Assi("ASSIEXP", new ushort[] { beldenoISOClass.ASSEV, beldenoISOClass.ASSEU, beldenoISOClass.ASSEC, beldenoISOClass.ASSEB });
                    case "MONITOR":
                        // The four input and four output entries are sent as stored, without
                        // checking Scheda.
                        return "MONITOR;" + beldenoISOClass.inp[0] + ";" + beldenoISOClass.inp[1] + ";" + beldenoISOClass.inp[2] + ";" + beldenoISOClass.inp[3] + ";"
                            + beldenoISOClass.outp[0] + ";" + beldenoISOClass.outp[1] + ";" + beldenoISOClass.outp[2] + ";" + beldenoISOClass.outp[3];
                    case "MONITOR_IN_MASK":
                        return "MONITOR_IN_MASK;" + Maschera(n => beldenoISOClass.GetInputMask(beldenoISOClass.h1, n));
                    case "MONITOR_OUT_MASK":
                        return "MONITOR_OUT_MASK;" + Maschera(n => beldenoISOClass.GetOutputMask(beldenoISOClass.h1, n));
                    case "GETLIVE":
                        // The GETLIVE fields are separated by '*', with a carriage return after
                        // the error part. The last field is the lookahead state set by LEN_TRATTI.
                        return "GETLIVE;dorvoNix " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
                            + "*ERR:" + beldenoISOClass.normalSelnovel + "/" + beldenoISOClass.CodeErrorStr + "\r"
                            + "*" + beldenoISOClass.MaxIsoLenght + ";" + beldenoISOClass.ProgressIsoLenght
                            + "*" + beldenoISOClass.lookaheadMode;
                    case "GETMICROZERO":
                        {
                            StringBuilder sb = new StringBuilder("GETMICROZERO;");
                            // Eight axes give eight "0;" or "1;" fields, so the reply ends with
                            // ";".
                            ushort[] assi = { beldenoISOClass.ASSEX, beldenoISOClass.ASSEY, beldenoISOClass.ASSEZ, beldenoISOClass.ASSEW,
                                              beldenoISOClass.ASSEV, beldenoISOClass.ASSEU, beldenoISOClass.ASSEC, beldenoISOClass.ASSEB };
                            foreach (ushort a in assi)
                                sb.Append(Scheda && beldenoISOClass.GetInputAxe(beldenoISOClass.h1, a, 0) ? "1;" : "0;");
                            return sb.ToString();
                        }
                    case "GETDATIASSI":
                        {
                            StringBuilder sb = new StringBuilder("GETDATIASSI;");
                            // Seven axes, with B left out. Each letter in lettere pairs by index
                            // with assi, so adding an axis needs both lists changed.
                            ushort[] assi = { beldenoISOClass.ASSEX, beldenoISOClass.ASSEY, beldenoISOClass.ASSEZ, beldenoISOClass.ASSEW,
                                              beldenoISOClass.ASSEV, beldenoISOClass.ASSEU, beldenoISOClass.ASSEC };
                            string lettere = "XYZWVUC";
                            for (int i = 0; i < assi.Length; i++)
                                sb.Append(lettere[i]).Append(Num(beldenoISOClass.Enc_mm[assi[i]])).Append(",").Append(beldenoISOClass.Enc_imp[assi[i]].ToString());
                            return sb.ToString();
                        }
                    case "GETVER":
                        return "GETVER;" + beldenoISOClass.GetVer();
                    case "WORK":
                        // bool.ToString sends "True" or "False", and "$" closes the reply.
                        return "WORK;" + (Scheda && beldenoISOClass.IsWork() != 0).ToString() + "$";
                    case "SETINP":
                        // p[3] is indexed directly, so a request without a fourth field throws and
                        // gets an ERR reply.
                        beldenoISOClass.SetMask(int.Parse(p2), bool.Parse(p[3]));
                        return "SETINP;$";
                    case "SETINPZERO":
                        beldenoISOClass.SetMaskZero(int.Parse(p2), bool.Parse(p[3]));
                        return "SETINPZERO;$";
                    case "OFFSETAXIS":
                        // The axis number comes from p1, not p2; the offset value comes from p2.
                        beldenoISOClass.SetOffsetAxis(short.Parse(p1), float.Parse(p2.Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut)));
                        return "OFFSETAXIS;$";
                    case "BOOT":
                        // BOOT and UPDATE call the same method with false and true. The reply is
                        // built only after that call returns.
                        beldenoISOClass.UpdateFirmwareT1006(false);
                        return "BOOT;$";
                    case "UPDATE":
                        beldenoISOClass.UpdateFirmwareT1006(true);
                        return "UPDATE;$";
                    case "COILDATA":
                        // p1: a coil command (99 start, 98 stop, ...) or 0 for a plain poll; the reply
                        // carries position and output of the coil axis (B, as SetCoilTab names it),
                        // the ADC reading and the coil probe value, parsed by ISOVisual as numbers
                        if (p1 != "0" && Scheda)
                            beldenoISOClass.SetCommandCoil(ushort.Parse(p1));
                        // This position is formatted directly with "0.000", not through Num, so no
                        // separator swap is applied. GetAdc is null-checked before the call.
                        return "COILDATA;" + beldenoISOClass.InfoAxis[beldenoISOClass.ASSEB].pos.ToString("0.000") + ";"
                            + ((int)beldenoISOClass.InfoAxis[beldenoISOClass.ASSEB].outp).ToString() + ";"
                            + (Scheda && beldenoISOClass.GetAdc != null ? beldenoISOClass.GetAdc(beldenoISOClass.h1, 0) : 0).ToString() + ";"
                            + (Scheda ? beldenoISOClass.GetTastaturaCoil() : 0).ToString();
                    case "COILDATACONFIG":
                        beldenoISOClass.SetCoilConfig(int.Parse(p1), int.Parse(p2));
                        return "COILDATACONFIG;$";
                }
                // A first field no case matches is echoed back as "<cmd>;" with nothing after it.
                return p[0] + ";";
            }
            catch (Exception ex)
            {
                // The reply starts with the request's first field, so the client can match the
                // error to its command.
                return p[0] + ";ERR;" + ex.Message.Replace(';', ',');
            }
        }
    }
}
