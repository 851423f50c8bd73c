/*
 * Runs the start-up sequence for a controller connection reached through handle h1. It first reads
 * a version list and a short text block from controller memory, then loads configuration and
 * initialises the path interpolator. Seven PLC bits pick one machine profile (sistema, fresa,
 * geminus or default), which sets I/O masks, probe tables, filters and the shared profile flags.
 * Those flags then fix the logical axis indexes (ASSEV, ASSEU, ASSEC, ASSEB) that index the
 * per-axis INI parameters, so the mapping must be assigned before the parameter loops run. Later
 * steps configure calibration and axes, reset queues and flags, load statistics files, enter run
 * mode and enable axes unless an emergency is active.
 */
using System;
using System.Text;

using System.IO;
using System.Reflection;
using Microsoft.Win32;
using System.Security;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using LansaTra;

namespace dorvoNix
{
    public partial class beldenoISOClass
    {
        /// <summary>
        /// Marked unsafe because pointers to locals and to a pinned array are passed to native
        /// controller calls. Nearly every step writes shared static fields that other methods read,
        /// such as the profile flags, the axis indexes and the parameter arrays.
        /// </summary>
        public static unsafe void SetConnectionEI400()
        {
            // Twenty chars take 40 bytes, since a C# char is two bytes, which matches the 40
            // passed to GetDataMem.
            char[] str = new char[20];
            int add = 0x1130;
            string sWork = "";

            // fixed pins the array so the native call can write into it without the garbage
            // collector moving it.
            fixed (char* cp = str)
            {
                if (GetDataMem(h1, cp, add, 40))
                {
                    StringBuilder sLettura = new StringBuilder();
                    for (int i = 0; i < 20; i++)
                    {
                        // Copying stops at the first zero char, so a terminated string keeps only
                        // its text; with no zero, all 20 chars are kept. If GetDataMem fails,
                        // sWork stays empty and the "Dati" line shows nothing.
                        if (str[i] == 0) break;
                        sLettura.Append(str[i]);
                    }
                    sWork = sLettura.ToString();
                }
            }
            // Each native getter returns a pointer to an ANSI string, which
            // Marshal.PtrToStringAnsi copies into a managed string. Every entry starts with a
            // newline and puts a tab between label and value.
            Versioni = "\ndorvoNix\t: " + Assembly.GetExecutingAssembly().GetName().Version.ToString() +
                "\ninDLL\t: " + Marshal.PtrToStringAnsi(GetVerDLL()) +
                "\nPlugIn_BIARC\t: " + Marshal.PtrToStringAnsi(InterIso.BIARC_GetVer()) +
                "\nFirmware\t: " + Marshal.PtrToStringAnsi(GetVerSoft(h1)) +
                "\nKernel\t: " + Marshal.PtrToStringAnsi(GetVerKernel(h1)) +
                "\nSystem\t: " + Marshal.PtrToStringAnsi(GetVerSysLib(h1)) +
                "\nMotion\t: " + Marshal.PtrToStringAnsi(GetVerMotLib(h1)) +
                "\nSerial\t: " + Marshal.PtrToStringAnsi(GetSerialNumber(h1)) +
                "\nDati\t: " + sWork;
            ReportCmd("Versione:" + Versioni + "\n", false);

            // Carica configurazione
            DebugConnectLog("in Open CNC 11 (Lettura dati: EI400) ");
            // Configuration is loaded here, before any of the INI reads and probe or flag settings
            // below.
            DataReceve(APPLICATIONDIR);
            DebugConnectLog("in Open CNC 12 (Fine Lettura dati: EI400) ");

            if (!UInt16.TryParse(pINI_CONFIG.ReadKey("GENERALI", "Decimals"), out PRECISION))
                PRECISION = 3;
            PRECISION = 3;

            // Inizializza parametri path
            InterIso.BIARC_Init(m_dErroreDistanza, m_dSogliaLungMin, m_dSogliaG1Norm, m_nDimVision, m_nDimBuffer, PRECISION);

            // Inizializza parametri istanza
            InterIso.BIARC_SetAngle(m_AngoloMin);
            InterIso.BIARC_SetVeloc(lastVel);
            // Accelerazione		
            InterIso.BIARC_SetAccel((double.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc").Replace(nDecIn, nDecOut))), 0);
            InterIso.BIARC_SetAccel((double.Parse(pINI_PARAM.ReadKey("PARAM A2", "Acc").Replace(nDecIn, nDecOut))), 1);
            InterIso.BIARC_SetAccel((double.Parse(pINI_PARAM.ReadKey("PARAM A3", "Acc").Replace(nDecIn, nDecOut))), 2);

            // Formattatore Precisione Quote Programmate
            fDEC = "F" + PRECISION.ToString("0");
            SetDecimals(h1, PRECISION);

            // Each bit is read into a local through its address. The profile chain tests sistema
            // (either bit), then fresa, then geminus, then falls back to the default branch, so if
            // several bits are set, the first match wins.
            bool val = false;
            PLCGetBit(h1, Bit2Bit(plcBit.B_SISTEMA), &val);
            bool val2 = false;
            PLCGetBit(h1, Bit2Bit(plcBit.B_SISTEMA_PLUS), &val2);
            bool val1 = false;
            PLCGetBit(h1, Bit2Bit(plcBit.B_FRESA), &val1);
            bool valG = false;
            PLCGetBit(h1, Bit2Bit(plcBit.B_GEMINUS), &valG);
            bool valB = false;
            PLCGetBit(h1, Bit2Bit(plcBit.B_BARRIERE), &valB);
            bool valv = false;
            PLCGetBit(h1, Bit2Bit(plcBit.B_VSERIES), &valv);
            bool valc = false;
            PLCGetBit(h1, Bit2Bit(plcBit.B_COIL), &valc);

            if (val | val2)
            {
                // per sistema
                ReportCmd("OpenCNC...SISTEMA Add ", true);
                // Every branch assigns all six profile flags, so no flag keeps a value from an
                // earlier connection. fSistemaHiwin is true only when the PLUS bit was set.
                fSistema = true;
                fSistemaHiwin = val2;
                fFresa = false;
                fGeminus = false;
                fVseries = valv;
                fCoil = valc;

                // The C axis is preset to 0 only when TipoTappeto is 0.
                if (TipoTappeto == 0)
                    PresetA(h1, ASSEC, 0);

                // Configura Limiti e Gestione Utensili uscite di default
                if (Livello < 14 || _subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    // Masks are rewritten only when Livello is below 14 or the board is the _OLD
                    // type. Input masks 1 to 15 are cleared, with 0 left as it was.
                    for (ushort j = 0; j < 16; j++)
                    {
                        if (j == 0) continue;
                        SetInputMask(h1, j, false);
                    }
                    SetInputMask(h1, 19, false);
                    for (ushort j = 0; j < 16; j++)
                    {
                        SetOutputMask(h1, j, false);
                    }
                    // The minus one turns the 1-based number returned by the mapping into a
                    // 0-based mask index; for example, a mapped 1 gives index 0. Input 38 is
                    // enabled only when the barrier bit is set.
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    if (valB)
                        SetInputMask(h1, (ushort)(Input2Input(38) - 1), true);
                }

                // set iso 31
                bool s;
                // Probe table entry 0 takes its direction, speeds, input and mask from ProbeDat,
                // while entry 1 gets fixed values. The bool result s is not checked.
                s = SetTastTab(h1, 0, ProbeDat.senso_on, (float)ProbeDat.vel_on,
                    ProbeDat.senso_off, (float)ProbeDat.vel_off, ProbeDat.inp, ProbeDat.mask);
                s = SetTastTab(h1, 1, 0, 2, 0, 1f, 1009, 0);

                // Off pinza lama se in VS-VP
                ResetOut((byte)(Output2Output(41) - 1));

                // The oscillation filter is skipped on the _OLD board. Sistema and the default
                // profile use 0.001, while fresa and geminus use 0.02.
                if (_subBoard != TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    SetOscFilter(0.001f, ASSEX);
                    SetOscFilter(0.001f, ASSEY);
                }
                ReportCmd("OpenCNC...SISTEMA  OK", true);
            }
            else if (val1)
            {
                // per fresa
                ReportCmd("OpenCNC...FRESA Add ", true);
                fFresa = true;
                fSistemaHiwin = fSistema = false;
                fGeminus = false;
                fVseries = valv;
                fCoil = valc;

                // The fresa layout clears inputs 1 to 15 and every output except 12. It then
                // enables input 1, output 13 and input 33 through the 1-based mapping.
                if (Livello < 14 || _subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    // Configura Limiti e Gestione Utensili uscite di default
                    for (ushort j = 0; j < 16; j++)
                    {
                        if (j == 0) continue;
                        SetInputMask(h1, j, false);
                    }
                    for (ushort j = 0; j < 16; j++)
                    {
                        if (j == 12) continue;
                        SetOutputMask(h1, j, false);
                    }
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(13) - 1), true);
                    SetInputMask(h1, (ushort)(Input2Input(33) - 1), true);
                }

                // set iso 31
                bool s;
                s = SetTastTab(h1, 0, ProbeDat.senso_on, (float)ProbeDat.vel_on,
                    ProbeDat.senso_off, (float)ProbeDat.vel_off, ProbeDat.inp, ProbeDat.mask);
                // Unlike the sistema profile, entry 1 here reuses the probe on/off speeds from
                // ProbeDat.
                s = SetTastTab(h1, 1, 0, (float)ProbeDat.vel_on, 0, (float)ProbeDat.vel_off, 1009, 0);

                // Ripeti gli ingressi per fresa sinistra
                SetInputMask(h1, (ushort)(Input2Input(34) - 1), configurazioneBeldeno.Fresa.Mandrino_Riposo_Mask);

                // enabilitazione disable x
                if (inverterOkDisable) PLCSetBit(h1, Bit2Bit(plcBit.B_DIS_INVERTER));
                else PLCResetBit(h1, Bit2Bit(plcBit.B_DIS_INVERTER));

                if (_subBoard != TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    SetOscFilter(0.02f, ASSEX);
                    SetOscFilter(0.02f, ASSEY);
                    // The second-pump bit is set only when f2ndPompa is exactly 1; any other value
                    // resets it. Its time is written to PLC memory in either case.
                    if (f2ndPompa == 1) PLCSetBit(h1, Bit2Bit(plcBit.B_2ND_POMPA));
                    else PLCResetBit(h1, Bit2Bit(plcBit.B_2ND_POMPA));
                    PLCSetMem(h1, Mem2Mem(plcMem.M_TIME_2ND_POMPA), fTime2ndPompa);
                }
                ReportCmd("OpenCNC...FRESA  OK", true);
            }
            else if (valG)
            {
                // per geminus
                ReportCmd("OpenCNC...GEMINUS Add ", true);
                fSistemaHiwin = fSistema = false;
                fFresa = false;
                fGeminus = true;
                fVseries = valv;
                fCoil = valc;

                if (Livello < 14 || _subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    // Configura Limiti e Gestione Utensili uscite di default
                    for (ushort j = 0; j < 16; j++)
                    {
                        // The geminus layout clears inputs except 7, then explicitly enables 13.
                        // It clears outputs except 2 and 8, then enables input 1 and outputs 13
                        // and 40.
                        if (j == 7) continue;
                        SetInputMask(h1, j, false);
                    }
                    SetInputMask(h1, 13, true);
                    for (ushort j = 0; j < 16; j++)
                    {
                        if (j == 2) continue;
                        if (j == 8) continue;
                        SetOutputMask(h1, j, false);
                    }
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(13) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(40) - 1), true);
                }
                if (_subBoard != TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    SetOscFilter(0.02f, ASSEX);
                    SetOscFilter(0.02f, ASSEY);
                }
                ReportCmd("OpenCNC...GEMINUS  OK", true);
            }
            else
            {
                // The default profile writes no report lines; it sets the flags and applies its
                // own I/O layout.
                fSistemaHiwin = fSistema = false;
                fFresa = false;
                fGeminus = false;
                fVseries = valv;
                fCoil = valc;

                if (Livello < 14 || _subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    // Configura Limiti e Gestione Utensili uscite di default
                    for (ushort j = 0; j < 16; j++)
                    {
                        if (j == 7) continue;
                        SetInputMask(h1, j, false);
                    }
                    for (ushort j = 0; j < 16; j++)
                    {
                        if (j == 2) continue;
                        SetOutputMask(h1, j, false);
                    }
                    SetInputMask(h1, (ushort)(Input2Input(1) - 1), true);
                    SetOutputMask(h1, (ushort)(Output2Output(13) - 1), true);
                }

                if (_subBoard != TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    SetOscFilter(0.001f, ASSEX);
                    SetOscFilter(0.001f, ASSEY);
                    // The pump settings are applied here only for the V-series variant, and only
                    // on non-_OLD boards.
                    if (fVseries)
                    {
                        if (f2ndPompa == 1) PLCSetBit(h1, Bit2Bit(plcBit.B_2ND_POMPA));
                        else PLCResetBit(h1, Bit2Bit(plcBit.B_2ND_POMPA));
                        PLCSetMem(h1, Mem2Mem(plcMem.M_TIME_2ND_POMPA), fTime2ndPompa);
                    }
                    bool s;
                    // In this profile, probe entry 0 is written only on non-_OLD boards, and entry
                    // 1 is not written at all.
                    s = SetTastTab(h1, 0, ProbeDat.senso_on, (float)ProbeDat.vel_on,
                        ProbeDat.senso_off, (float)ProbeDat.vel_off, ProbeDat.inp, ProbeDat.mask);
                }
            }

