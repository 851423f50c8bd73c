/*
 * Runs one setup pass after a controller connection is opened, working through the shared static
 * state of the partial class. It first reads a short text block and the version strings from the
 * native layer and logs them. It then configures the arc interpolator and loads per-axis limits
 * and gains from the parameter INI. Next it resets motion and ISO state and clears old output
 * files. Last, it picks statistics files from a job counter in controller memory, loads them, and
 * enables the axes.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace dorvoNix
{
    public partial class beldenoISOClass
    {
        public static unsafe void SetConnectionT1110()
        {
            // Twenty two-byte chars make 40 bytes, the same count passed to GetDataMem below.
            char[] indadata = new char[20];
            int offset = 4400;

            // Stays empty when the memory read fails, so the version text then ends with an empty
            // Dati field.
            string dati = "";

            // Leggo i primi 20 caratteri
            fixed (char* adr = indadata)
            {
                if (beldenoISOClass.GetDataMem(h1, adr, offset, 40))
                {
                    // Interpreto solo i valori utili
                    StringBuilder asciiBuffer = new StringBuilder();
                    for (int i = 0; i < 20; i++)
                    {
                        // Copies up to the first NUL, so a buffer holding "AB\0..." gives "AB";
                        // with no NUL all 20 chars are kept.
                        if (indadata[i] != '\0')
                            asciiBuffer.Append(indadata[i]);
                        else
                            break;
                    }
                    dati = asciiBuffer.ToString();
                }
            }

            // Marshal.PtrToStringAnsi returns null for a zero pointer, and string concatenation
            // treats null as empty, so a version call that returns no string leaves its field
            // blank.
            Versioni =
                "\ndorvoNix\t: " + Assembly.GetExecutingAssembly().GetName().Version.ToString() +
                "\ninDLL\t: " + Marshal.PtrToStringAnsi(GetVerDLL()) +
                "\nPlugIn_BIARC\t: " + Marshal.PtrToStringAnsi(InterIso.BIARC_GetVer()) +
                "\nFirmware\t: " + Marshal.PtrToStringAnsi(GetVerSoft(h1)) +
                "\nKernel\t: " + Marshal.PtrToStringAnsi(GetVerKernel(h1)) +
                "\nSystem\t: " + Marshal.PtrToStringAnsi(GetVerSysLib(h1)) +                
                "\nMotion\t: " + Marshal.PtrToStringAnsi(GetVerMotLib(h1)) +
                "\nSerial\t: " + Marshal.PtrToStringAnsi(GetSerialNumber(h1)) +
                "\nDati\t: " + dati;

            // Stampa file di log
            ReportCmd("Versione:" + Versioni + "\n", false);
            DebugConnectLog("in Open CNC 11 (Lettura dati: T1110) ");

            // Runs between the two DebugConnectLog markers, so a hang here shows up as a log with
            // the step 11 line but not the step 12 line.
            DataReceve(APPLICATIONDIR);

            DebugConnectLog("in Open CNC 12 (Fine Lettura dati: T1110) ");

            if (!ushort.TryParse(pINI_CONFIG.ReadKey("GENERALI",
                                                    "Decimals"),
                                                    out PRECISION))
                PRECISION = 3;

            PRECISION = 3;

            // The interpolator is initialized before the angle, speed and accelerations below are
            // set on it.
            InterIso.BIARC_Init(m_dErroreDistanza,
                                m_dSogliaLungMin,
                                m_dSogliaG1Norm,
                                m_nDimVision,
                                m_nDimBuffer,
                                PRECISION);

            InterIso.BIARC_SetAngle(m_AngoloMin);
            // Gets the value lastVel holds on entry, because lastVel is only cleared further down.
            InterIso.BIARC_SetVeloc(lastVel);
            // The second argument is the axis index (0, 1, 2) for sections PARAM A1 to A3. Each
            // value has nDecIn replaced by nDecOut before parsing, and a value that cannot be
            // parsed throws and stops the rest of the setup.
            InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc").Replace(nDecIn, nDecOut)), 0);
            InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A2", "Acc").Replace(nDecIn, nDecOut)), 1);
            InterIso.BIARC_SetAccel(double.Parse(pINI_PARAM.ReadKey("PARAM A3", "Acc").Replace(nDecIn, nDecOut)), 2);

            fDEC = "F" + PRECISION.ToString("0");
            SetDecimals(h1, PRECISION);

            fSistema = false;
            fFresa = false;
            fGeminus = false;

            // ASSEW is included through the + 1 bound. The INI section number is the axis index
            // plus one, so an axis index of 0 reads PARAM A1.
            for (uint i = ASSEX; i < ASSEW + 1; i++)
            {
                Enc_imp[i] = uint.Parse(pINI_PARAM.ReadKey("PARAM A" + (i + 1).ToString(), "Encoder"));
                Enc_mm[i] = double.Parse(pINI_PARAM.ReadKey("PARAM A" + (i + 1).ToString(), "Sviluppo").Replace(nDecIn, nDecOut));
            }
            Vmax[ASSEX] = double.Parse(pINI_PARAM.ReadKey("PARAM A1", "VMax").Replace(nDecIn, nDecOut));
            Vmax[ASSEY] = double.Parse(pINI_PARAM.ReadKey("PARAM A2", "VMax").Replace(nDecIn, nDecOut));
            Vmax[ASSEZ] = double.Parse(pINI_PARAM.ReadKey("PARAM A3", "VMax").Replace(nDecIn, nDecOut));
            Vmax[ASSEW] = double.Parse(pINI_PARAM.ReadKey("PARAM A4", "VMax").Replace(nDecIn, nDecOut));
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

            // Only slot 0 of the override ADC range is loaded here.
            OvrAdcMin[0] = ushort.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMin0"));
            OvrAdcMax[0] = ushort.Parse(pINI_PARAM.ReadKey("GENERALI", "OvrAdcMax0"));

            lastVel = 0.0;
            // Reads the same PARAM A1 Acc key already passed to the interpolator for axis 0.
            XYacc = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Acc").Replace(nDecIn, nDecOut));
            XYdec = float.Parse(pINI_PARAM.ReadKey("PARAM A1", "Dec").Replace(nDecIn, nDecOut));

            SetOverrideScale(h1, 0);
            fTesta = 0; //termico
            SetWork(h1, false);

            er = SelectZW(h1, ASSEZ);
            // SelectZW runs before the physical and interpolated axis letters are set.
            SetAxisPhy(h1, "XYZW");
            SetAxisInt(h1, "XYZW");

            fStartUp = true;
            SetGioco(OffsetX, OffsetY);

            if (File.Exists(APPLICATIONDIR + "\\OVRHW.TXT"))
                SetOptions(2); //forza tutti i movimenti a usare la velocità di taglio su hardw
            else
                SetOptions(1);

            int iArray = 0;
            // iArray is 0, so four zero bytes are written at each of the two user-data offsets.
            SetDataUser(h1, &iArray, 90000, 4); //cheContour="0"
            SetDataUser(h1, &iArray, 80000, 4); //fCorrText="0"

            SetDebug(104);

            // Output files from an earlier session are removed so that this session starts them
            // fresh.
            if (File.Exists(REPORTDIR + "\\inPrfOut.iso")) File.Delete(REPORTDIR + "\\inPrfOut.iso");
            if (File.Exists(REPORTDIR + "\\inPrfRun.csv")) File.Delete(REPORTDIR + "\\inPrfRun.csv");
            if (File.Exists(REPORTDIR + "\\inPrfOutPost.iso")) File.Delete(REPORTDIR + "\\inPrfOutPost.iso");

            ReportCmd("OpenCNC...Fine", true);

            // Sicurezza al setup
            logTime.Start();
            // The steps from here to ResumeOverride put motion, ISO list, interpolator and flags
            // into an idle state before any work is enabled.
            fForceWrite = true;
            ListCmd.Clear();

            ResetIsoList(h1);
            InterIso.BIARC_Reset();
            StopAll(h1);

            SetWork(h1, false);
            fFigura = false;
            fTrajRun = false;
            fWaitEnd = false;
            _fpreset();
            esci = false;
            chiudi = false;
            ResetIsoList(h1);
            ResumeOverride(h1);
            int offsetVar = 2400;
            int nSingleJobs;
            // Reads four bytes at offset 2400 into the counter. A counter of 12 gives names ending
            // in "12.csv", and a failed read gives the fixed "xxxxxxxx.csv" suffix.
            if (GetDataMem(h1, &nSingleJobs, offsetVar, 4))
            {
                STATISTICFILECSV = BASESTATISTICFILECSV + nSingleJobs + ".csv";
                STATISTICFILECSVSINGLE = BASESTATISTICFILECSVSINGLE + nSingleJobs + ".csv";
            }
            else
            {
                STATISTICFILECSV = BASESTATISTICFILECSV + "xxxxxxxx.csv";
                STATISTICFILECSVSINGLE = BASESTATISTICFILECSVSINGLE + "xxxxxxxx.csv";
            }

            LoadStat();
            // These loaders must follow the name selection above, because they read the file names
            // just built.
            LoadListStat(STATISTICFILECSV);
            LoadListStatSingle(STATISTICFILECSVSINGLE);

            SetWork(h1, true);
            // Axes are enabled only when no emergency is reported, and only those not already
            // enabled are switched on.
            if (!GetEmergency(h1))
            {
                if (!GetAEnable(h1, ASSEX)) SetAEnable(h1, ASSEX, true);
                if (!GetAEnable(h1, ASSEY)) SetAEnable(h1, ASSEY, true);
                if (!GetAEnable(h1, ASSEZ)) SetAEnable(h1, ASSEZ, true);
                if (!GetAEnable(h1, ASSEW)) SetAEnable(h1, ASSEW, true);
            }

            DebugConnectLog("**** END CONNECTION ****");
        }
    }
}
