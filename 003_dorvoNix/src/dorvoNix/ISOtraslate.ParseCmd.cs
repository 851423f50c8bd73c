/*
 * Translates one ISO program line into the command string the motion board receives. It runs a
 * fixed chain of tests where the first match wins: axis words while beldenoISOClass.fFigura is
 * set, then the &20 Q, MSC, MSP, FP, SINK, (IP), (IP0) and (ZEROVELNORM) forms, then G, S, M, @
 * and T words, and finally bare axis words. The rewritten command goes back through Comando, extra
 * commands go into mCommand from index 0 with their count in multicommand, and most handled cases
 * set Risposta to "$". Motion lines go to G0G1 with lastCmd, which G0 and G1 lines update. Many
 * cases read or change static settings of beldenoISOClass, such as the active head fTesta, the
 * board types and the Livello level, so the same line can translate differently as those change.
 */
using System;
using System.Windows.Forms;
using System.IO.Ports;
using System.Timers;
using System.Data.OleDb;
using System.IO.Compression;
using System.Linq;
#pragma warning disable CS0168
#pragma warning disable RECS0165

#region ISOtraslate
namespace dorvoNix
{
    /// <summary>
    /// Traduce una lettera di un comando iso in un pcapicode o in array pcapicode
    /// </summary>
    public partial class ISOtraslate
    {

