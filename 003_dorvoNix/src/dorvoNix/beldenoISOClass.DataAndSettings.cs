/*
 * Wraps the native motion-board calls for three jobs: checking whether the machine is idle, moving
 * setup and parameter files between a folder and the main or expansion board, and reading or
 * writing single tuning values in the board's user-data area. All of this works through the shared
 * static handles h1 and h_exp, the board type and firmware level fields, and the path fields. Init
 * or InitDebug must run first, because DataSend saves into cfgFile and parFile and most other code
 * here relies on the paths they set. Writes that change axis data are wrapped in SetWork(false)
 * and SetWork(true), so the board is paused while they are applied. Arc-centre geometry and a
 * recursive folder copy are kept here as plain helpers.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace dorvoNix
{
    public partial class beldenoISOClass
    {

        #region Functions

        /// <summary>
        /// Returns 0 only when every check passes; otherwise it returns the code of the first busy
        /// condition, in a fixed order of priority. The codes are 1 to 6 for print, loading and the
        /// three buffers, 9 to 30 for calibration, jog and motion, and 7 and 8 are never returned.
        /// Velocity counts as moving only above 0.2 in absolute value, so slight drift still reads
        /// as idle. X and Y speed are not checked on the T1100_6 board. The C axis is checked only
        /// with fSistema on that board, and U and V only with fFresa. Each call also writes a line
        /// to the command log.
        /// </summary>
        public static int	IsWork()
	        {
            ReportCmd("TCP CONNECT", true);
            if (inWork) return 1;														// stampa in corso
            if (GetIsoLoading(h1)) return 2;												// caricamento ISO
            if (ListCmd.Count > 0) return 3;												// caricamento ISO
            if (IsoBufferCount(h1) != 0) return 4;										// buffer delle ISO 
            if (ProgBufferCount(h1) != 0) return 5;										// buffer delle AP
            if (TrajBufferCount(h1) != 0) return 6;										// buffer delle Traiettorie 
            if (MyGetACalibrationRunning(ASSEX)) return 9;								// test correzione errore
            if (MyGetACalibrationRunning(ASSEY)) return 10;								// test correzione errore
            if (GetACalibrationRunning(h1, ASSEZ)) return 11;								// test correzione errore
            if (GetACalibrationRunning(h1, ASSEW)) return 12;								// test correzione errore
            if (GetJog(h1, ASSEX)) return 13;											// in manuale
            if (GetJog(h1, ASSEY)) return 14;											// in manuale
            if (GetJog(h1, ASSEZ)) return 15;											// in manuale
            if (GetJog(h1, ASSEW)) return 16;											// in manuale
            if (Math.Abs(GetAVel(h1, ASSEX)) > 0.2 && board != TBoardType.BOARDTYPE_T1100_6_EXT_IP) return 17;	// vel. minore 0.2 mm/s
            if (Math.Abs(GetAVel(h1, ASSEY)) > 0.2 && board != TBoardType.BOARDTYPE_T1100_6_EXT_IP) return 18;
            if (Math.Abs(GetAVel(h1, ASSEZ)) > 0.2) return 19;
            if (Math.Abs(GetAVel(h1, ASSEW)) > 0.2) return 20;
            if (inISO) return 21;
            if (fSistema && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetACalibrationRunning(h1, ASSEC)) return 22;				// test correzione errore C
            if (fSistema && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && GetJog(h1, ASSEC)) return 23;						// in manuale C
            if (fSistema && board == TBoardType.BOARDTYPE_T1100_6_EXT_IP && Math.Abs(GetAVel(h1, ASSEC)) > 0.2) return 24;		// vel. minore 0.2 mm/s C
            if (fFresa && GetACalibrationRunning(h1, ASSEU)) return 25;				// test correzione errore
            if (fFresa && GetJog(h1, ASSEU)) return 26;						// in manuale
            if (fFresa && Math.Abs(GetAVel(h1, ASSEU)) > 0.2) return 27;					// vel. minore 0.2 mm/s
            if (fFresa && GetACalibrationRunning(h1, ASSEV)) return 28;				// test correzione errore
            if (fFresa && GetJog(h1, ASSEV)) return 29;						// in manuale
            if (fFresa && Math.Abs(GetAVel(h1, ASSEV)) > 0.2) return 30;					// vel. minore 0.2 mm/s
            return 0;														// scheda ferma
	        }
        /// <summary>
        /// Closes all six report logs and then reopens them, so they are still open when it
        /// returns. Every close runs before any open, so each log is released before it is opened
        /// again.
        /// </summary>
        public static void LogFileClose()
            {
            ReportCloseCmd();
            ReportCloseInp();
            ReportCloseOut();
            ReportCloseDbg();
            ReportClosePoint();
            ReportCloseTrace();
            ReportOpenCmd(true);
            ReportOpenInp(true);
            ReportOpenOut(true);
            ReportOpenDbg(true);
            ReportOpenPoint(true);
            ReportOpenTrace(true);
            return;
            }
        /// <summary>
        /// f starts at 0 and its address is passed to the native call, which fills it in; the value
        /// is returned as it stands after the call.
        /// </summary>
        public static unsafe float MyGetProbeZero()
	        {
            float	f=0;
            GetProbeZero(h1, &f);
            return f;
	        }
        /// <summary>
        /// Loads the CFG and DAT pair from the given folder into the main board and saves them as
        /// the working copies named by cfgFile and parFile. SetSetup and SetParam then apply them
        /// to the board. It does nothing when h1 is null.
        /// </summary>
        public static void DataSend(String path)
            {
            if (h1 == IntPtr.Zero) return;
            String path1 = path + "\\T1110.CFG";
            String path2 = path + "\\T1110.DAT";
            LoadSetupFile(h1, path1);
            LoadParamFile(h1, path2);
            SaveSetupFile(h1, cfgFile);
            SaveParamFile(h1, parFile);
            SetSetup(h1);
            SetParam(h1);
            return;
            }
        /// <summary>
        /// The two steps below make sure a CFG and a DAT file exist in the folder before the board
        /// is read. Each is first saved from the board and, if it is still missing, copied from the
        /// application folder. The final save overwrites the same files, so the folder still holds
        /// a pair when a read or write fails.
        /// </summary>
        public static void DataReceve(String path)
            {
            Boolean work=false;
            if (h1 == IntPtr.Zero) return;
            //  backup dei file di Setup e Param
            String path1 = path + "\\T1110.CFG";
            String path2 = path + "\\T1110.DAT";
            if (!File.Exists(path1)) SaveSetupFile(h1, path1);
            if (!File.Exists(path2)) SaveParamFile(h1, path2);
            if (!File.Exists(path1))
            {
                File.Copy(APPLICATIONDIR + "\\T1110.CFG", path1);
            }
            if (!File.Exists(path2))
            {
                File.Copy(APPLICATIONDIR + "\\T1110.DAT", path2);
            }
            // The assignment inside the condition keeps the earlier work state, so the board is
            // paused only if it was running and is restarted at the end only in that case.
            if (work =  GetWork(h1)) SetWork(h1, false);
            // Setup is read first, then parameters, then each is saved. The first failure shows
            // its message and skips the later steps.
            if (GetSetup(h1))
            {
                if (GetParam(h1))
                {
                    if (SaveSetupFile(h1, path1))
                    {
                        if (SaveParamFile(h1, path2))
                        {
                        }
                        else
                            MessageBox.Show("Errore Scrittura Param");
                    }
                    else
                        MessageBox.Show("Errore scrittura Setup");
                }
                else
                    MessageBox.Show("Errore lettura Param");
            }
            else
                MessageBox.Show("Errore lettura Setup");
            if (work) SetWork(h1, true);
		    return;
		    }
        /// <summary>
        /// Removes the main board's CFG and DAT files from the folder; a file that is already
        /// missing is skipped.
        /// </summary>
        public static void DeleteData(String path)
        {
            String path1 = path + "\\T1110.CFG";
            String path2 = path + "\\T1110.DAT";
            if (File.Exists(path1)) File.Delete(path1);
            if (File.Exists(path2)) File.Delete(path2);
        }
        /// <summary>
        /// This mirrors DataSend for the expansion board. The working copies are written to the
        /// A1004 files in the application folder, apart from the main board's files.
        /// </summary>
        public static void DataSendExp(String path)
        {
            if (h_exp == IntPtr.Zero) return;
            String path1 = path + "\\A1004.CFG";
            String path2 = path + "\\A1004.DAT";
            LoadSetupFile(h_exp, path1);
            LoadParamFile(h_exp, path2);
            SaveSetupFile(h_exp, APPLICATIONDIR + "\\A1004.CFG");
            SaveParamFile(h_exp, APPLICATIONDIR + "\\A1004.DAT");
            SetSetup(h_exp);
            SetParam(h_exp);
            return;
        }
        /// <summary>
        /// Ensures backup files exist in the same way as DataReceve, then reads setup and
        /// parameters from the expansion board and saves them into the folder. Unlike DataReceve,
        /// it does not pause the board, and it shows no message when a read or save fails.
        /// </summary>
        public static void DataReceveExp(String path)
        {
            if (h_exp == IntPtr.Zero) return;
            //  backup dei file di Setup e Param
            String path1 = path + "\\A1004.CFG";
            String path2 = path + "\\A1004.DAT";
            if (!File.Exists(path1)) SaveSetupFile(h_exp, path1);
            if (!File.Exists(path2)) SaveParamFile(h_exp, path2);
            if (!File.Exists(path1))
            {
                File.Copy(APPLICATIONDIR + "\\A1004.CFG", path1);
            }
            if (!File.Exists(path2))
            {
                File.Copy(APPLICATIONDIR + "\\A1004.DAT", path2);
            }
            GetSetup(h_exp);
            GetParam(h_exp);
            SaveSetupFile(h_exp, path1);
            SaveParamFile(h_exp, path2);
            return;
        }
        /// <summary>
        /// Removes the expansion board's A1004 pair from the folder, skipping any file that is not
        /// there.
        /// </summary>
        public static void DeleteDataExp(String path)
        {
            String path1 = path + "\\A1004.CFG";
            String path2 = path + "\\A1004.DAT";
            if (File.Exists(path1)) File.Delete(path1);
            if (File.Exists(path2)) File.Delete(path2);
        }
        /// <summary>
        /// Sets the input mask for input num to st on the main board and logs the number and state.
        /// </summary>
        public static void SetMask(Int32 num, Boolean st)
        {
            SetInputMask(h1, (ushort)num, st);
            ReportCmd("SET MASK:" + num.ToString()+ "/" + st.ToString(), true);
            return;
        }
        public static void SetMaskZero(Int32 num, Boolean st)
        {
            // The axis-0 mask bit is set to the requested state st.
            SetInputAxeMask(h1, (ushort)num, 0, st);
            ReportCmd("SET MASK ZERO:" + num.ToString() + "/" + st.ToString(), true);
        }
        /// <summary>
        /// At firmware level 18 or below, each backlash value goes to the board as an axis offset.
        /// Above 18, each value is converted by FloatToLong and written as 4 bytes to a user-data
        /// slot whose address is a base plus the axis index. The board is paused for the write and
        /// then always set back to work, whatever its earlier state.
        /// </summary>
        public static unsafe void SetGioco(float giocoX, float giocoY)
        {
            SetWork(h1, false);
            if (Livello <= 18)
            {
                SetAxisOffset(h1, (short)ASSEX, giocoX);
                SetAxisOffset(h1, (short)ASSEY, giocoY);
            }
            else
            {
                int libera = FloatToLong(h1, (float)giocoX);
                SetDataUser(h1, &libera, 0x11650000 + ASSEX, 4);
                libera = FloatToLong(h1, (float)giocoY);
                SetDataUser(h1, &libera, 0x11650000 + ASSEY, 4);
            }
            SetWork(h1, true);
            ReportCmd("TX_GIOCO:" + giocoX.ToString() + "/" + giocoY.ToString(), true);
            return;
        }
        /// <summary>
        /// The KP values are written only above level 18 and only with an EI0400 or EI0800
        /// sub-board; in every other case nothing reaches the board. The log line is still written
        /// in every case.
        /// </summary>
        public static unsafe void SetKP(int kpx, int kpy)
        {
            if (Livello > 18)
            {
                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP ||
                    _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                {
                    SetWork(h1, false);
                    int libera = kpx;
                    SetDataUser(h1, &libera, 0x11670000 + ASSEX, 4);
                    libera = kpy;
                    SetDataUser(h1, &libera, 0x11670000 + ASSEY, 4);
                    SetWork(h1, true);
                }
            }
            ReportCmd("TX_KP:" + kpx.ToString() + "/" + kpy.ToString(), true);
        }
        /// <summary>
        /// Reads the KP of axis ax from the slot at the KP base plus ax. It returns 0 on an older
        /// level, on another sub-board, or when the read fails, so 0 cannot be told apart from a
        /// stored zero.
        /// </summary>
        public static unsafe int GetKP(int ax)
        {
            int ris = 0;
            if (Livello > 18)
            {
                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP ||
                    _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                {
                    int libera;
                    if (GetDataUser(h1, &libera, 0x11670000 + ax, 4))
                    {
                        ris = libera;
                    }
                }
            }
            return ris;
        }
        /// <summary>
        /// True only when the read succeeds under the same level and sub-board rules and the stored
        /// value is exactly 1; any other value, or a failed read, gives false.
        /// </summary>
        public static unsafe bool GetBackupDone()
        {
            bool ris = false;
            if (Livello > 18)
            {
                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP ||
                    _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                {
                    int libera;
                    if (GetDataUser(h1, &libera, 0x11660000, 4))
                    {
                        ris = libera == 1 ? true : false;
                    }
                }
            }
            return ris;
        }
        /// <summary>
        /// The time is sent in thousandths as a truncated int, so 0.25 becomes 250. It is sent only
        /// on the T1100_6 board with an EI0400 or EI0800 sub-board and a level above 9. In any
        /// other case the call does nothing and logs nothing.
        /// </summary>
        public static unsafe void SetTimeTastatura(float data)
        {
            if (board == TBoardType.BOARDTYPE_T1100_6_EXT_IP)
            {
                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP ||
                    _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                {
                    if (Livello > 9)
                    {
                        int tempo = (int)(data * 1000);
                        SetDataUser(h1, &tempo, 0x10970000, 4);
                    }
                }
            }
        }
        /// <summary>
        /// Returns the stored value under the same level and sub-board rules as GetKP, and 0 when
        /// they are not met or the read fails.
        /// </summary>
        public static unsafe int GetTastaturaCoil()
        {
            int ris = 0;
            if (Livello > 18)
            {
                if (_subBoard == TBoardType.BOARDTYPE_EI0400_EXT_IP ||
                    _subBoard == TBoardType.BOARDTYPE_EI0800_EXT_IP)
                {
                    int libera;
                    if (GetDataUser(h1, &libera, 0x11680000, 4))
                    {
                        ris = libera;
                    }
                }
            }
            return ris;
        }
        /// <summary>
        /// The sign of rag, together with con, chooses which side of the chord the centre lies on.
        /// Each coordinate is multiplied by 100 and truncated toward zero by the int cast.
        /// </summary>
        public static Point Centro_Raggio(Double rag, Double xi, Double xf, Double yi, Double yf, Int16 con)
        {
            // 
            //  Calcola il centro dell'arco
            // 
            //  Parametri	rag	input	(valore assoluto raggio)
            //				xi,yi	input	(posizione iniziale arco)
            //				xf,yf	input	(posizione finale arco)
            //				con		input	(verso dell'arco)
            //				ritorno	(coordinate centro x 100)
            // 
            Double dx, dy, di, bo, r;
            Double Rad;
            Point ris;
            ris = new Point();
            bo = yi; r = yf;
            ris.X = 0;
            ris.Y = 0;
            dx = xf - xi;
            dy = r - bo;
            di = Math.Sqrt((dx * dx) + (dy * dy)) / 2.0;
            // A radius shorter than half the chord is stretched to exactly half the chord, keeping
            // its sign, so 0.5 on a chord of 2 becomes 1. A radius of 0 turns into NaN here, fails
            // the test below, and gives (0,0). The same result comes back when the start and end
            // points are the same, because di is 0.
            if ((rag < di) && (rag > -di)) rag = rag / Math.Abs(rag) * di;
            if ((Rad = rag) < 0) Rad = -Rad;                   // fabs()
            if (((Rad >= di)) && (di > 0))
            {
                Double ca, sa;
                Double a0, ba, c;
                a0 = Math.Atan2(dy, dx);							// angolo della corda rispetto all'asse delle X rads
                // Projecting (dx,dy) onto its own direction gives the chord length, so ba comes to
                // half of it, the same as di. c is then, by Pythagoras, the centre's distance from
                // the chord midpoint.
                ba = ((dx * Math.Cos(a0)) + (dy * Math.Sin(a0))) / 2.0;	// distanza del centro della corda dal centro dell'arco
                c = Math.Sqrt((rag * rag) - (ba * ba));				// coordinata x del centro dell'arco vista con origine sul centro della corda
                if (con == 0) sa = rag / Math.Abs(rag);
                else sa = -rag / Math.Abs(rag);
                // Example: start (0,0), end (2,0), rag 1, con 0. This gives a0=0, ba=1, c=0, sa=1,
                // and a centre of (1,0), returned as X=100, Y=0.
                ca = ba * Math.Cos(a0) - (sa * c * Math.Sin(a0)) + xi;		// x del centro dell'arco
                ris.X = (int)(ca * 100);
                ca = sa * c * Math.Cos(a0) + ba * Math.Sin(a0) + bo;		// y del centro dell'arco
                ris.Y = (int)(ca * 100);
            }
            return ris;
        }
        /// <summary>
        /// Settings 101 to 104 each add one more report type to the mask, building up from commands
        /// to commands, output, input and debug. Any other value clears the mask. The new mask is
        /// returned.
        /// </summary>
        public static UInt32 SetDebug(int settings)
        {
            switch (settings)
            {
                default:
                    fReportMask		= 0;
		            break;
            case 101:
		            fReportMask		= DEF_REPORT_CMD;
		            break;
            case 102:
		            fReportMask		= DEF_REPORT_CMD|DEF_REPORT_OUT;
		            break;
            case 103:
		            fReportMask		= DEF_REPORT_CMD|DEF_REPORT_OUT|DEF_REPORT_INP;
		            break;
            case 104:
		            fReportMask		= DEF_REPORT_CMD|DEF_REPORT_OUT|DEF_REPORT_INP|DEF_REPORT_DBG;
		            break;
	        }
	        return fReportMask;
        }
        /// <summary>
        /// Returns -1 and changes nothing when there is no board handle. Option 1 turns hardware
        /// override 0 off; any other option turns it on.
        /// </summary>
        public static int SetOptions(int options)
	        {
	        if (h1 != IntPtr.Zero)
		        {
		        switch (options)
			        {
                case 1:
					        SetHwOverride(h1, 0, false);
					        break;
                default:
					        SetHwOverride(h1, 0, true);
					        break;
			        }
		        return 0;
		        }
	        else
		        return -1;
	        }
        /// <summary>
        /// Copies the whole tree under spath into dpath, overwriting files that already exist. The
        /// destination folder is created first, each subfolder is copied by a recursive call, and
        /// then the files at this level are copied.
        /// </summary>
        public static void copyFile(string spath, string dpath)
        {
            Directory.CreateDirectory(dpath);
            DirectoryInfo[] dirs;
            FileInfo[] files;
            DirectoryInfo dir;
            dir = new DirectoryInfo(spath);
            dirs = dir.GetDirectories();
            for (int i = 0; i < dirs.Length; i++)
            {
                //Calling the Copydir Function to get all the files in the sub-Directory      
                copyFile(spath + "\\" + dirs[i], dpath + "\\" + dirs[i]);
            }
            files = dir.GetFiles();  //Get all the files in the Current Source Folder
            for (int j = 0; j < files.Length; j++)
            {
                // Copies the file from the Current Source Folder to the Destination Folder
                File.Copy(spath + "\\" + files[j], dpath + "\\" + files[j], true);
            }

        }
        /// <summary>
        /// Every path is built under path, the report files go in the inReport subfolder, and the
        /// main board's working files are T1110.CFG and T1110.DAT. The INI objects are created last
        /// because their constructors take the paths set just above.
        /// </summary>
        public static void Init(string path)
        {
            APPLICATIONDIR = path;
            REPORTDIR       = APPLICATIONDIR + "\\inReport";
            ISOFILE         = REPORTDIR + "\\inQueue.txt";
            CMDFILE         = REPORTDIR + "\\inReport.txt";
            INPFILE         = REPORTDIR + "\\inPrfInp.txt";
            OUTFILE         = REPORTDIR + "\\inPrfOut.txt";
            DBGFILE         = REPORTDIR + "\\inDebug.txt";
            OUTFILERUN = REPORTDIR + "\\inPrfRun.csv";
            POINTFILE = REPORTDIR + "\\inPrfPoint.csv";
            STATISTICFILE = REPORTDIR + "\\statistic.log";
            TRACEFILE       = REPORTDIR + "\\trace.csv";
            BASESTATISTICFILECSV = APPLICATIONDIR + "\\StatisticRecord";
            BASESTATISTICFILECSVSINGLE = APPLICATIONDIR + "\\Statistic";
            STATISTICFILECSV = BASESTATISTICFILECSV + ".csv";
            STATISTICFILECSVSINGLE = BASESTATISTICFILECSVSINGLE + ".csv";
            BASETEMPFILE = APPLICATIONDIR + "\\ISOTEMP";

            cfgFile = APPLICATIONDIR + "\\T1110.CFG";
            parFile = APPLICATIONDIR + "\\T1110.DAT";
            biarcFile = APPLICATIONDIR + "\\BIARC.DAT";
            sistemaFile = APPLICATIONDIR + "\\SISTEMA.DAT";
            configuraFile = APPLICATIONDIR + "\\Settings\\configurazione.dat";
            configuraFileXML = APPLICATIONDIR + "\\Settings\\configurazione.xml";
            correzioniFileXML = APPLICATIONDIR + "\\correzioni.xml";
            pINI_PARAM = new ManagementINI(parFile);
            pINI_CONFIG = new ManagementINI(cfgFile);
            pINI_BIARC = new ManagementINI(biarcFile);
            pINI_STAT = new ManagementINI(beldenoISOClass.STATISTICFILE);
            pINI_SISTEMA = new ManagementINI(beldenoISOClass.sistemaFile);
            pINI_CONFIGURA = new ManagementINI(beldenoISOClass.configuraFile);
        }
        /// <summary>
        /// Sets the same paths and INI objects as Init, but takes the root from the process's
        /// current directory, not from the path argument.
        /// </summary>
        public static void InitDebug(string path)
        {
            APPLICATIONDIR = Directory.GetCurrentDirectory();
            REPORTDIR       = APPLICATIONDIR + "\\inReport";
            ISOFILE         = REPORTDIR + "\\inQueue.txt";
            CMDFILE         = REPORTDIR + "\\inReport.txt";
            INPFILE         = REPORTDIR + "\\inPrfInp.txt";
            OUTFILE         = REPORTDIR + "\\inPrfOut.txt";
            DBGFILE         = REPORTDIR + "\\inDebug.txt";
            OUTFILERUN = REPORTDIR + "\\inPrfRun.csv";
            POINTFILE = REPORTDIR + "\\inPrfPoint.csv";
            STATISTICFILE = REPORTDIR + "\\statistic.log";
            TRACEFILE       = REPORTDIR + "\\trace.csv";
            BASESTATISTICFILECSV = APPLICATIONDIR + "\\StatisticRecord";
            BASESTATISTICFILECSVSINGLE = APPLICATIONDIR + "\\Statistic";
            STATISTICFILECSV = BASESTATISTICFILECSV + ".csv";
            STATISTICFILECSVSINGLE = BASESTATISTICFILECSVSINGLE + ".csv";
            BASETEMPFILE = APPLICATIONDIR + "\\ISOTEMP";

            cfgFile = APPLICATIONDIR + "\\T1110.CFG";
            parFile = APPLICATIONDIR + "\\T1110.DAT";
            biarcFile = APPLICATIONDIR + "\\BIARC.DAT";
            sistemaFile = APPLICATIONDIR + "\\SISTEMA.DAT";
            configuraFile = APPLICATIONDIR + "\\Settings\\configurazione.dat";
            configuraFileXML = APPLICATIONDIR + "\\Settings\\configurazione.xml";
            correzioniFileXML = APPLICATIONDIR + "\\correzioni.xml";
            pINI_PARAM = new ManagementINI(parFile);
            pINI_CONFIG = new ManagementINI(cfgFile);
            pINI_BIARC = new ManagementINI(biarcFile);
            pINI_STAT = new ManagementINI(beldenoISOClass.STATISTICFILE);
            pINI_SISTEMA = new ManagementINI(beldenoISOClass.sistemaFile);
            pINI_CONFIGURA = new ManagementINI(beldenoISOClass.configuraFile);
        }
        #endregion
    }
}