            // Logical axis indexes depend on profile, board and coil. For example, coil on a
            // non-_OLD sistema board gives B=5, C=4, V=6, U=7, while coil without sistema swaps B
            // and C to 4 and 5.
            if (fFresa)
            {
                ASSEV = 4;  //cerchio 1
                ASSEU = 5;  //cerchio 2
                ASSEC = 6;  //cerchio 3
                ASSEB = 8;  //cerchio 4
            }
            else
            {
                if (_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
                {
                    ASSEV = 4;
                    ASSEU = 5;
                    ASSEC = 6;
                    ASSEB = 7;
                }
                else
                {
                    if (fCoil)
                    {
                        if (fSistema)
                        {
                            ASSEB = 5;
                            ASSEC = 4;
                        }
                        else
                        {
                            ASSEB = 4;
                            ASSEC = 5;
                        }
                        ASSEV = 6;
                        ASSEU = 7;
                    }
                    else
                    {
                        ASSEC = 4;
                        ASSEB = 5;
                        ASSEV = 6;
                        ASSEU = 7;
                    }
                }
            }


            // The upper bound is the larger of ASSEC and ASSEB, plus one. Index i reads section
            // "PARAM A" + (i+1); with fresa's ASSEB = 8, the last section read is PARAM A9.
            // Enc_imp and Enc_mm must be long enough for that index.
            for (int i = ASSEX; i < ((ASSEC > ASSEB ? ASSEC : ASSEB) + 1); i++)
            {
                Enc_imp[i] = UInt32.Parse(pINI_PARAM.ReadKey("PARAM A" + (i + 1).ToString(), "Encoder"));
                Enc_mm[i] = double.Parse(pINI_PARAM.ReadKey("PARAM A" + (i + 1).ToString(), "Sviluppo").Replace(nDecIn, nDecOut));
            }

            // VMax, QZero, QMin and Qmax come from the fixed sections A1 to A4 for ASSEX, ASSEY,
            // ASSEZ and ASSEW, whatever index each constant holds.
            Vmax[ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "VMax").Replace(nDecIn, nDecOut));
            Vmax[ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "VMax").Replace(nDecIn, nDecOut));
            Vmax[ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "VMax").Replace(nDecIn, nDecOut));
            Vmax[ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "VMax").Replace(nDecIn, nDecOut));
            // This test uses board, not _subBoard. Section numbers follow the mapping; for
            // example, ASSEV = 6 reads PARAM A7.
            if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
            {
                Vmax[ASSEV] = double.Parse(pINI_PARAM.ReadKey("PARAM A" + (ASSEV + 1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                Vmax[ASSEU] = double.Parse(pINI_PARAM.ReadKey("PARAM A" + (ASSEU + 1).ToString(), "VMax").Replace(nDecIn, nDecOut));
                Vmax[ASSEC] = double.Parse(pINI_PARAM.ReadKey("PARAM A" + (ASSEC + 1).ToString(), "VMax").Replace(nDecIn, nDecOut));
            }

            Qzero[ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "QZero").Replace(nDecIn, nDecOut));
            Qzero[ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "QZero").Replace(nDecIn, nDecOut));
            Qzero[ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "QZero").Replace(nDecIn, nDecOut));
            Qzero[ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "QZero").Replace(nDecIn, nDecOut));

            Qmin[ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "QMin").Replace(nDecIn, nDecOut));
            Qmin[ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "QMin").Replace(nDecIn, nDecOut));
            Qmin[ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "QMin").Replace(nDecIn, nDecOut));
            Qmin[ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "QMin").Replace(nDecIn, nDecOut));

            Qmax[ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "Qmax").Replace(nDecIn, nDecOut));
            Qmax[ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "Qmax").Replace(nDecIn, nDecOut));
            Qmax[ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "Qmax").Replace(nDecIn, nDecOut));
            Qmax[ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "Qmax").Replace(nDecIn, nDecOut));

            Kpx = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "KP").Replace(nDecIn, nDecOut));
            Kpy = float.Parse(pINI_PARAM.ReadKey("PARAM A2", "KP").Replace(nDecIn, nDecOut));

            // The override ADC range is read for channel 0 only. UInt16.Parse throws on text
            // outside 0 to 65535.
            OvrAdcMin[0] = UInt16.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMin0"));
            OvrAdcMax[0] = UInt16.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMax0"));

            lastVel = 0;
            // XY acceleration and deceleration both come from section A1 only.
            XYacc = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc").Replace(nDecIn, nDecOut));
            XYdec = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Dec").Replace(nDecIn, nDecOut));

            SetOverrideScale(h1, 0);

            // The four main axes get the same calibration stop and engage/release times of 5.
            // Extra axes get calibration parameters later, and only for the profiles that use
            // them.
            SetACalibrationStop(h1, ASSEX, 0);
            SetACalibrationStop(h1, ASSEY, 0);
            SetACalibrationStop(h1, ASSEZ, 0);
            SetACalibrationStop(h1, ASSEW, 0);

            SetACalibrationTimeImpegno(h1, ASSEX, 5);
            SetACalibrationTimeRilascio(h1, ASSEX, 5);
            SetACalibrationTimeImpegno(h1, ASSEY, 5);
            SetACalibrationTimeRilascio(h1, ASSEY, 5);
            SetACalibrationTimeImpegno(h1, ASSEZ, 5);
            SetACalibrationTimeRilascio(h1, ASSEZ, 5);
            SetACalibrationTimeImpegno(h1, ASSEW, 5);
            SetACalibrationTimeRilascio(h1, ASSEW, 5);

            fTesta = 0;
            // Local mode
            SetWork(h1, false);
            // Each board type gets its own string of physical and interpolated axis letters. Any
            // other board type leaves the assignment unchanged here.
            if (_subBoard == TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
            {
                SetAxisPhy(h1, "XYZWVU");      // Assegna un asse reale all'asse logico
                SetAxisInt(h1, "XYZWVU");
            }
            else if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP)
            {
                SetAxisPhy(h1, "XYZW");      // Assegna un asse reale all'asse logico
                SetAxisInt(h1, "XYZW");
            }
            else if (_subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
            {
                SetAxisPhy(h1, "XYZWVUAB");      // Assegna un asse reale all'asse logico
                SetAxisInt(h1, "XYZWVUAB");
            }
            // start up effettuato
            fStartUp = true;

            // Imposta il gioco e il KP della macchina
            SetGioco(OffsetX, OffsetY);
            // A blade-specific gain is used when it is nonzero, otherwise the INI value. The int
            // cast truncates; for example, KpxLama 0 and Kpx 12.7 give 12.
            SetKP((int)(KpxLama == 0 ? Kpx : KpxLama), (int)(KpyLama == 0 ? Kpy : KpyLama));
            SetTimeTastatura(configurazioneBeldeno.Tastatore.TempoImpegnoMicro);

            // Option 2 is chosen when OVRHW.TXT exists in the application folder, otherwise option
            // 1.
            if (System.IO.File.Exists(APPLICATIONDIR + "\\OVRHW.TXT")) SetOptions(2);
            else SetOptions(1);
            
            SetACalibrationParam(h1, ASSEX, 0, 1, -1, 0);
            SetACalibrationParam(h1, ASSEY, 0, 1, -1, 0);
            SetACalibrationParam(h1, ASSEZ, 0, 0, -1, 0);
            SetACalibrationParam(h1, ASSEW, 0, 0, -1, 0);
            
            InitEra();
            
            SetDebug(0x68);
            
            // Output files from a previous session are removed, so this session starts without
            // them.
            if (System.IO.File.Exists(REPORTDIR + "\\inPrfOut.iso")) System.IO.File.Delete(REPORTDIR + "\\inPrfOut.iso");
            if (System.IO.File.Exists(REPORTDIR + "\\inPrfRun.csv")) System.IO.File.Delete(REPORTDIR + "\\inPrfRun.csv");
            if (System.IO.File.Exists(REPORTDIR + "\\inPrfOutPost.iso")) System.IO.File.Delete(REPORTDIR + "\\inPrfOutPost.iso");

            // The log timer is started and a forced write is requested before the command list is
            // emptied.
            logTime.Start();
            fForceWrite = true;
            ListCmd.Clear();

            // Controller ISO queue, interpolator state and motion are all cleared with the
            // controller in local mode. The application flags are reset in the same block.
            ResetIsoList(h1);
            InterIso.BIARC_Reset();
            StopAll(h1);
            // Local mode
            SetWork(h1, false);
            // reset all application flag		
            fFigura = false;
            fTrajRun = false;
            fWaitEnd = false;
            esci = false;
            chiudi = false;
            // resetta precedenti movimenti
            ResetIsoList(h1);
            ResumeOverride(h1);

            // Extra-axis calibration is added only for the profiles whose axes are enabled at the
            // end of the method: C for sistema, U and V for fresa.
            if (fSistema)
            {
                SetACalibrationParam(h1, ASSEC, 0, 0, -1, 0);
            }
            if (fFresa)
            {
                SetACalibrationParam(h1, ASSEU, 0, 0, -1, 0);
                SetACalibrationParam(h1, ASSEV, 0, 0, -1, 0);
            }

            // Lettura Progressivo Anno
            unsafe
            {
                // Four bytes at this address are read into an int and used in both statistics file
                // names; for example, a value of 7 gives base + "7.csv". On failure, the literal
                // placeholder "xxxxxxxx" is used, so loading still has a name.
                add = 0x960;
                int anno;

                if (GetDataMem(h1, &anno, add, 4))
                {
                    STATISTICFILECSV = BASESTATISTICFILECSV + anno.ToString() + ".csv";
                    STATISTICFILECSVSINGLE = BASESTATISTICFILECSVSINGLE + anno.ToString() + ".csv";
                }
                else
                {
                    STATISTICFILECSV = BASESTATISTICFILECSV + "xxxxxxxx.csv";
                    STATISTICFILECSVSINGLE = BASESTATISTICFILECSVSINGLE + "xxxxxxxx.csv";
                }
            }
            // Statistics are loaded only after the file names above are set.
            LoadStat();
            LoadListStat(STATISTICFILECSV);
            LoadListStatSingle(STATISTICFILECSVSINGLE);


            // The pump thermal check is configured only on non-_OLD boards, in the geminus and
            // default profiles, and only when the configuration flag asks for it.
            if (_subBoard != TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD && !fSistema && !fFresa)
            {
                if (configurazioneBeldeno.Flags.CheckTermicoPompa)
                {
                    PLCSetMem(h1, Mem2Mem(plcMem.M_ING_TPOMPA), configurazioneBeldeno.Flags.InputTermicoPompa);
                    PLCSetMem(h1, Mem2Mem(plcMem.M_ING_SPOMPA), configurazioneBeldeno.Flags.InputSelettorePompa);
                    PLCSetBit(h1, Bit2Bit(plcBit.B_CHECK_TPOMPA));
                }
            }


            if (_subBoard != TBoardType.BOARDTYPE_T1100_6_EXT_IP_OLD)
            {
                // Gestione Lookahead
                SetLookahead(configurazioneBeldeno.Iso.EnableLookahead == 1);

                // For coil, the coil table is set, axis B is marked calibrated and preset to 0.
                // The probing quantity is read from PLC memory as an int, then stored as a float.
                if (fCoil)
                {
                    SetCoilTab();
                    DEBUG_SetCalibrationState(h1, ASSEB, true);
                    PresetA(h1, ASSEB, 0); // per Iso 3.01 !!!!

                    int i = 0;
                    PLCGetMem(h1, Mem2Mem(plcMem.M_TASTATURA_COIL), &i);
                    QtaTastatura = (float)i;
                }
            }

            // Reset RUN mode
            SetWork(h1, true);

            // riabilita assi
            if (!GetEmergency(h1))
            {
                // Axes are enabled only when no emergency is active, and only if not already
                // enabled. Extra axes follow the profile flags: C for sistema, U and V for fresa,
                // B for coil.
                if (!GetAEnable(h1, ASSEX)) SetAEnable(h1, ASSEX, true);
                if (!GetAEnable(h1, ASSEY)) SetAEnable(h1, ASSEY, true);
                if (!GetAEnable(h1, ASSEZ)) SetAEnable(h1, ASSEZ, true);
                if (!GetAEnable(h1, ASSEW)) SetAEnable(h1, ASSEW, true);
                if (fSistema) if (!GetAEnable(h1, ASSEC)) SetAEnable(h1, ASSEC, true);
                if (fFresa)
                {
                    if (!GetAEnable(h1, ASSEU)) SetAEnable(h1, ASSEU, true);
                    if (!GetAEnable(h1, ASSEV)) SetAEnable(h1, ASSEV, true);
                }

                if (fCoil) if (!GetAEnable(h1, ASSEB)) SetAEnable(h1, ASSEB, true);
            }

            // Both completion messages are written whether or not the axes were enabled above.
            ReportCmd("OpenCNC...Fine", true);
            DebugConnectLog("**** END CONNECTION ****");
        }
    }
}
