/*
 * Defines the settings sections of a machine as plain classes whose public read-write properties
 * XmlSerializer writes as child elements named after each property. Configurazione gathers those
 * sections under fixed element names and adds a Matricola attribute; GlobalConfig keeps a list of
 * them and reads or writes the whole list as a single XML file. Load gives back an empty
 * GlobalConfig when the file is missing and otherwise deserializes it; Save overwrites the file.
 * Renaming a property renames its element, so a file written earlier loses that value when read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;

namespace SoltaTix
{
    /// <summary>
    /// With no attributes on the properties, each element name equals the property name; an element
    /// missing from the file leaves its property at zero.
    /// </summary>
    public class SezBiarco
    {
        public double ErroreDistanza { get; set; }
        public double SogliaLungMin { get; set; }
        public int DimVision { get; set; }
        public int DimBuffer { get; set; }
        public double SogliaG1 { get; set; }
        public double SogliaG1Box { get; set; }
        public double CoefficienteAcc { get; set; }
        public double AngoloMax { get; set; }
        public double AngoloMin { get; set; }
        public double AngoloBiarc { get; set; }
        public double FeedRed { get; set; }
        public double AccRed { get; set; }
        public int MaxPoint { get; set; }
        public double AccDivBiarcXY { get; set; }
        public double AccMulBiarcZ { get; set; }
    }
    public class SezIso
    {
        public double RaggioMin { get; set; }
        public double RaggioMaxCorre { get; set; }
        public double RaggioMinLimite { get; set; }
        public double RaggioMax { get; set; }
        public double LimiteFeedMin { get; set; }
        public double LimiteG1acc { get; set; }
        public double LimiteG0acc { get; set; }
        /// <summary>
        /// Being a uint, a negative value in the file makes deserialization fail rather than wrap
        /// around.
        /// </summary>
        public uint AttesaIstruzioni { get; set; }
        public float KVelG2G3 { get; set; }
        public float KVelG2G3Norm { get; set; }
        public float IsoLinePack { get; set; }
        public float ZeroVelNorm { get; set; }
        public float CoefficienteAccM56 { get; set; }
        public float ZeroVelM56 { get; set; }
        public float KVelG2G3M56 { get; set; }
        /// <summary>
        /// XmlSerializer writes bool values as true or false and on reading also accepts 1 and 0.
        /// </summary>
        public bool LabelBarc { get; set; }
        public float LookaheadG2G3Lenght { get; set;}
        public float LookaheadG2G3Angle { get; set;}
        public int EnableLookahead { get; set;}
        public bool EnableLookaheadSoft { get; set;}
        public int LookaheadTanMin{ get; set;}
        public int LookaheadAngle{ get; set;}
        public int LookaheadAngleZero{ get; set;}
        public int LookaheadStep{ get; set;}
        public int LookaheadArcMult{ get; set;}
        public int LookaheadMinRap{ get; set;}
        public int LookaheadPercMin{ get; set;}
        public int LookaheadRagMin{ get; set;}
        public float LimiteOffsetLdinamico{get;set;}
    }
    public class SezLama
    {
        public float OffsetL { get; set; }
        public float OffsetT { get; set; }
        public float CorrezioneInversioneX { get; set; }
        public float CorrezioneInversioneY { get; set; }
        public float KpLama_X { get; set; } 
        public float KpLama_Y { get; set; } 
    }
    public class SezFlags
    {
        public int CheckPompaOn { get; set; }
        public int En2ndPompa { get; set; }      // 1 per la seconda pompa, 0 per la prima
        public int Time2ndPompa { get; set;}    //espresso in helloTime
        /// <summary>
        /// Saved as true or false, but a file that holds 1 or 0 here still reads correctly, because
        /// XML booleans accept both forms.
        /// </summary>
        public bool CheckTermicoPompa { get; set;}        //1 check termico abilitato, 0 nessun check.
        public int InputTermicoPompa { get; set;}
        public int InputSelettorePompa { get; set; }
    }
    public class SezTappeto
    {
        public int Tipo { get; set; }
        public float Park { get; set; }
        public float OffsetPark { get; set; }
    }
    /// <summary>
    /// The short properties hold only -32768 to 32767; a larger number in the file makes the whole
    /// deserialization fail.
    /// </summary>
    public class SezCarico
    {
        public float QuotaCarico { get; set; }
        public float QuotaRilascio { get; set; }
        public float QuotaTappeto { get; set; }
        public int InerziaSensore { get; set; }
        public int TempoDiscesa { get; set; }
        public int TempoVuotoON { get; set; }
        public int TempoVuotoOFF { get; set; }
        public long TimeOutCiclo { get; set; }
        public float AvanzamentoX { get; set; }
        public float AvanzamentoC { get; set; }
        public short TempoPrelievoAlto { get; set; }
        public short TempoPrelievoBasso { get; set; }
        public short TempoBasculanteRiposo { get; set; }
        public short TempoBasculanteLavoro { get; set; }
        public short TempoOffVenturiVuoto { get; set; }
        public short TempoOnVenturiVuoto { get; set; }
        public short TempoDopoOnVenturiVuoto { get; set; }
        public short TempoOffVenturiSoffio { get; set; }
        public short TempoOnVenturiSoffio { get; set; }
        public short TempoOffSoffio { get; set; }
        public short TempoOnSoffio { get; set; }
        public short ExtraTempoInversione { get; set; }        //tempo extra da sommarsi all'ultimo pezzo prelevato per inversione.
        public float DeltaQuotaCarico { get; set; } //Ver. 3.91.4 valore da sommarsi alla quota carico qualora il sensore mezzaluna fosse mascherato a lungo.
    }
    public class SezScarico
    {
        public float LunghezzaTappeto { get; set; }
        public float AvanzamentoC { get; set; }
        public float AvanzamentoExtraC { get; set; }
        public float TempoInversioneC { get; set; }
    }
    public class SezTastatura
    {
        public short Direz_ON { get; set; }
        public Double Feed_ON { get; set; }
        public short Direz_OFF { get; set; }
        public Double Feed_OFF { get; set; }
        public short N_Input { get; set; }
        public short Mask_Input { get; set; }
        public float TempoImpegnoMicro { get; set; }
    }
    public class SezFresa
    {
        public float TempoRaffreddamentoOFF { get; set; }
        public float GiriMandrinoMin { get; set; }
        public float PointMaxMandrino { get; set; }
        public float GiriMaxMandrino { get; set; }
        public float TempoAttesa { get; set; }
        public float TempoFresaOff { get; set; }
        public float KpFresa_X { get; set; }
        public float KpFresa_Y { get; set; }
        public bool Inverter_OK_Disable { get; set; }
        public bool Mandrino_Riposo_Mask { get; set; }
        public int AnalogicaOut { get; set; }
    }
    public class SezDebug
    {
        public int Debug { get; set; }
        public bool DebugConnect { get; set; }
        public bool HistoryReportEnable { get; set; }
    }

    /// <summary>
    /// Each UInt16 property holds 0 to 65535, so a negative or larger value in the file makes
    /// loading throw.
    /// </summary>
    public class SezCoil
    {
        public UInt16 TolleranzaPeso { get; set; }
        public UInt16 RampaPeso { get; set; }
        public UInt16 TempoControlloPeso { get; set; }
        public UInt16 CorrezioneMantenimentoPeso { get; set; }
    }
    /// <summary>
    /// This uses the same section element names as the single-machine Configurazione in LansaTra.
    /// It is a distinct type that also carries Matricola, so files of the two types are not
    /// interchangeable.
    /// </summary>
    public class Configurazione
    {
        [XmlElement("BIARCO")]
        public SezBiarco Biarco;
        [XmlElement("ISO")]
        public SezIso Iso;
        [XmlElement("LAMA")]
        public SezLama Lama;
        [XmlElement("CARICO")]
        public SezCarico Carico;
        [XmlElement("SCARICO")]
        public SezScarico Scarico;
        [XmlElement("TAPPETO")]
        public SezTappeto Tappeto;
        [XmlElement("TASTATORE")]
        public SezTastatura Tastatore;
        [XmlElement("FRESA")]
        public SezFresa Fresa;
        [XmlElement("DEBUG")]
        public SezDebug Debug;
        [XmlElement("FLAGS")]
        public SezFlags Flags;
        [XmlElement("COIL")]
        public SezCoil Coil;
        /// <summary>
        /// Written as an attribute on each machine element instead of a child element; when
        /// Matricola is null the attribute is left out.
        /// </summary>
        [XmlAttribute("Matricola")]
        public string Matricola { get; set; }
    }

    /// <summary>
    /// Sets the root element name explicitly, so the file's root stays GlobalConfig even if the
    /// class is renamed.
    /// </summary>
    [XmlRoot("GlobalConfig")]
    public class GlobalConfig
    {
        /// <summary>
        /// Every machine is written as a repeated Macchina element directly under the root, in list
        /// order. The initializer keeps the list non-null, so a new instance or a file with no
        /// Macchina elements gives an empty list.
        /// </summary>
        [XmlElement("Macchina")]
        public List<Configurazione> Macchine { get; set; } = new List<Configurazione>();

        /// <summary>
        /// The instance it is called on is left unchanged; callers must keep the returned object,
        /// which is a new GlobalConfig either way.
        /// </summary>
        public GlobalConfig Load(string path)
        {
            if (!File.Exists(path))
                return new GlobalConfig();

            // Uses no overrides, so here the names come only from the attributes on GlobalConfig
            // and Configurazione.
            var s = new XmlSerializer(typeof(GlobalConfig));
            using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read))
            using (var reader = XmlReader.Create(fs, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
            {
                return (GlobalConfig)s.Deserialize(reader);
            }
        }

        public void Save(string path)
        {
            var s = new XmlSerializer(typeof(GlobalConfig));
            // The false argument truncates an existing file instead of appending, and UTF8Encoding
            // built with no arguments writes no byte-order mark.
            using (var sw = new StreamWriter(path, false, new UTF8Encoding()))
            {
                // Closing the writer at the end of the using block flushes the serialized text to
                // disk.
                s.Serialize(sw, this);
            }
        }
    }
}