        #region ParseCmd
        /// <summary>
        /// Rewrites Comando in place and returns the flag held in Err. Branches that produce a
        /// command mostly set it true, branches that suppress the line mostly clear Comando and set
        /// it false, and motion lines take the value returned by G0G1, setting Risposta to "$" only
        /// when that value is false. Branches that queue nothing leave mCommand and multicommand as
        /// they found them.
        /// </summary>
        public static bool ParseCmd(ref string Comando, out string Risposta)
        {
            // Err starts false, so a T line, an S line or a line matched by no branch returns
            // false with Comando unchanged.
            bool Err = false;
            float value;
            // Risposta is cleared first, so branches that never set "$" return it empty. These
            // include the S branch and several G cases such as G4, G67 and G68.
            Risposta = "";
            // delta is shared scratch: it holds the &20 Q parameter and, in G267 and G268, the L
            // time in seconds.
            float delta;
            #region beldenoISO 2.0.999
            // i indexes the '=' in &20 Q lines; tmp builds the G51 and G52 replies.
            int i;
            string tmp;
            #endregion
            // In figure mode, a line starting with X or Y that carries one of the axis or F words
            // is handled as motion before any other test. Such a line never reaches the G, M or @
            // tables below.
            if (beldenoISOClass.fFigura && ((Comando[0] == 'X') || (Comando[0] == 'Y')))
            {
                // The chained || stops at the first word whose call returns 1; value is only
                // scratch here and is not read afterwards.
                if (ip_ConvRigaASCII_NUM(out value, Comando, "X") == 1 ||
                        ip_ConvRigaASCII_NUM(out value, Comando, "Y") == 1 ||
                        ip_ConvRigaASCII_NUM(out value, Comando, "Z") == 1 ||
                        ip_ConvRigaASCII_NUM(out value, Comando, "W") == 1 ||
                        ip_ConvRigaASCII_NUM(out value, Comando, "C") == 1 ||
                        ip_ConvRigaASCII_NUM(out value, Comando, "U") == 1 ||
                        ip_ConvRigaASCII_NUM(out value, Comando, "V") == 1 ||
                        ip_ConvRigaASCII_NUM(out value, Comando, "F") == 1)
                {
                    // The line is passed the motion mode that the last G0 or G1 line stored in
                    // lastCmd.
                    Err = G0G1(ref Comando, lastCmd);
                    if (!Err)
                        Risposta = "$";
                    // Returns at once, skipping the &20 Q test and every later branch.
                    return Err;
                }
            }
            #region beldenoISO 2.0.999
            // The number after &20 Q picks one of G641 to G644. The optional text after '=' is a
            // parameter, scaled by ten and sent as a whole number in the F field.
            if (ip_ConvRigaASCII_NUM(out value, Comando, "&20 Q") == 1)
            {
                // delta defaults to 10, but usc stays 0 when the line has no '=', so the F field
                // is then 0. delta only feeds usc when a '=' is present.
                delta = 10;
                short usc = 0;
                if ((i = Comando.IndexOfAny("=".ToCharArray())) >= 0)
                {
                    // i is moved one past the '=', so the substring holds only the number.
                    i++;
                    // The separator is swapped from nDecIn to nDecOut before parsing, and
                    // unparsable text gives 0. Example: if "=1.5" parses as 1.5, delta becomes 15
                    // and usc 15, so Q209 becomes "G641F15".
                    if (!float.TryParse(Comando.Substring(i).Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut), out delta))
                        delta = 0;
                    delta = delta * 10;
                    // The cast to short truncates: a parameter of 1.57 gives 15.7 and usc 15.
                    usc = (short)delta;
                }
                // Only 209, 211, 212 and 213 are mapped, to G641, G642, G643 and G644 in that
                // order. 210 and every other number fall to default.
                switch ((int)value)
                {
                    case 209:
                        Comando = "G641" + "F" + usc.ToString().Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        // Each mapped case also queues one "G04F10" after the new command, with
                        // multicommand set to 1 to count it.
                        mCommand[0] = "G04" + "F" + 10;
                        multicommand = 1;
                        Err = true;
                        Risposta = "$";
                        break;
                    case 211:
                        Comando = "G642" + "F" + usc.ToString().Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        mCommand[0] = "G04" + "F" + 10;
                        multicommand = 1;
                        Err = true;
                        Risposta = "$";
                        break;
                    case 212:
                        Comando = "G643" + "F" + usc.ToString().Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        mCommand[0] = "G04" + "F" + 10;
                        multicommand = 1;
                        Err = true;
                        Risposta = "$";
                        break;
                    case 213:
                        Comando = "G644" + "F" + usc.ToString().Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        mCommand[0] = "G04" + "F" + 10;
                        multicommand = 1;
                        Err = true;
                        Risposta = "$";
                        break;
                    // Unknown Q numbers clear Comando and return false with "$".
                    default:
                        Comando = "";
                        Risposta = "$";
                        Err = false;
                        break;
                }
            }
            // messaggi di testo!
            else if (ip_ConvRigaASCII_NUM(out value, Comando, "MSC") == 1)
            {
                // MSC writes the message number as L into the memory given by Mem2Mem(M_MESSAGE),
                // with the B_MESSAGE bit as K. It then queues a G165 on that same bit.
                Err= true;
                Comando = "G503" + "F" + beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_MESSAGE).ToString() + 
                    "L" + value.ToString() +
                    "K" + beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE).ToString();
                mCommand[0] = "G165" + "F" + beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE).ToString();
                multicommand = 1;
                Risposta = "$";
            }
            else if (ip_ConvRigaASCII_NUM(out value, Comando, "MSP") == 1)
            {
                // MSP builds the same two commands as MSC and queues a third, "G5", so
                // multicommand is 2 here instead of 1.
                Err = true;
                Comando = "G503" + "F" + beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_MESSAGE).ToString() + 
                    "L" + value.ToString() +
                    "K" + beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE).ToString();

                mCommand[0] = "G165" + "F" + beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_MESSAGE).ToString();
                mCommand[1] = "G5";
                multicommand = 2;
                Risposta = "$";
            }
            else if (Comando.Contains("FP"))
            {
                // Any line containing "FP" anywhere becomes "M1". This test runs before the G, M
                // and @ tables, so it takes precedence over them.
                Err = true;
                Comando = "M1";
                Risposta = "$";
            }
            else if (Comando.Contains("SINK"))
            {
                Err = true;
                // SINK sends a G168 and then queues a G165, both on the B_SINK bit, and sets
                // isoSink to 100.
                Comando = "G168" + "F" + beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_SINK).ToString();
                mCommand[0] = "G165" + "F" + beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_SINK).ToString();
                beldenoISOClass.isoSink = 100;
                multicommand = 1;
                Risposta = "$";
            }
            // Conteggio manuale al volo
            else if (Comando.Contains("(IP)"))
            {
                // A T1110 board below level 4 drops the line with false and "$". Every other board
                // and level counts it. The (IP0) and (ZEROVELNORM) branches use the same gate.
                if ((beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110) && (beldenoISOClass.Livello < 4))
                {
                    Comando = "";
                    Risposta = "$";
                    Err = false;
                }
                else
                {
                    Err = true;
                    // The piece counter is incremented before formatting, so the first (IP) after
                    // a reset writes L1 to M_COUNT_PEZZI.
                    beldenoISOClass.isoCountIP = beldenoISOClass.isoCountIP + 1;
                    Comando = "G503" + "F" + beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_COUNT_PEZZI).ToString() + "L" + beldenoISOClass.isoCountIP.ToString();
                    Risposta = "$";
                }
            }
            else if (Comando.Contains("(IP0)"))
            {
                if ((beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110) && (beldenoISOClass.Livello < 4))
                {
                    Comando = "";
                    Risposta = "$";
                    Err = false;
                }
                else
                {
                    Err = true;
                    // (IP0) resets isoCountIP to 0 and writes L0 to the same memory, so the next
                    // (IP) starts again from 1.
                    beldenoISOClass.isoCountIP = 0;
                    Comando = "G503" + "F" + beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_COUNT_PEZZI).ToString() + "L" + beldenoISOClass.isoCountIP.ToString();
                    Risposta = "$";
                }
            }
            #endregion
            #region SPEED
            // SPEED MODE
            else if (Comando.Contains("(ZEROVELNORM)"))
            {
                if ((beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110) && (beldenoISOClass.Livello < 4))
                {
                    Comando = "";
                    Risposta = "$";
                    Err = false;
                }
                else
                {
                    Err = true;
                    // ZeroVelNorm is multiplied by 1000 and rounded to a whole number, then
                    // followed by a newline. Example: 0.25 gives "G615 F250". KVelG2G3Norm is
                    // queued as G630 without scaling.
                    Comando = "G615 F" + (beldenoISOClass.ZeroVelNorm * 1000).ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                    mCommand[0] = "G630F" + beldenoISOClass.KVelG2G3Norm.ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                    multicommand = 1;
                    Risposta = "$";
                }
            }
            #endregion
            // gerarchico G##
            else if (ip_ConvRigaASCII_NUM(out value, Comando, "G") == 1)
            {
                // Err starts true for every G number. Cases that hand off to G0G1 or drop the line
                // overwrite it, and default keeps it true while clearing Comando.
                Err = true;
                switch ((int)value)
                {
                    case 0:
                        // G0 stores 0 in lastCmd, which later bare axis lines reuse, and clears
                        // fG01. G1 stores 1 but leaves fG01 as it was.
                        lastCmd = (int)value;
                        Err = G0G1(ref Comando, lastCmd);
                        fG01 = false;
                        if (!Err)
                            Risposta = "$";
                        break;
                    case 1:
                        lastCmd = (int)value;
                        Err = G0G1(ref Comando, lastCmd);
                        if (!Err)
                            Risposta = "$";
                        break;
                    case 4:
                        // G4 converts seconds to milliseconds and truncates the result. Example:
                        // F0.5 gives "G04 F500". An F of 0 is raised to 0.010, so the dwell
                        // becomes 10 rather than 0.
                        if (ip_ConvRigaASCII_NUM(out value, Comando, "F") == 1)
                            if (value == 0) value = 0.010f;
                        Comando = "G04" + " F" + ((int)(value * 1000)).ToString();
                        break;
                    case 50:
                        // G50 lists the axes named in the line after "G53", without their values,
                        // and a result other than -1 counts as present. Z maps to Z on head 0 and
                        // W on head 1, and V maps to V or U the same way. C counts only on a
                        // T1100_6_EXT_IP board with fSistema, and U and V only on that board with
                        // fFresa.
                        if (Comando.Contains("G50"))
                        {
                            Err = false;
                            string stmp2 = "G53";

                            // Example: "G50 X0 Z0" on head 1 gives "G53 X W".
                            if (ip_ConvRigaASCII_NUM(out value, Comando, "X") != -1)
                            {
                                stmp2 += " X";
                            }
                            if (ip_ConvRigaASCII_NUM(out value, Comando, "Y") != -1)
                            {
                                stmp2 += " Y";
                            }
                            if (ip_ConvRigaASCII_NUM(out value, Comando, "Z") != -1)
                            {
                                if (beldenoISOClass.fTesta == 0)
                                {
                                    stmp2 += " Z";
                                }
                                else if (beldenoISOClass.fTesta == 1)
                                {
                                    stmp2 += " W";
                                }
                            }
                            if (ip_ConvRigaASCII_NUM(out value, Comando, "W") != -1)
                            {
                                stmp2 += " W";
                            }
                            if (beldenoISOClass.fSistema)
                            {
                                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                    if (ip_ConvRigaASCII_NUM(out value, Comando, "C") != -1)
                                    {
                                        stmp2 += " C";
                                    }
                            }
                            if (beldenoISOClass.fFresa)
                            {
                                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    if (ip_ConvRigaASCII_NUM(out value, Comando, "U") != -1)
                                    {
                                        stmp2 += " U";
                                    }
                                    if (ip_ConvRigaASCII_NUM(out value, Comando, "V") != -1)
                                        if (beldenoISOClass.fTesta == 0)
                                        {
                                            stmp2 += " V";
                                        }
                                        else if (beldenoISOClass.fTesta == 1)
                                        {
                                            stmp2 += " U";
                                        }
                                }
                            }
                            // The G53 text replaces Comando, and Err stays false for this case.
                            Comando = stmp2;
                        }
                        break;
                    case 51:
                        // On a T1100_6_EXT_IP board, G51 first resets calibration parameters for
                        // X, Y, Z and W, for U and V with fFresa, and for C with fSistema. It then
                        // builds a "G51" axis list from the axis-minus words in the line.
                        Err = true;
                        if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                        {
                            beldenoISOClass.SetACalibrationParam(beldenoISOClass.h1, ASSEX, 0, 1, -1, 0);
                            beldenoISOClass.SetACalibrationParam(beldenoISOClass.h1, ASSEY, 0, 1, -1, 0);
                            beldenoISOClass.SetACalibrationParam(beldenoISOClass.h1, ASSEZ, 0, 0, -1, 0);
                            beldenoISOClass.SetACalibrationParam(beldenoISOClass.h1, ASSEW, 0, 0, -1, 0);
                            if (beldenoISOClass.fFresa)
                            {
                                beldenoISOClass.SetACalibrationParam(beldenoISOClass.h1, ASSEU, 0, 0, -1, 0);
                                beldenoISOClass.SetACalibrationParam(beldenoISOClass.h1, ASSEV, 0, 0, -1, 0);
                            }
                            if (beldenoISOClass.fSistema) beldenoISOClass.SetACalibrationParam(beldenoISOClass.h1, beldenoISOClass.ASSEC, 0, 0, -1, 0);
                        }

                        // Err is cleared after the calibration block and set again by each axis
                        // recognised below. If none is recognised, Comando becomes empty.
                        Err = false;
                        Risposta = "$";
                        tmp = "G51";
                        if (ip_ConvRigaASCII_NUM(out value, Comando, "X-") != -1)
                        {
                            // An X- word zeroes the local and shared X positions and last_g0_posX,
                            // whatever the system. X is added to the list, and Err is set, only
                            // when fSistemaHiwin is off.
                            double kl = 0;
                            beldenoISOClass.posX = kl;
                            posX = kl;
                            beldenoISOClass.last_g0_posX = kl;
                            if (!beldenoISOClass.fSistemaHiwin)
                            {
                                tmp += "X";
                                Err = true;
                            }
                        }
                        // Y- also zeroes the Y positions and sets Err even when fSistemaHiwin
                        // keeps Y out of the list. On such a system, "G51 Y-" can therefore send a
                        // bare "G51".
                        if (ip_ConvRigaASCII_NUM(out value, Comando, "Y-") != -1)
                        {
                            double km = 0;
                            beldenoISOClass.posY = km;
                            posY = km;
                            beldenoISOClass.last_g0_posY = km;
                            if (!beldenoISOClass.fSistemaHiwin)
                            {
                                tmp += "Y";
                            }
                            // With fSistema, a T1100_6_EXT_IP board adds C to the list, while a
                            // T1110 board calls SetACalibration on C directly and ignores its
                            // result here.
                            if (beldenoISOClass.fSistema)
                            {
                                if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                                {
                                    tmp += "C";
                                }
                                else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                                {
                                    beldenoISOClass.SetACalibration(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, true);
                                }
                            }
                            Err = true;
                        }
                        if (ip_ConvRigaASCII_NUM(out value, Comando, "Z-") != -1)
                        {
                            // Z- adds Z on head 0. On head 1 it adds W only if checkFresaPark
                            // returns true, but Err is set either way.
                            if (beldenoISOClass.fTesta == 0)
                            {
                                tmp += "Z";
                            }
                            else if (beldenoISOClass.fTesta == 1)
                            {
                                if (beldenoISOClass.checkFresaPark()) tmp += "W";
                            }
                                
                            Err = true;
                        }
                        // On a T1100_6_EXT_IP board, C-, U- and V- add their letters, and V-
                        // follows the head mapping. C- can therefore add a second C after the one
                        // added for Y- with fSistema.
                        if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                        {
                            if (ip_ConvRigaASCII_NUM(out value, Comando, "C-") != -1)
                            {
                                tmp += "C";
                                Err = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out value, Comando, "U-") != -1)
                            {
                                tmp += "U";
                                Err = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out value, Comando, "V-") != -1)
                            {
                                if (beldenoISOClass.fTesta == 0)
                                {
                                    tmp += "V";
                                }
                                else if (beldenoISOClass.fTesta == 1)
                                {
                                    tmp += "U";
                                }
                                Err = true;
                            }
                        }
                        else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                        {
                            // On a T1110 board, C- goes through SetACalibration instead of the
                            // list. Its result is ANDed into Err, so a false return empties
                            // Comando even when other axes matched.
                            if (ip_ConvRigaASCII_NUM(out value, Comando, "C-") != -1)
                                Err &= beldenoISOClass.SetACalibration(beldenoISOClass.h_exp, beldenoISOClass.ASSEC, true);
                        }

                        // Example: "G51 X- Z-" on head 0 without fSistemaHiwin gives "G51XZ", with
                        // the letters joined without spaces.
                        if (Err)
                            Comando = tmp;
                        else
                            Comando = "";
                        break;
                    // G52 G54 allineati alle 0 macchina
                    case 52:
                        // G52 is rewritten as G56 with every given coordinate negated and
                        // formatted with fDEC. Example: "G52 X10 Y-2.5" gives X-10 and Y2.5.
                        // Unlike G50 and G54, a word counts here only when its call returns
                        // exactly 1.
                        if (Comando.Contains("G52"))
                        {
                            string stmp;
                            tmp = "G56";
                            float f;
                            bool ok = false;

                            if (ip_ConvRigaASCII_NUM(out f, Comando, "X") == 1)
                            {
                                stmp = " X" + (-f).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                tmp += stmp;
                                ok = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out f, Comando, "Y") == 1)
                            {
                                stmp = " Y" + (-f).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                tmp += stmp;
                                ok = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out f, Comando, "Z") == 1)
                            {
                                stmp = "";
                                // Z goes out as Z on head 0 or W on head 1. For any other head,
                                // stmp stays empty but ok is still set.
                                if (beldenoISOClass.fTesta == 0)
                                    stmp = " Z" + (-f).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                else if (beldenoISOClass.fTesta == 1)
                                    stmp = " W" + (-f).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                tmp += stmp;
                                ok = true;
                            }
                            if (ip_ConvRigaASCII_NUM(out f, Comando, "W") == 1)
                            {
                                stmp = " W" + (-f).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                tmp += stmp;
                                ok = true;
                            }
                            if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                if (ip_ConvRigaASCII_NUM(out f, Comando, "C") == 1)
                                {
                                    stmp = " C" + (-f).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    tmp += stmp;
                                    ok = true;
                                }
                                if (ip_ConvRigaASCII_NUM(out f, Comando, "U") == 1)
                                {
                                    stmp = " U" + (-f).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    tmp += stmp;
                                    ok = true;
                                }
                                if (ip_ConvRigaASCII_NUM(out f, Comando, "V") == 1)
                                {
                                    stmp = "";
                                    // Program V stays V on head 0 and maps to U on head 1, as in
                                    // the G50 and G54 mappings.
                                    if (beldenoISOClass.fTesta == 0)
                                        stmp = " V" + (-f).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    else if (beldenoISOClass.fTesta == 1)
                                        stmp = " U" + (-f).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    tmp += stmp;
                                    ok = true;
                                }
                            }
                            // When no coordinate is found, Comando keeps the original G52 text and
                            // Err becomes false.
                            if (ok)
                                Comando = tmp;
                            else
                                Err = false;
                            break;
                        }
                        break;
                    case 54:
                        // G54 is sent as "G52" followed by the letters of the axes present, with
                        // the same head mapping as G50. Unlike G50, C, U and V here depend only on
                        // the board type, not on fSistema or fFresa.
                        if (Comando.Contains("G54"))
                        {
                            string stmp = "G52";
                            float f;
                            if (ip_ConvRigaASCII_NUM(out f, Comando, "X") != -1)
                            {
                                stmp += " X";
                            }
                            if (ip_ConvRigaASCII_NUM(out f, Comando, "Y") != -1)
                            {
                                stmp += " Y";
                            }
                            if (ip_ConvRigaASCII_NUM(out f, Comando, "Z") != -1)
                            {
                                if (beldenoISOClass.fTesta == 0)
                                    stmp += " Z";
                                else if (beldenoISOClass.fTesta == 1)
                                    stmp += " W";
                            }
                            if (ip_ConvRigaASCII_NUM(out f, Comando, "W") != -1)
                            {
                                stmp += " W";
                            }
                            if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                if (ip_ConvRigaASCII_NUM(out f, Comando, "C") != -1)
                                {
                                    stmp += " C";
                                }
                                if (ip_ConvRigaASCII_NUM(out f, Comando, "U") != -1)
                                {
                                    stmp += " U";
                                }
                                if (ip_ConvRigaASCII_NUM(out f, Comando, "V") != -1)
                                {
                                    if (beldenoISOClass.fTesta == 0)
                                        stmp += " V";
                                    else if (beldenoISOClass.fTesta == 1)
                                        stmp += " U";
                                }
                            }
                            Comando = stmp;
                            break;
                        }
                        break;
                    case 67:
                        // G67 and G68 take an output number P and send it plus one as F. Example:
                        // "G67 P3" becomes "G67 F4".
                        if (ip_ConvRigaASCII_NUM(out value, Comando, "P") == 1)
                        {
                            if (beldenoISOClass.GetWork(beldenoISOClass.h1))
                                Comando = "G67" + " F" + ((int)(value + 1)).ToString();
                            else
                            {
                                // When GetWork returns false, the output is set here with
                                // SetOutput instead: false for G67, true for G68. The line then
                                // returns false with Comando unchanged.
                                beldenoISOClass.SetOutput(beldenoISOClass.h1, (ushort)value, false);
                                Err = false;
                            }
                            break;
                        }
                        break;
                    case 68:
                        if (ip_ConvRigaASCII_NUM(out value, Comando, "P") == 1)
                        {
                            if (beldenoISOClass.GetWork(beldenoISOClass.h1))
                                Comando = "G68" + " F" + ((int)(value + 1)).ToString();
                            else
                            {
                                beldenoISOClass.SetOutput(beldenoISOClass.h1, (ushort)value, true);
                                Err = false;
                            }
                            break;
                        }
                        break;
                    case 267:
                        // G267 and G268 need both P and L, and without either the line keeps its
                        // text with Err true. Below level 3, the timed switch becomes a plain G67
                        // or G68 plus a queued G04. From level 3 up, it is sent as one command
                        // with L in milliseconds.
                        if (ip_ConvRigaASCII_NUM(out value, Comando, "P") == 1)
                        {
                            if (ip_ConvRigaASCII_NUM(out delta, Comando, "L") == 1)
                            {
                                if (beldenoISOClass.Livello < 3)
                                {
                                    // Example: "G267 P3 L0.5" gives "G67 F4" then "G04F500" below
                                    // level 3, or "G267 F4 L500" otherwise.
                                    Comando = "G67" + " F" + ((int)(value + 1)).ToString();
                                    mCommand[0] = "G04" + "F" + ((int)(delta * 1000)).ToString().Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    multicommand = 1;
                                }
                                else
                                {
                                    Comando = "G267" + " F" + ((int)(value + 1)).ToString() + " L" + ((int)(delta * 1000)).ToString().Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                }
                            }
                            break;
                        }
                        break;
                    case 268:
                        if (ip_ConvRigaASCII_NUM(out value, Comando, "P") == 1)
                        {
                            if (ip_ConvRigaASCII_NUM(out delta, Comando, "L") == 1)
                            {
                                if (beldenoISOClass.Livello < 3)
                                {
                                    Comando = "G68" + " F" + ((int)(value + 1)).ToString();
                                    mCommand[0] = "G04" + "F" + ((int)(delta * 1000)).ToString().Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    multicommand = 1;
                                }
                                else
                                {
                                    Comando = "G268" + " F" + ((int)(value + 1)).ToString() + " L" + ((int)(delta * 1000)).ToString().Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                }
                            }
                            break;
                        }
                        break;
                    case 93:
                        // G93 and G94 toggle fTangenzialitaOn and send M12 or M13 only when the
                        // flag actually changes. A repeated G93 or G94 is dropped with false and
                        // "$".
                        if (!beldenoISOClass.fTangenzialitaOn)
                        {
                            Comando = "M12";
                            beldenoISOClass.fTangenzialitaOn = true;
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            Err = false;
                        }
                        break;
                    case 94:
                        if (beldenoISOClass.fTangenzialitaOn)
                        {
                            Comando = "M13";
                            beldenoISOClass.fTangenzialitaOn = false;
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            Err = false;
                        }
                        break;
                    #region FRESA

                    // 500 partenza raff + analog
                    case 500:
                        if (Comando.Contains("G500"))
                        {
                            // G500 sends G602 with V on head 0 or U on head 1, and only when
                            // fFresa is set. Otherwise the line is dropped with false. For any
                            // other head, the bare "G602" is sent.
                            if (beldenoISOClass.fFresa)
                            {
                                string stmp = "G602";
                                if (beldenoISOClass.fTesta == 0)
                                    stmp += " V";
                                else if (beldenoISOClass.fTesta == 1)
                                    stmp += " U";
                                Comando = stmp;
                            }
                            else
                            {
                                Comando = "";
                                Risposta = "$";
                                Err = false;
                            }
                        }
                        break;
                    // 501 con Qta tastatura e aria + Tmax 
                    case 501:
                        if (Comando.Contains("G501"))
                        {
                            // G501 starts like G500 and then appends L, K, F and T fields. Without
                            // fFresa, the line is dropped with false.
                            if (beldenoISOClass.fFresa)
                            {
                                string stmp = "G602";
                                if (beldenoISOClass.fTesta == 0)
                                    stmp += " V";
                                else if (beldenoISOClass.fTesta == 1)
                                    stmp += " U";
                                float b;
                                float t;
                                string m;
                                // L and K are written through out straight into the static QtaAria
                                // and QtaLavoro, so they change for later lines such as M53. Each
                                // is sent added to QtaTastatura. Example: with QtaTastatura 2, L1
                                // and K3 go out as L3 and K5 in the fDEC format.
                                if (ip_ConvRigaASCII_NUM(out beldenoISOClass.QtaAria, Comando, "L") == 1)
                                {
                                    m = " L" + (beldenoISOClass.QtaTastatura + beldenoISOClass.QtaAria).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    stmp += m;
                                }
                                if (ip_ConvRigaASCII_NUM(out beldenoISOClass.QtaLavoro, Comando, "K") == 1)
                                {
                                    m = " K" + (beldenoISOClass.QtaTastatura + beldenoISOClass.QtaLavoro).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    stmp += m;
                                }
                                if (ip_ConvRigaASCII_NUM(out b, Comando, "F") == 1)
                                {
                                    // F is divided by 1000, so F500 goes out as 0.5 in the fDEC
                                    // format.
                                    m = " F" + (b / 1000).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    stmp += m;
                                }
                                if (ip_ConvRigaASCII_NUM(out t, Comando, "T") == 1)
                                {
                                    m = " T" + t.ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    stmp += m;
                                }
                                else
                                {
                                    // Without a T word, TempoAttesaFresa is sent, rounded to a
                                    // whole number.
                                    m = " T" + (beldenoISOClass.TempoAttesaFresa).ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    stmp += m;
                                }
                                Comando = stmp;
                            }
                            else
                            {
                                Comando = "";
                                Risposta = "$";
                                Err = false;
                            }
                        }
                        break;
                    // 502 solo raff 
                    case 502:
                        if (Comando.Contains("G502"))
                        {
                            // G502 needs level 20 or more and sends a bare G603. Otherwise it is
                            // dropped with false.
                            if (beldenoISOClass.Livello > 19)
                            {
                                string stmp = "G603";
                                Comando = stmp;
                            }
                            else
                            {
                                Comando = "";
                                Risposta = "$";
                                Err = false;
                            }
                        }
                        break;
                    // 503
                    case 503:
                        if (Comando.Contains("G503"))
                        {
                            // G503 needs fCoil and level 20 or more, and otherwise is dropped with
                            // false. L and K are multiplied by 1000, F is passed as read, and P
                            // becomes whole thousandths. Example: L0.2, K0.05 and P1.5 give L200,
                            // K50 and P1500.
                            if (beldenoISOClass.fCoil && beldenoISOClass.Livello > 19)
                            {
                                string stmp = "G603";
                                stmp += " V";
                                float b;
                                float l;
                                float k;
                                string m;
                                if (ip_ConvRigaASCII_NUM(out l, Comando, "L") == 1)
                                {
                                    m = " L" + (l * 1000).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    stmp += m;
                                }
                                if (ip_ConvRigaASCII_NUM(out k, Comando, "K") == 1)
                                {
                                    m = " K" + (k * 1000).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    stmp += m;
                                }
                                if (ip_ConvRigaASCII_NUM(out b, Comando, "F") == 1)
                                {
                                    m = " F" + (b).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    stmp += m;
                                }
                                if (ip_ConvRigaASCII_NUM(out b, Comando, "P") == 1)
                                {
                                    m = " P" + (b * 1000).ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                    stmp += m;
                                }
                                Comando = stmp;
                            }
                            else
                            {
                                Comando = "";
                                Risposta = "$";
                                Err = false;
                            }
                        }
                        break;
                    #endregion
                    // G800 X.. Y.. R.. F.. per cerchio con accelerazione
                    case 800:
                        // G800 turns a circle of radius R around X, Y into a sequence. The
                        // sequence is M12 in Comando, then M11 and M18, a rapid to the point R to
                        // the right of the centre, and three G2 arcs. The arcs go to the top
                        // point, back to the start with a negative R, and on to the bottom point
                        // with a negative R. A rapid to the centre, M13 and M15 end it. Nine lines
                        // are queued, so mCommand needs at least nine slots.
                        if (Comando.Contains("G800"))
                        {
                            float X;
                            if (ip_ConvRigaASCII_NUM(out X, Comando, "X") != 1)
                            {
                                Comando = "";
                                Risposta = "$";
                                Err = false;
                            }
                            float Y;
                            if (ip_ConvRigaASCII_NUM(out Y, Comando, "Y") != 1)
                            {
                                Comando = "";
                                Risposta = "$";
                                Err = false;
                            }
                            float R;
                            if (ip_ConvRigaASCII_NUM(out R, Comando, "R") != 1)
                            {
                                Comando = "";
                                Risposta = "$";
                                Err = false;
                            }
                            float F;
                            if (ip_ConvRigaASCII_NUM(out F, Comando, "F") != 1)
                            {
                                Comando = "";
                                Risposta = "$";
                                Err = false;
                            }
                            Comando = "M12";
                            int m = 0;
                            mCommand[m++] = "M11";
                            mCommand[m++] = "M18";
                            // Example: X10 Y20 R5 starts at 15, 20 and reaches the top at 10, 25.
                            // The bottom is near 10, 15, and Xb is not rounded there.
                            double Xa = X + R * Math.Cos(0);
                            double Ya = Y + R * Math.Sin(0);
                            mCommand[m++] = "G0 X" + Xa.ToString() + " Y" + Ya.ToString();
                            double Xb = X + R * Math.Cos(Math.PI / 2);
                            double Yb = Y + R * Math.Sin(Math.PI / 2);
                            // F is divided by 1000 and printed with three decimals, so F3000 gives
                            // F3.000. Coordinates use plain ToString with no separator swap.
                            mCommand[m++] = "G2 X" + Xb.ToString() + " Y" + Yb.ToString() + " R" + R.ToString() + " F" + (F / 1000).ToString("0.000");
                            mCommand[m++] = "G2 X" + Xa.ToString() + " Y" + Ya.ToString() + " R-" + R.ToString() + " F" + (F / 1000).ToString("0.000");
                            Xb = X + R * Math.Cos(3 * Math.PI / 2);
                            Yb = Y + R * Math.Sin(3 * Math.PI / 2);
                            mCommand[m++] = "G2 X" + Xb.ToString() + " Y" + Yb.ToString() + " R-" + R.ToString() + " F" + (F / 1000).ToString("0.000");
                            mCommand[m++] = "G0 X" + X.ToString() + " Y" + Y.ToString();
                            mCommand[m++] = "M13";
                            mCommand[m++] = "M15";
                            multicommand = m;
                        }
                        break;
                    // Any other G number returns true with an empty Comando and "$".
                    default:
                        Comando = "";
                        Risposta = "$";
                        Err = true;
                        break;
                }
            }
            else if (ip_ConvRigaASCII_NUM(out value, Comando, "S") == 1)
            {
                // S maps spindle speed linearly between GiriMinFresa and GiriMaxFresa into speedM.
                // The range is 0 to 100 on the old T1100_6_EXT_IP sub-board, and 0 to
                // PointMaxFresa, capped at 5000, on the others. Nothing is sent, and the M3 case
                // below reads speedM.
                if (beldenoISOClass._subBoard == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    // Example: with limits 1000 and 11000, S6000 gives (5000 * 100) / 10000 = 50
                    // on the old sub-board. With PointMaxFresa 4000, the same S6000 gives 2000.
                    float f = (value - beldenoISOClass.GiriMinFresa) * 100 / (beldenoISOClass.GiriMaxFresa - beldenoISOClass.GiriMinFresa);
                    if (f > 100)
                        f = 100;
                    if (f < 0)
                        f = 0;
                    beldenoISOClass.speedM = (int)(f);
                }
                else
                {
                    float f = (value - beldenoISOClass.GiriMinFresa) * beldenoISOClass.PointMaxFresa / (beldenoISOClass.GiriMaxFresa - beldenoISOClass.GiriMinFresa);
                    if (f > 5000)
                        f = 5000;
                    if (f < 0)
                        f = 0;
                    beldenoISOClass.speedM = (int)(f);
                }
            }
            else if (ip_ConvRigaASCII_NUM(out value, Comando, "M") == 1)
            {
                // Err starts true, so M10, M11, M17, M18 and the other cases that leave Comando
                // alone pass the line through as written.
                Err = true;
                switch ((int)value)
                {
                    // non diamo niente
                    case 10:
                    case 11:
                    case 17:
                    case 18:
                        break;
                    case 12:
                        // M12 is sent as M15.
                        Comando = "M15";
                        break;
                    case 13:
                        #region FRESA
                        // M13 and M14 switch the output number returned by Output2Output(14), with
                        // G68 and G67 respectively. If that number is not positive, the line is
                        // emptied but Err stays true.
                        if (beldenoISOClass.Output2Output(14) > 0)
                            Comando = "G68" + " F" + beldenoISOClass.Output2Output(14).ToString();
                        else
                            Comando = "";
                        #endregion
                        break;
                    // diamo acq
                    case 14:
                        #region FRESA
                        if (beldenoISOClass.Output2Output(14) > 0)
                            Comando = "G67" + " F" + beldenoISOClass.Output2Output(14).ToString();
                        else
                            Comando = "";
                        #endregion
                        break;
                    case 38:
                        // M38 selects head 0 and M39 head 1. When that head is already active,
                        // Comando is cleared and nothing is queued.
                        Comando = "";
                        if (beldenoISOClass.fTesta != 0)
                        {
                            beldenoISOClass.fTesta = 0;
                            if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                            {
                                // A T1110 board gets G103 with the new head axis, then G100
                                // between two G04F10 dwells. The G100 list puts the active head's
                                // axis before the other one.
                                Comando = "G103Z";
                                mCommand[0] = "G04F10";
                                mCommand[1] = "G100XYZW";
                                mCommand[2] = "G04F10";
                                multicommand = 3;
                            }
                            else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                // A T1100_6_EXT_IP board gets the M code itself plus the same
                                // dwell pattern. The G100 axis list grows with the sub-board: XYZW
                                // on EI0400, XYZWVUAB on EI0800, XYZWVU otherwise.
                                Comando = "M38";
                                mCommand[0] = "G04F10";
                                if (beldenoISOClass._subBoard == beldenoISOClass.TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                    mCommand[1] = "G100XYZWVUAB";
                                else if (beldenoISOClass._subBoard == beldenoISOClass.TBoardType.BOARDTYPE_EI0400_EXT_IP)
                                    mCommand[1] = "G100XYZW";
                                else
                                    mCommand[1] = "G100XYZWVU";
                                mCommand[2] = "G04F10";
                                
                                // From level 8 up, two G701 lines send KpxLama and KpyLama, or Kpx
                                // and Kpy when those are 0. multicommand then counts five entries.
                                if (beldenoISOClass.Livello < 8)
                                {
                                    multicommand = 3;
                                }
                                else
                                {
                                    mCommand[3] = "G701X" + (beldenoISOClass.KpxLama == 0 ? beldenoISOClass.Kpx : beldenoISOClass.KpxLama).ToString();
                                    mCommand[4] = "G701Y" + (beldenoISOClass.KpyLama == 0 ? beldenoISOClass.Kpy : beldenoISOClass.KpyLama).ToString();
                                    multicommand = 5;
                                }
                            }
                        }

                        break;
                    case 39:
                        Comando = "";
                        if (beldenoISOClass.fTesta != 1)
                        {
                            beldenoISOClass.fTesta = 1;
                            if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1110)
                            {
                                Comando = "G103W";
                                mCommand[0] = "G04F10";
                                mCommand[1] = "G100XYWZ";
                                mCommand[2] = "G04F10";
                                multicommand = 3;
                            }
                            else if (beldenoISOClass.board == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP)
                            {
                                Comando = "M39";
                                mCommand[0] = "G04F10";
                                if (beldenoISOClass._subBoard == beldenoISOClass.TBoardType.BOARDTYPE_EI0800_EXT_IP)
                                    mCommand[1] = "G100XYWZVUAB";
                                else if (beldenoISOClass._subBoard == beldenoISOClass.TBoardType.BOARDTYPE_EI0400_EXT_IP)
                                    mCommand[1] = "G100XYWZ";
                                else
                                    mCommand[1] = "G100XYWZVU";
                                mCommand[2] = "G04F10";
                                
                                if (beldenoISOClass.Livello < 8)
                                {
                                    multicommand = 3;
                                }
                                else
                                {
                                    // On head 1, the Fresa gains take their place when fFresa is
                                    // set and input 34, as mapped by Input2Input, reads false.
                                    if (beldenoISOClass.fFresa && !beldenoISOClass.ReadInput(beldenoISOClass.Input2Input(34)))
                                    {
                                        mCommand[3] = "G701X" + (beldenoISOClass.KpxFresa == 0 ? beldenoISOClass.Kpx : beldenoISOClass.KpxFresa).ToString();
                                        mCommand[4] = "G701Y" + (beldenoISOClass.KpyFresa == 0 ? beldenoISOClass.Kpy : beldenoISOClass.KpyFresa).ToString();
                                    }
                                    else
                                    {
                                        mCommand[3] = "G701X" + (beldenoISOClass.KpxLama == 0 ? beldenoISOClass.Kpx : beldenoISOClass.KpxLama).ToString();
                                        mCommand[4] = "G701Y" + (beldenoISOClass.KpyLama == 0 ? beldenoISOClass.Kpy : beldenoISOClass.KpyLama).ToString();
                                    }
                                    multicommand = 5;
                                }
                            }
                        }

                        break;
                    case 40:
                        // M40 becomes M17 followed by M42.
                        Comando = "M17";
                        mCommand[0] = "M42";
                        multicommand = 1;
                        break;
                    case 42:
                    case 43:
                        // M42 and M43 pass through from level 1 up. Below that they are emptied
                        // with Err still true.
                        if (beldenoISOClass.Livello < 1) Comando = "";
                        break;
                    case 44:
                        // M44 sets both speed-mode flags first. Even when CheckIsFresa returns
                        // true and the line is dropped with false, the flags stay set.
                        beldenoISOClass.fSpeedMode = true;
                        beldenoISOClass.changeKvel = true;
                        if (!beldenoISOClass.CheckIsFresa())
                        {
                            Comando = "G630F" + beldenoISOClass.KVelG2G3.ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            Err = false;
                        }
                        break;
                    case 45:
                        // M45 clears both flags and restores KVelG2G3Norm, followed by a newline.
                        beldenoISOClass.fSpeedMode = false;
                        beldenoISOClass.changeKvel = false;
                        Comando = "G630F" + beldenoISOClass.KVelG2G3Norm.ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                        break;
                    case 50:
                        // M50 runs only when inTastatura is 0. It moves the head's axis, V on head
                        // 0 or U on head 1, to -1.5, then queues G101 on that axis and a return to
                        // 0. Setting inTastatura to 100 drops any further M50 while that field
                        // stays non-zero.
                        if (beldenoISOClass.inTastatura == 0)
                        {
                            beldenoISOClass.qualeM = 150;
                            if (beldenoISOClass.fTesta == 0)
                            {
                                Comando = "G0V-1.5";
                                mCommand[0] = "G101VF0L0";
                                mCommand[1] = "G0V0";
                                multicommand = 2;
                            }
                            else if (beldenoISOClass.fTesta == 1)
                            {
                                Comando = "G0U-1.5";
                                mCommand[0] = "G101UF0L0";
                                mCommand[1] = "G0U0";
                                multicommand = 2;
                            }
                            else
                                Comando = "";
                            Risposta = "$";
                            Err = true;
                            beldenoISOClass.inTastatura = 100;

                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            Err = false;
                        }
                        break;
                    case 53:
                        // M53 moves the active head's axis to QtaTastatura plus QtaAria, which a
                        // G501 L word may have changed. For any other head, the M53 text passes
                        // through.
                        if (beldenoISOClass.fTesta == 0)
                        {
                            Comando = "G0V" + (beldenoISOClass.QtaTastatura + beldenoISOClass.QtaAria).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        }
                        if (beldenoISOClass.fTesta == 1)
                        {
                            Comando = "G0U" + (beldenoISOClass.QtaTastatura + beldenoISOClass.QtaAria).ToString(beldenoISOClass.fDEC).Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        }
                        Risposta = "$";
                        Err = true;
                        break;
                    case 54:
                        // M54 and M55 are emptied below level 5, with Err still true.
                        if (beldenoISOClass.Livello < 5) Comando = "";
                        break;
                    case 55:
                        if (beldenoISOClass.Livello < 5) Comando = "";
                        break;
                    case 56:
                        // M56 sets fSpeedModeAP and sends the M56 gain, then queues the M56 zero
                        // speed, ZeroVelM56 times 1000. M57 clears the flag and restores the
                        // normal values in the opposite order. When CheckIsFresa returns true, M56
                        // keeps the flag set but drops the line.
                        beldenoISOClass.fSpeedModeAP = true;
                        if (!beldenoISOClass.CheckIsFresa())
                        {
                            Comando = "G630F" + beldenoISOClass.KVelG2G3M56.ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                            mCommand[0] = "G615 F" + (beldenoISOClass.ZeroVelM56 * 1000).ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                            multicommand = 1;
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            Err = false;
                        }
                        break;
                    case 57:
                        beldenoISOClass.fSpeedModeAP = false;
                        Comando = "G615 F" + (beldenoISOClass.ZeroVelNorm * 1000).ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                        mCommand[0] = "G630F" + beldenoISOClass.KVelG2G3Norm.ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                        multicommand = 1;
                        break;
                    case 58:
                        #region FRESA
                        // sort e pompa sono uscite non dipendenti dall'asse

                        if (beldenoISOClass.fFresa)
                        {
                            // With fFresa, output 32 is switched with G67, and output 46 as well
                            // when f2ndPompa is 1. Without fFresa, output 32 gets G68, a G04 F100
                            // dwell and then G67.
                            if (beldenoISOClass.f2ndPompa == 1)
                            {
                                Comando = "G67" + " F" + beldenoISOClass.Output2Output(32).ToString();

                                mCommand[0] = "G67" + " F" + beldenoISOClass.Output2Output(46).ToString();
                                multicommand = 1;
                            }
                            else
                            {
                                Comando = "G67" + " F" + beldenoISOClass.Output2Output(32).ToString();
                                // multicommand is set to 0 so that only the single G67 goes out
                                // from this branch.
                                multicommand = 0; ;
                            }
                        }
                        else
                        {
                            Comando = "G68" + " F" + beldenoISOClass.Output2Output(32).ToString();
                            mCommand[0] = "G04 F100";
                            mCommand[1] = "G67" + " F" + beldenoISOClass.Output2Output(32).ToString();
                            multicommand = 2;
                        }
                        #endregion
                        break;
                    case 60:
                    case 61:
                        // M60 and M61 are dropped with false below level 19, and pass through
                        // otherwise.
                        if (beldenoISOClass.Livello < 19)
                        {
                            Comando = "";
                            Risposta = "$";
                            Err = false;
                        }
                        break;
                    // macro
                    case 70:
                        // M70 is emptied below level 20, with Err still true. From level 20 up, it
                        // records qualeM = 70 and passes through.
                        if (beldenoISOClass.Livello < 20)
                            Comando = "";
                        else
                        {
                            beldenoISOClass.qualeM = 70;
                        }
                        break;
                    // M3 and M5 act only with fFresa. Without it, they are dropped with false and
                    // "$".
                    case 3:
                        #region FRESA
                        // analog e attesa completo movimento
                        if (beldenoISOClass.fFresa)
                        {
                            // M3 converts speedM for G69 on analog NumAnalog. The divisor is 10 on
                            // the old sub-board and 1000 on EI0400 and EI0800, with three decimals
                            // in both cases. Example: speedM 50 gives L5.000, and speedM 2000
                            // gives L2.000.
                            if (beldenoISOClass._subBoard == beldenoISOClass.TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                            {
                                if (beldenoISOClass.speedM > 0)
                                    Comando = "G69F" + beldenoISOClass.NumAnalog.ToString() + "L"
                                        + ((float)(beldenoISOClass.speedM) / 10d).ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                else
                                    Comando = "G69F" + beldenoISOClass.NumAnalog.ToString() + "L0";
                            }
                            // On a sub-board matching neither test, Comando keeps the M3 text
                            // while the five extra commands are still queued.
                            if (beldenoISOClass._subBoard == beldenoISOClass.TBoardType.BOARDTYPE_EI0400_EXT_IP || beldenoISOClass._subBoard == beldenoISOClass.TBoardType.BOARDTYPE_EI0800_EXT_IP)
                            {
                                if (beldenoISOClass.speedM > 0)
                                    Comando = "G69F" + beldenoISOClass.NumAnalog.ToString() + "L"
                                        + ((float)(beldenoISOClass.speedM) / 1000d).ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                else
                                    Comando = "G69F" + beldenoISOClass.NumAnalog.ToString() + "L0";
                            }

                            // After the analog, outputs 36, 35 and 33 are switched with G68, a
                            // G168 goes to B_TIME_COOL_SP_OFF, and G66 waits on input 26 with
                            // L5000.
                            mCommand[0] = "G68" + "F" + beldenoISOClass.Output2Output(36).ToString();
                            mCommand[1] = "G68" + "F" + beldenoISOClass.Output2Output(35).ToString();
                            mCommand[2] = "G68" + "F" + beldenoISOClass.Output2Output(33).ToString();
                            mCommand[3] = "G168" + "F" + beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_TIME_COOL_SP_OFF).ToString();
                            mCommand[4] = "G66" + "F" + beldenoISOClass.Input2Input(26).ToString() +  "L5000";

                            multicommand = 5;
                            Risposta = "$";
                            Err = true;
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            Err = false;
                        }
                        #endregion
                        break;
                    case 5:
                        #region FRESA
                        if (beldenoISOClass.fFresa)
                        {
                            // M5 zeroes the analog and switches outputs 33 and 36 with G67. It
                            // then writes TempoRaffreddamentoOFF into M_TIME_SPINDLE with the
                            // B_TIME_COOL_SP_ON bit, and dwells for TempoFresaOff.
                            Comando = "G69F" + beldenoISOClass.NumAnalog.ToString() + "L0";
                            mCommand[0] = "G67F" + beldenoISOClass.Output2Output(33).ToString();
                            mCommand[1] = "G67F" + beldenoISOClass.Output2Output(36).ToString();
                            mCommand[2] = "G503" + "F" + beldenoISOClass.Mem2Mem(beldenoISOClass.plcMem.M_TIME_SPINDLE).ToString() + "L" + beldenoISOClass.TempoRaffreddamentoOFF.ToString() + "K" + beldenoISOClass.Bit2Bit(beldenoISOClass.plcBit.B_TIME_COOL_SP_ON).ToString();
                            mCommand[3] = "G04F" + beldenoISOClass.TempoFresaOff.ToString();
                            multicommand = 4;
                            Risposta = "$";
                            Err = true;
                        }
                        else
                        {
                            Comando = "";
                            Risposta = "$";
                            Err = false;
                        }
                        #endregion
                        break;
                    // Any other M number is dropped with false and "$".
                    default:
                        Comando = "";
                        Risposta = "$";
                        Err = false;
                        break;
                }
            }
            else if (ip_ConvRigaASCII_NUM(out value, Comando, "@") == 1)
            {

                // @ lines set runtime parameters. Numbers other than 57, 94, 95, 201 and 202 are
                // dropped with false.
                switch ((int)value)
                {
                    case 57:

                        // @57 returns false with "$" when the line has no X word or X is not
                        // positive.
                        Err = false;
                        if (ip_ConvRigaASCII_NUM(out value, Comando, "X") == 1)
                        {
                            // X is stored in lastAcc, and a positive value becomes 1000 times
                            // either CoeffAccM56 or m_dRapp, over 60 times X. CoeffAccM56 is used
                            // when canSpeedMode returns true. Example: m_dRapp 3 and X2 give 3000
                            // / 120 = 25.
                            lastAcc[(int)ASSEX] = value;
                            if (lastAcc[(int)ASSEX] > 0)
                            {
                                if (beldenoISOClass.canSpeedMode())
                                    value = (1000 * beldenoISOClass.CoeffAccM56) / (60 * lastAcc[(int)ASSEX]);
                                else
                                    value = (1000 * (float)beldenoISOClass.m_dRapp) / (60 * lastAcc[(int)ASSEX]);
                                // The same value goes to BIARC_SetAccel for 0 and 1, and for 2
                                // scaled by m_mulBiarcAccZ when that is positive. With the example
                                // value, the board receives "G600 X25.000 Y25.000".
                                InterIso.BIARC_SetAccel(value, 0, beldenoISOClass.m_divBiarcAcc);
                                InterIso.BIARC_SetAccel(value, 1, beldenoISOClass.m_divBiarcAcc);
                                if (beldenoISOClass.m_mulBiarcAccZ > 0)
                                    InterIso.BIARC_SetAccel(value * beldenoISOClass.m_mulBiarcAccZ, 2);
                                Comando = "G600" + " X" + value.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + " Y" + value.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + Environment.NewLine;
                                Err = true;
                                // lastAccSet keeps the converted value, not the raw X from the
                                // line.
                                beldenoISOClass.lastAccSet = value;
                            }
                        }
                        Risposta = "$";
                        break;

                    case 94:
                        // Range : min,%
                        float tmpValuePercent;
                        int tmpValuePercentHex;

                        // The array made here is replaced by Split's result, so the field count
                        // depends only on the commas in the line.
                        string[] tmpValue94 = new String[5];
                        // These lines are comma separated. A missing field 1 defaults to 30.
                        tmpValue94 = Comando.Split(',');

                        // The separator is swapped from nDecIn to nDecOut before parsing, the
                        // reverse of the swap applied to outgoing numbers in this method.
                        if (tmpValue94.Length < 2 || !float.TryParse(tmpValue94[1].Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut), out tmpValuePercent))
                            tmpValuePercent = 30f;

                        tmpValuePercentHex = beldenoISOClass.FloatToLong(beldenoISOClass.h1, tmpValuePercent);
                        tmpValuePercentHex = beldenoISOClass.ReverseBytes(tmpValuePercentHex);
                        Risposta = "$";
                        // Values above 20 keep the normal G1 threshold and become the angle.
                        // Values above 8 up to 20 use the Box threshold. Anything 8 or lower falls
                        // back to the normal threshold with angle 30. Example: 15 selects
                        // m_dSogliaG1Box with angle 15.
                        if (tmpValuePercent > 20)
                        {
                            beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Norm;
                            beldenoISOClass.m_Angolo = tmpValuePercent;
                        }
                        else
                        if (tmpValuePercent > 8)
                        {
                            beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Box;
                            beldenoISOClass.m_Angolo = tmpValuePercent;
                        }
                        else
                        {
                            beldenoISOClass.m_dSogliaG1 = beldenoISOClass.m_dSogliaG1Norm;
                            beldenoISOClass.m_Angolo = 30;
                        }

                        // A command is sent only while inISO is set. Otherwise Err stays false.
                        // Example: 15 gives "G610F15000", and even a value of 8 or less is sent as
                        // read, not as 30.
                        if (beldenoISOClass.inISO)
                        {
                            Risposta = "$";
                            Comando = "G610F" + (tmpValuePercent * 1000f).ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                            Err = true;
                        }
                        break;

                    case 95:
                        // Range : max angle
                        Err = false;
                        // @95 passes field 1 to BIARC_SetAngle only when it exceeds m_AngoloMin. A
                        // missing or unparsable field becomes 0. Nothing is sent, and Err stays
                        // false.
                        float tmpValueAlpha;

                        string[] tmpValue95 = new String[5];
                        tmpValue95 = Comando.Split(',');


                        if (tmpValue95.Length < 2 || !float.TryParse(tmpValue95[1].Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut), out tmpValueAlpha))
                            tmpValueAlpha = 0f;
                        Risposta = "$";
                        if(tmpValueAlpha > beldenoISOClass.m_AngoloMin)
                            InterIso.BIARC_SetAngle(tmpValueAlpha);
                        break;
                    case 201:
                        // offset taglio + laser con conferma di corrispondenza
                        string[] tmpValue201 = new String[5];
                        // Split returns at least one field, so the length checks below only guard
                        // fields 1 and 2.
                        tmpValue201 = Comando.Split(',');

                        // Fields 1 and 2 are stored as OffsetT and OffsetL, with 0 when missing
                        // or unparsable. Only OffsetL is sent, and only above level 17 and below the
                        // dynamic limit in magnitude.
                        if (tmpValue201.Length < 2 || !float.TryParse(tmpValue201[1].Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut), out beldenoISOClass.OffsetT))
                            beldenoISOClass.OffsetT = 0f;
                        if (tmpValue201.Length < 3 || !float.TryParse(tmpValue201[2].Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut), out beldenoISOClass.OffsetL))
                            beldenoISOClass.OffsetL = 0f;
                        
                        if (beldenoISOClass.inISO)
                        {
                            Risposta = "$";
                            if (beldenoISOClass.Livello > 17 && Math.Abs(beldenoISOClass.OffsetL) < Math.Abs(beldenoISOClass.fLimiteOffsetLdinamico))
                            {
                                // Example: an OffsetL of 0.5 within the limit gives "G650L0.500".
                                // Outside inISO, or when the conditions fail, Err stays false.
                                Comando = "G650L" + beldenoISOClass.OffsetL.ToString("0.000").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn);
                                Err = true;
                            }
                        }
                        else
                            Risposta = "$";
                        break;
                    case 202:
                        // Speed rotation Axis Z or W

                        string[] tmpValue202 = new String[5];
                        tmpValue202 = Comando.Split(',');

                        // Field 1 is stored in the shared lastVelRot, or 0 when missing or
                        // unparsable.
                        if (tmpValue202.Length < 2 || !double.TryParse(tmpValue202[1].Replace(beldenoISOClass.nDecIn, beldenoISOClass.nDecOut), out lastVelRot))
                            lastVelRot = 0d;

                        if (beldenoISOClass.inISO)
                        {
                            // se siamo in speed mode non influenza niente
                            if (beldenoISOClass.canSpeedMode())
                            {
                                // While canSpeedMode returns true, the line is swallowed with an
                                // empty Comando and Err stays false.
                                Risposta = "$";
                                Comando = "";
                            }
                            else if (lastVelRot > 0)
                            {
                                // The speed is multiplied by 1000 and doubled, and lastVelRot
                                // keeps the scaled value. Example: 0.5 becomes 1000 and is sent as
                                // "G620F1000" with L the active head, then "G04F10" is queued.
                                lastVelRot = lastVelRot * 1000d * 2;

                                Risposta = "$";
                                Comando = "G620" + "F" + lastVelRot.ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "L" + beldenoISOClass.fTesta.ToString("0");
                                mCommand[0] = "G04" + "F" + 10;
                                multicommand = 1;
                                Err = true;
                            }
                            // torno all'originale
                            else
                            {
                                // Zero or a negative value restores Vmax of Z on head 0, or of W
                                // on head 1, times 1000. For any other head, Comando is left empty
                                // with Err false.
                                Risposta = "$";
                                Comando = "";
                                if (beldenoISOClass.fTesta == 0)
                                {
                                    Comando = "G620" + "F" + (beldenoISOClass.Vmax[(int)ASSEZ] * 1000).ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "L" + beldenoISOClass.fTesta.ToString("0");
                                    mCommand[0] = "G04" + "F" + 10;
                                    multicommand = 1;
                                    Err = true;
                                }
                                else if (beldenoISOClass.fTesta == 1)
                                {
                                    Comando = "G620" + "F" + (beldenoISOClass.Vmax[(int)ASSEW] * 1000).ToString("0").Replace(beldenoISOClass.nDecOut, beldenoISOClass.nDecIn) + "L" + beldenoISOClass.fTesta.ToString("0");
                                    mCommand[0] = "G04" + "F" + 10;
                                    multicommand = 1;
                                    Err = true;
                                }
                            }
                       }
                        break;
                    default:
                        Comando = "";
                        Risposta = "$";
                        Err = false;
                        break;
                }
            }
            else if (ip_ConvRigaASCII_NUM(out value, Comando, "T") == 1)
            {
                // T words are answered with "$" and returned unchanged with false.
                Risposta = "$";
            }
            else
                if ((ip_ConvRigaASCII_NUM(out value, Comando, "X") == 1 ||
                    ip_ConvRigaASCII_NUM(out value, Comando, "Y") == 1 ||
                    ip_ConvRigaASCII_NUM(out value, Comando, "Z") == 1 ||
                    ip_ConvRigaASCII_NUM(out value, Comando, "W") == 1 ||
                    ip_ConvRigaASCII_NUM(out value, Comando, "C") == 1 ||
                    ip_ConvRigaASCII_NUM(out value, Comando, "U") == 1 ||
                    ip_ConvRigaASCII_NUM(out value, Comando, "V") == 1 ||
                    ip_ConvRigaASCII_NUM(out value, Comando, "F") == 1))
                {
                    // Bare axis or F lines outside figure mode land here after every other test
                    // has failed, and use the motion mode stored in lastCmd.
                    Err = G0G1(ref Comando, lastCmd);
                    if (!Err)
                        Risposta = "$";
                }
                else
                {
                    // Any other line is answered with "$" and returned unchanged with false.
                    Risposta = "$";
                }

            // Err holds whatever the chosen branch left in it. Branches that returned earlier,
            // such as the figure-mode test, skip this return.
            return Err;
        }
        #endregion

    }
}
#endregion
