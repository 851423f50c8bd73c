/*
 * Groups machine settings into section classes whose properties hold no data of their own. Each
 * getter reads, and each setter writes, a member reached through dorvoNix.beldenoISOClass,
 * sometimes one level deeper through ProbeDat or coil. Since no section keeps instance state, any
 * number of section objects alias the same values. Creating a new one neither resets nor snapshots
 * anything. Whatever is assigned last, through any section or directly, is what the next read
 * returns. Setters do no range, sign or consistency checks, so any value of the property's type
 * reaches the shared member unchanged.
 */
using System.Windows.Forms;
using System.Xml.Serialization;

namespace LansaTra
{
    /// <summary>
    /// Every property in these sections stores nothing of its own. Each get and set goes straight
    /// to a field of dorvoNix.beldenoISOClass. An XML load therefore overwrites the live working
    /// values as each element is read, and a save writes out whatever those values are at that
    /// moment.
    /// </summary>
    public class SezBiarco
    {
        /// <summary>
        /// A getter and setter pair compiles only if the types convert implicitly in both
        /// directions. Among built-in numeric types that means the property type must equal the
        /// member's type. Changing the type of one side without the other breaks the build rather
        /// than silently converting.
        /// </summary>
        public double ErroreDistanza
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_dErroreDistanza;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_dErroreDistanza = value;
            }
        }

        public double SogliaLungMin
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_dSogliaLungMin;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_dSogliaLungMin = value;
            }
        }

        /// <summary>
        /// The setter does no range check, so zero and negatives pass straight through. For
        /// example, assigning -1 here stores -1 in m_nDimVision, and the next read from any
        /// SezBiarco returns -1.
        /// </summary>
        public int DimVision
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_nDimVision;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_nDimVision = value;
            }
        }

        public int DimBuffer
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_nDimBuffer;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_nDimBuffer = value;
            }
        }

        /// <summary>
        /// The public name differs from the member it forwards to (SogliaG1 against
        /// m_dSogliaG1Norm). A property-based serializer such as XmlSerializer names its element
        /// after the property. Renaming this property therefore changes the stored name, while
        /// renaming the member does not.
        /// </summary>
        public double SogliaG1
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_dSogliaG1Norm;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_dSogliaG1Norm = value;
            }
        }

        public double SogliaG1Box
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_dSogliaG1Box;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_dSogliaG1Box = value;
            }
        }

        /// <summary>
        /// Backed by m_dRapp, not by a member named after the property. Anyone tracing where this
        /// coefficient is used must search for m_dRapp.
        /// </summary>
        public double CoefficienteAcc
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_dRapp;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_dRapp = value;
            }
        }

        /// <summary>
        /// AngoloMax and AngoloMin are written independently, with no check that min stays below
        /// max. Setting AngoloMin to 30 and then AngoloMax to 10 stores both numbers exactly as
        /// given.
        /// </summary>
        public double AngoloMax
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_Angolo;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_Angolo = value;
            }
        }

        public double AngoloMin
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_AngoloMin;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_AngoloMin = value;
            }
        }

        public double AngoloBiarc
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_AngoloBiArc;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_AngoloBiArc = value;
            }
        }

        /// <summary>
        /// FeedRed and AccRed forward to m_FeedRed and m_AccRed. They are separate doubles, so
        /// changing one leaves the other untouched.
        /// </summary>
        public double FeedRed
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_FeedRed;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_FeedRed = value;
            }
        }

        public double AccRed
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_AccRed;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_AccRed = value;
            }
        }

        /// <summary>
        /// An int, so fractional input cannot be stored here. A double such as 2.7 needs an
        /// explicit cast, which truncates it to 2 before it reaches m_MaxPoint.
        /// </summary>
        public int MaxPoint
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_MaxPoint;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_MaxPoint = value;
            }
        }

        /// <summary>
        /// The property lists its parts in a different order from its member (AccDivBiarcXY against
        /// m_divBiarcAcc, and AccMulBiarcZ against m_mulBiarcAccZ below). Trace uses by the member
        /// names shown in the bodies, not by names built from the property.
        /// </summary>
        public double AccDivBiarcXY
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_divBiarcAcc;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_divBiarcAcc = value;
            }
        }

        public double AccMulBiarcZ
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_mulBiarcAccZ;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_mulBiarcAccZ = value;
            }
        }
    }

    /// <summary>
    /// ISO-section values mixing double, float, int, uint and bool, each matching its member's
    /// type. Float-backed values such as KVelG2G3 carry about seven significant digits, while the
    /// double-backed radii and limits keep about fifteen.
    /// </summary>
    public class SezIso
    {
        /// <summary>
        /// RaggioMin, RaggioMinLimite, RaggioMax and RaggioMaxCorre each write their own member
        /// with no ordering check. A minimum larger than a maximum is stored as given.
        /// </summary>
        public double RaggioMin
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_RaggioMin;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_RaggioMin = value;
            }
        }

        public double RaggioMaxCorre
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_RaggioMaxCorre;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_RaggioMaxCorre = value;
            }
        }

        public double RaggioMinLimite
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_RaggioMinLimite;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_RaggioMinLimite = value;
            }
        }

        public double RaggioMax
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_RaggioMax;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_RaggioMax = value;
            }
        }

        /// <summary>
        /// LimiteFeedMin reads and writes m_FeedMin. The member carries no "Limite" in its name.
        /// </summary>
        public double LimiteFeedMin
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_FeedMin;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_FeedMin = value;
            }
        }

        /// <summary>
        /// The G1 and G0 limits are two distinct doubles, m_G1Limit and m_G0Limit. A value assigned
        /// to one never affects the other.
        /// </summary>
        public double LimiteG1acc
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_G1Limit;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_G1Limit = value;
            }
        }

        public double LimiteG0acc
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_G0Limit;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_G0Limit = value;
            }
        }

       /// <summary>
       /// A uint, so only 0 to 4294967295 can be assigned. A negative int needs an explicit cast,
       /// which in an unchecked context wraps -1 to 4294967295 before it reaches m_attesaISO.
       /// </summary>
       public uint AttesaIstruzioni
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_attesaISO;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_attesaISO = value;
            }
        }

        /// <summary>
        /// KVelG2G3, KVelG2G3Norm and KVelG2G3M56 are three separate float members. Setting the
        /// plain one does not propagate to the Norm or M56 variants.
        /// </summary>
        public float KVelG2G3
        {
            get
            {
                return dorvoNix.beldenoISOClass.KVelG2G3;
            }
            set
            {
                dorvoNix.beldenoISOClass.KVelG2G3 = value;
            }
        }

        public float KVelG2G3Norm
        {
            get
            {
                return dorvoNix.beldenoISOClass.KVelG2G3Norm;
            }
            set
            {
                dorvoNix.beldenoISOClass.KVelG2G3Norm = value;
            }
        }

        public float IsoLinePack
        {
            get
            {
                return dorvoNix.beldenoISOClass.fIsoLinePack;
            }
            set
            {
                dorvoNix.beldenoISOClass.fIsoLinePack = value;
            }
        }

        public float ZeroVelNorm
        {
            get
            {
                return dorvoNix.beldenoISOClass.ZeroVelNorm;
            }
            set
            {
                dorvoNix.beldenoISOClass.ZeroVelNorm = value;
            }
        }

        /// <summary>
        /// Backed by CoeffAccM56, a float. It is distinct from the double CoefficienteAcc in
        /// SezBiarco, so the two coefficients keep different precision and storage.
        /// </summary>
        public float CoefficienteAccM56
        {
            get
            {
                return dorvoNix.beldenoISOClass.CoeffAccM56;
            }
            set
            {
                dorvoNix.beldenoISOClass.CoeffAccM56 = value;
            }
        }

        public float ZeroVelM56
        {
            get
            {
                return dorvoNix.beldenoISOClass.ZeroVelM56;
            }
            set
            {
                dorvoNix.beldenoISOClass.ZeroVelM56 = value;
            }
        }

        public float KVelG2G3M56
        {
            get
            {
                return dorvoNix.beldenoISOClass.KVelG2G3M56;
            }
            set
            {
                dorvoNix.beldenoISOClass.KVelG2G3M56 = value;
            }
        }

        /// <summary>
        /// The public name is LabelBarc, while the member is fLabelBiarc. Code or files addressing
        /// this setting by property name must keep the LabelBarc spelling.
        /// </summary>
        public bool LabelBarc
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLabelBiarc;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLabelBiarc = value;
            }
        }

        /// <summary>
        /// The property spelling LookaheadG2G3Lenght is what a property-based serializer writes.
        /// Correcting the spelling would change that name, while the member fLookaHeadG2G3Len stays
        /// the same.
        /// </summary>
        public float LookaheadG2G3Lenght
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLookaHeadG2G3Len;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLookaHeadG2G3Len = value;
            }
        }

        public float LookaheadG2G3Angle
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLookaHeadG2G3Ang;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLookaHeadG2G3Ang = value;
            }
        }

        /// <summary>
        /// Stored as int rather than bool, so it can hold any integer, not just on and off.
        /// EnableLookaheadSoft right after it is a true bool backed by lookaheadModeSoft.
        /// </summary>
        public int EnableLookahead
        {
            get
            {
                return dorvoNix.beldenoISOClass.fEnableLookahead;
            }
            set
            {
                dorvoNix.beldenoISOClass.fEnableLookahead = value;
            }
        }

        public bool EnableLookaheadSoft
        {
            get
            {
                return dorvoNix.beldenoISOClass.lookaheadModeSoft;
            }
            set
            {
                dorvoNix.beldenoISOClass.lookaheadModeSoft = value;
            }
        }

        /// <summary>
        /// The lookahead tuning values from here to LookaheadRagMin are ints. A fractional setting
        /// such as 2.7 can only arrive through a cast that truncates it to 2.
        /// </summary>
        public int LookaheadTanMin
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLookaheadTanMin;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLookaheadTanMin = value;
            }
        }

        public int LookaheadAngle
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLookaheadAngle;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLookaheadAngle = value;
            }
        }

        public int LookaheadAngleZero
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLookaheadAngleZero;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLookaheadAngleZero = value;
            }
        }

        public int LookaheadStep
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLookaheadStep;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLookaheadStep = value;
            }
        }

        public int LookaheadArcMult
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLookaheadArcMult;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLookaheadArcMult = value;
            }
        }

        public int LookaheadMinRap
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLookaheadMinRap;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLookaheadMinRap = value;
            }
        }

        public int LookaheadPercMin
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLookaheadPercMin;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLookaheadPercMin = value;
            }
        }

        /// <summary>
        /// LookaheadRagMin, an int, is separate from the double RaggioMin above. Neither one limits
        /// the other.
        /// </summary>
        public int LookaheadRagMin
        {
            get
            {
                return dorvoNix.beldenoISOClass.fLookaheadRagMin;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLookaheadRagMin = value;
            }
        }

        // 09/01/2013 : aggiungo parametro limite massimo offset dinamico
        public float LimiteOffsetLdinamico
        {
            // A float with no check against OffsetL in SezLama or against any other member.
            // Whatever limit is assigned is stored in fLimiteOffsetLdinamico as is.
            get
            {
                return dorvoNix.beldenoISOClass.fLimiteOffsetLdinamico;
            }
            set
            {
                dorvoNix.beldenoISOClass.fLimiteOffsetLdinamico = value;
            }
        }

    }

    /// <summary>
    /// Blade section: two offsets, two reversal corrections and two X/Y gains, each a float. Each
    /// one forwards to its own top-level member.
    /// </summary>
    public class SezLama
    {
        public float OffsetL
        {
            get
            {
                return dorvoNix.beldenoISOClass.OffsetL;
            }
            set
            {
                dorvoNix.beldenoISOClass.OffsetL = value;
            }
        }

        public float OffsetT
        {
            get
            {
                return dorvoNix.beldenoISOClass.OffsetT;
            }
            set
            {
                dorvoNix.beldenoISOClass.OffsetT = value;
            }
        }

        /// <summary>
        /// Named as a reversal correction but backed by OffsetX, with CorrezioneInversioneY backed
        /// by OffsetY. Together with OffsetL and OffsetT, these are four independent members.
        /// </summary>
        public float CorrezioneInversioneX
        {
            get
            {
                return dorvoNix.beldenoISOClass.OffsetX;
            }
            set
            {
                dorvoNix.beldenoISOClass.OffsetX = value;
            }
        }

        public float CorrezioneInversioneY
        {
            get
            {
                return dorvoNix.beldenoISOClass.OffsetY;
            }
            set
            {
                dorvoNix.beldenoISOClass.OffsetY = value;
            }
        }

        /// <summary>
        /// KpLama_X and KpLama_Y write KpxLama and KpyLama. They are separate from KpFresa_X and
        /// KpFresa_Y in SezFresa, which use KpxFresa and KpyFresa.
        /// </summary>
        public float KpLama_X
        {
            get
            {
                return dorvoNix.beldenoISOClass.KpxLama;
            }
            set
            {
                dorvoNix.beldenoISOClass.KpxLama = value;
            }
        }

        public float KpLama_Y
        {
            get
            {
                return dorvoNix.beldenoISOClass.KpyLama;
            }
            set
            {
                dorvoNix.beldenoISOClass.KpyLama = value;
            }
        }
    }

    /// <summary>
    /// Pump flags and inputs. Some are ints (CheckPompaOn, En2ndPompa) that can hold any integer,
    /// while CheckTermicoPompa is a bool.
    /// </summary>
    public class SezFlags
    {
        public int CheckPompaOn
        {
            get
            {
                return dorvoNix.beldenoISOClass.fPompaOn;
            }
            set
            {
                dorvoNix.beldenoISOClass.fPompaOn = value;
            }
        }

        public int En2ndPompa
        {
            get
            {
                return dorvoNix.beldenoISOClass.f2ndPompa;
            }
            set
            {
                dorvoNix.beldenoISOClass.f2ndPompa = value;
            }
        }

        /// <summary>
        /// Time2ndPompa is an int written to fTime2ndPompa independently of En2ndPompa. A time can
        /// be stored whether or not the second pump flag is set.
        /// </summary>
        public int Time2ndPompa
        {
            get
            {
                return dorvoNix.beldenoISOClass.fTime2ndPompa;
            }
            set
            {
                dorvoNix.beldenoISOClass.fTime2ndPompa = value;
            }
        }

        public bool CheckTermicoPompa
        {
            get
            {
                return dorvoNix.beldenoISOClass.fTermicoPompa;
            }
            set
            {
                dorvoNix.beldenoISOClass.fTermicoPompa = value;
            }
        }

        /// <summary>
        /// The two input numbers forward to nTermicoPompa and selPompa. No check keeps them
        /// different from each other or within any input count.
        /// </summary>
        public int InputTermicoPompa
        {
            get
            {
                return dorvoNix.beldenoISOClass.nTermicoPompa;
            }
            set
            {
                dorvoNix.beldenoISOClass.nTermicoPompa = value;
            }
        }

        public int InputSelettorePompa
        {
            get
            {
                return dorvoNix.beldenoISOClass.selPompa;
            }
            set
            {
                dorvoNix.beldenoISOClass.selPompa = value;
            }
        }
    }

    /// <summary>
    /// Belt section: Tipo goes to TipoTappeto and Park goes to ParkTappeto. OffsetPark alone uses a
    /// member with the XML suffix, OffsetParkTappetoXML.
    /// </summary>
    public class SezTappeto
    {
        public int Tipo
        {
            get
            {
                return dorvoNix.beldenoISOClass.TipoTappeto;
            }
            set
            {
                dorvoNix.beldenoISOClass.TipoTappeto = value;
            }
        }

        public float Park
        {
            get
            {
                return dorvoNix.beldenoISOClass.ParkTappeto;
            }
            set
            {
                dorvoNix.beldenoISOClass.ParkTappeto = value;
            }
        }

        public float OffsetPark
        {
            get
            {
                return dorvoNix.beldenoISOClass.OffsetParkTappetoXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.OffsetParkTappetoXML = value;
            }
        }
    }

    /// <summary>
    /// Load-cycle values backed by the members with the XML suffix. SezCaricoCorre exposes the same
    /// property names over the _corre members, so the two sections never share storage despite
    /// identical names.
    /// </summary>
    public class SezCarico
    {
        public float QuotaCarico
        {
            get
            {
                return dorvoNix.beldenoISOClass.QtaCaricoXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.QtaCaricoXML = value;
            }
        }

        public float QuotaRilascio
        {
            get
            {
                return dorvoNix.beldenoISOClass.QtaScaricoXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.QtaScaricoXML = value;
            }
        }

        /// <summary>
        /// QuotaTappeto forwards to QtaDeltaCXML, not to a member named after the belt.
        /// </summary>
        public float QuotaTappeto
        {
            get
            {
                return dorvoNix.beldenoISOClass.QtaDeltaCXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.QtaDeltaCXML = value;
            }
        }

        /// <summary>
        /// InerziaSensore forwards to InibitTimeXML. The property name and the member name describe
        /// the same int differently.
        /// </summary>
        public int InerziaSensore
        {
            get
            {
                return dorvoNix.beldenoISOClass.InibitTimeXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.InibitTimeXML = value;
            }
        }

        public int TempoDiscesa
        {
            get
            {
                return dorvoNix.beldenoISOClass.TempoDiscesaXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.TempoDiscesaXML = value;
            }
        }

        public int TempoVuotoON
        {
            get
            {
                return dorvoNix.beldenoISOClass.TempoVuotoOnXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.TempoVuotoOnXML = value;
            }
        }

        public int TempoVuotoOFF
        {
            get
            {
                return dorvoNix.beldenoISOClass.TempoVuotoOffXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.TempoVuotoOffXML = value;
            }
        }

        /// <summary>
        /// A long, so it accepts values beyond the int range used by the other times in this
        /// section. It is stored in timeOutCicloXML unchanged.
        /// </summary>
        public long TimeOutCiclo
        {
            get
            {
                return dorvoNix.beldenoISOClass.timeOutCicloXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.timeOutCicloXML = value;
            }
        }

        public float AvanzamentoX
        {
            get
            {
                return dorvoNix.beldenoISOClass.VelCaricoXXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.VelCaricoXXML = value;
            }
        }

        public float AvanzamentoC
        {
            get
            {
                return dorvoNix.beldenoISOClass.VelCaricoCXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.VelCaricoCXML = value;
            }
        }

        /// <summary>
        /// The tM... timings are shorts holding -32768 to 32767. A larger int needs a cast, and in
        /// an unchecked context 40000 becomes -25536.
        /// </summary>
        public short TempoPrelievoAlto
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM100XML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM100XML = value;
            }
        }

        public short TempoPrelievoBasso
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM101XML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM101XML = value;
            }
        }


        public short TempoBasculanteRiposo
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM102XML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM102XML = value;
            }
        }

        public short TempoBasculanteLavoro
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM103XML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM103XML = value;
            }
        }

        public short TempoOffVenturiVuoto
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM104XML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM104XML = value;
            }
        }

        public short TempoOnVenturiVuoto
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM105XML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM105XML = value;
            }
        }

        /// <summary>
        /// TempoDopoOnVenturiVuoto maps to tM105bXML, between tM105XML and tM106XML. The member
        /// sequence then jumps from tM107XML to tM110XML, so the property names, not the suffixes,
        /// identify each timing.
        /// </summary>
        public short TempoDopoOnVenturiVuoto
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM105bXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM105bXML = value;
            }
        }

        public short TempoOffVenturiSoffio
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM106XML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM106XML = value;
            }
        }

        public short TempoOnVenturiSoffio
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM107XML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM107XML = value;
            }
        }

        public short TempoOffSoffio
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM110XML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM110XML = value;
            }
        }

        public short TempoOnSoffio
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM111XML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM111XML = value;
            }
        }

        /// <summary>
        /// ExtraTempoInversione, a short, is backed by tM200InvXML. It is distinct from
        /// TempoInversioneC in SezScarico, which is a float backed by TempoInvExtraScarico.
        /// </summary>
        public short ExtraTempoInversione
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM200InvXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM200InvXML = value;
            }
        }

        /// <summary>
        /// DeltaQuotaCarico writes DeltaQtaCaricoXML and is not derived from QuotaCarico. Both are
        /// stored exactly as assigned.
        /// </summary>
        public float DeltaQuotaCarico
        {
            get
            {
                return dorvoNix.beldenoISOClass.DeltaQtaCaricoXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.DeltaQtaCaricoXML = value;
            }
        }
    }

    /// <summary>
    /// Unload section. LunghezzaTappeto uses LunghTappeto without an XML suffix, while AvanzamentoC
    /// uses VelScaricoCXML. SezScaricoCorre offers only AvanzamentoC, over VelScaricoC_corre.
    /// </summary>
    public class SezScarico
    {
        public float LunghezzaTappeto
        {
            get
            {
                return dorvoNix.beldenoISOClass.LunghTappeto;
            }
            set
            {
                dorvoNix.beldenoISOClass.LunghTappeto = value;
            }
        }

        public float AvanzamentoC
        {
            get
            {
                return dorvoNix.beldenoISOClass.VelScaricoCXML;
            }
            set
            {
                dorvoNix.beldenoISOClass.VelScaricoCXML = value;
            }
        }

        /// <summary>
        /// AvanzamentoExtraC forwards to ExtraScarico and TempoInversioneC to TempoInvExtraScarico.
        /// Both are floats set independently.
        /// </summary>
        public float AvanzamentoExtraC
        {
            get
            {
                return dorvoNix.beldenoISOClass.ExtraScarico;
            }
            set
            {
                dorvoNix.beldenoISOClass.ExtraScarico = value;
            }
        }

        public float TempoInversioneC
        {
            get
            {
                return dorvoNix.beldenoISOClass.TempoInvExtraScarico;
            }
            set
            {
                dorvoNix.beldenoISOClass.TempoInvExtraScarico = value;
            }
        }
    }

    /// <summary>
    /// Probe section. The first six properties reach into ProbeDat, while TempoImpegnoMicro reads
    /// m_TempoImpegnoMicro directly on beldenoISOClass.
    /// </summary>
    public class SezTastatura
    {
        public short Direz_ON
        {
            get
            {
                return dorvoNix.beldenoISOClass.ProbeDat.senso_on;
            }
            set
            {
                // Writes through ProbeDat, so the value lands in whatever ProbeDat refers to or
                // contains at the time of the call. If ProbeDat is a struct, it must be a field,
                // because assigning a member of a struct returned by a property does not compile.
                dorvoNix.beldenoISOClass.ProbeDat.senso_on = value;
            }
        }

        public double Feed_ON
        {
            get
            {
                return dorvoNix.beldenoISOClass.ProbeDat.vel_on;
            }
            set
            {
                dorvoNix.beldenoISOClass.ProbeDat.vel_on = value;
            }
        }

        public short Direz_OFF
        {
            get
            {
                return dorvoNix.beldenoISOClass.ProbeDat.senso_off;
            }
            set
            {
                dorvoNix.beldenoISOClass.ProbeDat.senso_off = value;
            }
        }

        public double Feed_OFF
        {
            get
            {
                return dorvoNix.beldenoISOClass.ProbeDat.vel_off;
            }
            set
            {
                dorvoNix.beldenoISOClass.ProbeDat.vel_off = value;
            }
        }

        /// <summary>
        /// N_Input and Mask_Input are shorts forwarded to inp and mask. No relation between the
        /// input number and the mask is enforced.
        /// </summary>
        public short N_Input
        {
            get
            {
                return dorvoNix.beldenoISOClass.ProbeDat.inp;
            }
            set
            {
                dorvoNix.beldenoISOClass.ProbeDat.inp = value;
            }
        }

        public short Mask_Input
        {
            get
            {
                return dorvoNix.beldenoISOClass.ProbeDat.mask;
            }
            set
            {
                dorvoNix.beldenoISOClass.ProbeDat.mask = value;
            }
        }

        /// <summary>
        /// Bypasses ProbeDat. Replacing or changing ProbeDat leaves this value untouched.
        /// </summary>
        public float TempoImpegnoMicro
        {
            get
            {
                return dorvoNix.beldenoISOClass.m_TempoImpegnoMicro;
            }
            set
            {
                dorvoNix.beldenoISOClass.m_TempoImpegnoMicro = value;
            }
        }

    }

    /// <summary>
    /// Spindle section. The speeds, gains, waits and enable flags each forward to a top-level
    /// member of beldenoISOClass.
    /// </summary>
    public class SezFresa
    {
        public float TempoRaffreddamentoOFF
        {
            get
            {
                return dorvoNix.beldenoISOClass.TempoRaffreddamentoOFF;
            }
            set
            {
                dorvoNix.beldenoISOClass.TempoRaffreddamentoOFF = value;
            }
        }

        /// <summary>
        /// GiriMandrinoMin and GiriMaxMandrino write GiriMinFresa and GiriMaxFresa with no check
        /// that min stays below max. PointMaxMandrino in between writes PointMaxFresa.
        /// </summary>
        public float GiriMandrinoMin
        {
            get
            {
                return dorvoNix.beldenoISOClass.GiriMinFresa;
            }
            set
            {
                dorvoNix.beldenoISOClass.GiriMinFresa = value;
            }
        }

        public float PointMaxMandrino
        {
            get
            {
                return dorvoNix.beldenoISOClass.PointMaxFresa;
            }
            set
            {
                dorvoNix.beldenoISOClass.PointMaxFresa = value;
            }
        }

        public float GiriMaxMandrino
        {
            get
            {
                return dorvoNix.beldenoISOClass.GiriMaxFresa;
            }
            set
            {
                dorvoNix.beldenoISOClass.GiriMaxFresa = value;
            }
        }


        public float TempoAttesa
        {
            get
            {
                return dorvoNix.beldenoISOClass.TempoAttesaFresa;
            }
            set
            {
                dorvoNix.beldenoISOClass.TempoAttesaFresa = value;
            }
        }

        public float TempoFresaOff
        {
            get
            {
                return dorvoNix.beldenoISOClass.TempoFresaOff;
            }
            set
            {
                dorvoNix.beldenoISOClass.TempoFresaOff = value;
            }
        }

        public float KpFresa_X
        {
            get
            {
                return dorvoNix.beldenoISOClass.KpxFresa;
            }
            set
            {
                dorvoNix.beldenoISOClass.KpxFresa = value;
            }
        }

        public float KpFresa_Y
        {
            get
            {
                return dorvoNix.beldenoISOClass.KpyFresa;
            }
            set
            {
                dorvoNix.beldenoISOClass.KpyFresa = value;
            }
        }

        /// <summary>
        /// Inverter_OK_Disable and Mandrino_Riposo_Mask are bools backed by inverterOkDisable and
        /// mandRiposoMask. The underscores in the public names appear only on the property side.
        /// </summary>
        public bool Inverter_OK_Disable
        {
            get
            {
                return dorvoNix.beldenoISOClass.inverterOkDisable;
            }
            set
            {
                dorvoNix.beldenoISOClass.inverterOkDisable = value;
            }
        }

        public bool Mandrino_Riposo_Mask
        {
            get
            {
                return dorvoNix.beldenoISOClass.mandRiposoMask;
            }
            set
            {
                dorvoNix.beldenoISOClass.mandRiposoMask = value;
            }
        }

        // 30/03/2012 : aggiunta uscita analogica mandrino
        public int AnalogicaOut
        {
            // An int forwarded to NumAnalog. Any integer is accepted, including zero and
            // negatives.
            get
            {
                return dorvoNix.beldenoISOClass.NumAnalog;
            }
            set
            {
                dorvoNix.beldenoISOClass.NumAnalog = value;
            }
        }
    }

    // 21/11/2011 aggiunta frame per debug
    public class SezDebug
    {
        /// <summary>
        /// Debug section. Debug is an int stored in DebugMode, and the other two are bool flags.
        /// </summary>
        public int Debug
        {
            get
            {
                return dorvoNix.beldenoISOClass.DebugMode;
            }
            set
            {
                dorvoNix.beldenoISOClass.DebugMode = value;
            }
        }

        public bool DebugConnect
        {
            get
            {
                return dorvoNix.beldenoISOClass.fDebugConnect;
            }
            set
            {
                dorvoNix.beldenoISOClass.fDebugConnect = value;
            }
        }

        /// <summary>
        /// Backed by fReportHinstory. The member spelling differs from the property name and must
        /// be used as it stands when tracing the flag.
        /// </summary>
        public bool HistoryReportEnable
        {
            get
            {
                return dorvoNix.beldenoISOClass.fReportHinstory;
            }
            set
            {
                dorvoNix.beldenoISOClass.fReportHinstory = value;
            }
        }
    }

    /// <summary>
    /// Coil section. Each property reaches one level deeper through coil and is a ushort, so only 0
    /// to 65535 can be assigned.
    /// </summary>
    public class SezCoil
    {
        public ushort TolleranzaPeso
        {
            get
            {
                // Goes through coil on each access, so the current coil is the one read or
                // written. If coil is a struct, it must be a field for this setter to compile.
                return dorvoNix.beldenoISOClass.coil.fTolleranzaPeso;
            }
            set
            {
                dorvoNix.beldenoISOClass.coil.fTolleranzaPeso = value;
            }
        }

        public ushort RampaPeso
        {
            get
            {
                return dorvoNix.beldenoISOClass.coil.fRampaPeso;
            }
            set
            {
                dorvoNix.beldenoISOClass.coil.fRampaPeso = value;
            }
        }

        public ushort TempoControlloPeso
        {
            get
            {
                return dorvoNix.beldenoISOClass.coil.fTempoControlloPeso;
            }
            set
            {
                dorvoNix.beldenoISOClass.coil.fTempoControlloPeso = value;
            }
        }

        public ushort CorrezioneMantenimentoPeso
        {
            get
            {
                return dorvoNix.beldenoISOClass.coil.fCorrezioneMantenimentoPeso;
            }
            set
            {
                dorvoNix.beldenoISOClass.coil.fCorrezioneMantenimentoPeso = value;
            }
        }

        public ushort TempoStabilizzazioneQuota
        {
            get
            {
                return dorvoNix.beldenoISOClass.coil.fTempoStabilQuota;
            }
            set
            {
                dorvoNix.beldenoISOClass.coil.fTempoStabilQuota = value;
            }
        }

        /// <summary>
        /// En_RealADC is an enable kept as a ushort. It can therefore hold any value from 0 to
        /// 65535, not only on and off.
        /// </summary>
        public ushort En_RealADC
        {
            get
            {
                return dorvoNix.beldenoISOClass.coil.fRealAdc;
            }
            set
            {
                dorvoNix.beldenoISOClass.coil.fRealAdc = value;
            }
        }

        public ushort ScalaADC
        {
            get
            {
                return dorvoNix.beldenoISOClass.coil.fScalaAdc;
            }
            set
            {
                dorvoNix.beldenoISOClass.coil.fScalaAdc = value;
            }
        }

        /// <summary>
        /// The property name scalaPWM starts in lower case, unlike ScalaADC. A property-based
        /// serializer keeps that case in the element name.
        /// </summary>
        public ushort scalaPWM
        {
            get
            {
                return dorvoNix.beldenoISOClass.coil.fScalaPwm;
            }
            set
            {
                dorvoNix.beldenoISOClass.coil.fScalaPwm = value;
            }
        }


    }

    // 02/12/2011 : Sezione aggiunta...gestione correndo
    public class SezCaricoCorre
    {
        /// <summary>
        /// Same property names as SezCarico, but backed by the _corre members. Setting
        /// SezCaricoCorre.QuotaCarico to 5 leaves SezCarico.QuotaCarico reading whatever
        /// QtaCaricoXML holds.
        /// </summary>
        public float QuotaCarico
        {
            get
            {
                return dorvoNix.beldenoISOClass.QtaCarico_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.QtaCarico_corre = value;
            }
        }

        public float QuotaRilascio
        {
            get
            {
                return dorvoNix.beldenoISOClass.QtaScarico_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.QtaScarico_corre = value;
            }
        }

        public float QuotaTappeto
        {
            get
            {
                return dorvoNix.beldenoISOClass.QtaDeltaC_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.QtaDeltaC_corre = value;
            }
        }

        public int InerziaSensore
        {
            get
            {
                return dorvoNix.beldenoISOClass.InibitTime_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.InibitTime_corre = value;
            }
        }

        public int TempoDiscesa
        {
            get
            {
                return dorvoNix.beldenoISOClass.TempoDiscesa_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.TempoDiscesa_corre = value;
            }
        }

        public int TempoVuotoON
        {
            get
            {
                return dorvoNix.beldenoISOClass.TempoVuotoOn_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.TempoVuotoOn_corre = value;
            }
        }

        public int TempoVuotoOFF
        {
            get
            {
                return dorvoNix.beldenoISOClass.TempoVuotoOff_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.TempoVuotoOff_corre = value;
            }
        }

        /// <summary>
        /// A long backed by timeOutCiclo_corre, separate from timeOutCicloXML used by SezCarico.
        /// </summary>
        public long TimeOutCiclo
        {
            get
            {
                return dorvoNix.beldenoISOClass.timeOutCiclo_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.timeOutCiclo_corre = value;
            }
        }

        public float AvanzamentoX
        {
            get
            {
                return dorvoNix.beldenoISOClass.VelCaricoX_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.VelCaricoX_corre = value;
            }
        }

        public float AvanzamentoC
        {
            get
            {
                return dorvoNix.beldenoISOClass.VelCaricoC_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.VelCaricoC_corre = value;
            }
        }

        /// <summary>
        /// The _corre timings are shorts with the same -32768 to 32767 range as the XML-suffixed
        /// ones. tM105b_corre and the jump from tM107_corre to tM110_corre follow the same pattern.
        /// </summary>
        public short TempoPrelievoAlto
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM100_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM100_corre = value;
            }
        }

        public short TempoPrelievoBasso
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM101_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM101_corre = value;
            }
        }


        public short TempoBasculanteRiposo
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM102_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM102_corre = value;
            }
        }

        public short TempoBasculanteLavoro
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM103_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM103_corre = value;
            }
        }

        public short TempoOffVenturiVuoto
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM104_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM104_corre = value;
            }
        }

        public short TempoOnVenturiVuoto
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM105_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM105_corre = value;
            }
        }

        public short TempoDopoOnVenturiVuoto
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM105b_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM105b_corre = value;
            }
        }

        public short TempoOffVenturiSoffio
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM106_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM106_corre = value;
            }
        }

        public short TempoOnVenturiSoffio
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM107_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM107_corre = value;
            }
        }

        public short TempoOffSoffio
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM110_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM110_corre = value;
            }
        }

        public short TempoOnSoffio
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM111_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM111_corre = value;
            }
        }

        public short ExtraTempoInversione
        {
            get
            {
                return dorvoNix.beldenoISOClass.tM200Inv_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.tM200Inv_corre = value;
            }
        }

        /// <summary>
        /// DeltaQuotaCarico writes DeltaQtaCarico_corre and is independent of QuotaCarico in this
        /// section.
        /// </summary>
        public float DeltaQuotaCarico
        {
            get
            {
                return dorvoNix.beldenoISOClass.DeltaQtaCarico_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.DeltaQtaCarico_corre = value;
            }
        }
    };

    /// <summary>
    /// Holds only AvanzamentoC, over VelScaricoC_corre. Belt length, extra advance and inversion
    /// time exist only in SezScarico, over the shared members.
    /// </summary>
    public class SezScaricoCorre
    {
        public float AvanzamentoC
        {
            get
            {
                return dorvoNix.beldenoISOClass.VelScaricoC_corre;
            }
            set
            {
                dorvoNix.beldenoISOClass.VelScaricoC_corre = value;
            }
        }
    };
}
