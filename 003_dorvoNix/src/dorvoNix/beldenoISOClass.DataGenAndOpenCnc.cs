/*
 * Loads the machine's general settings at startup, sends coil, filter and look-ahead parameters to
 * the controller, and opens or probes the controller connection. LoadDataGen reads from the XML
 * configuration when that file exists, otherwise from INI files, fills defaults for anything
 * missing or unparsable, and passes the result to SaveDataGenXml. The controller setters write
 * fixed-size values through SetDataUser to fixed numeric indices on the shared handle h1. They act
 * only when Livello is high enough, and they use whatever handle h1 holds, so they belong after a
 * connection has been opened. The inOpenCnc entry points clear the connection flags and statistics
 * counters, then dispatch on CncType 100 to 103 to a board-specific opener, while the EI400/EI800
 * test methods open a temporary handle, wait for traffic and release it.
 */
using System;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using System.IO;
using System.Diagnostics;
using System.Xml.XPath;
using System.Threading;
using System.Runtime;
using System.Security;
using System.Xml.Serialization;


namespace dorvoNix
{
    public partial class beldenoISOClass
    {
        /// <summary>
        /// Builds the general data from one of three sources, tried in order: the XML
        /// configuration, then the configuraFile INI, then the pINI_BIARC and pINI_SISTEMA INI
        /// pair. Every INI value is parsed with TryParse and falls back to a hard-coded default
        /// when the key is empty or unparsable. Both INI paths end by calling SaveDataGenXml(true).
        /// </summary>
        private static void LoadDataGen()
        {
            // The corrections object is recreated on every call, so any corrections loaded earlier
            // are dropped until LoadCorrezioniXml or SaveCorrezioniXml replaces them.
            correzioniMDB = new LansaTra.Correzioni();
            correzioniMDB.Carico = new LansaTra.SezCaricoCorre();
            correzioniMDB.Scarico = new LansaTra.SezScaricoCorre();
            // The probe defaults are assigned on every call, before any source is read, and none
            // of the three branches below assigns ProbeDat directly.
            ProbeDat.senso_on = 1;
            ProbeDat.senso_off = 0;
            ProbeDat.vel_on = 0.5;
            ProbeDat.vel_off = 0.2;
            ProbeDat.inp = 1013;
            ProbeDat.mask = 1;
            // The coil defaults are also set unconditionally. Each one is later assigned to a
            // UInt16 in SetCoilTab, so the values must fit in 16 bits.
            coil.fTolleranzaPeso = 3;
            coil.fRampaPeso = 50;
            coil.fTempoControlloPeso = 10;
            coil.fCorrezioneMantenimentoPeso = 5;
            coil.fTempoStabilQuota = 100;
            coil.fRealAdc = 1;
            coil.fScalaAdc = 25;
            coil.fScalaPwm = 24;
            // The XML file takes priority: the INI branches run only when it is absent, so after
            // one save to XML the INI keys are no longer consulted here.
            if (System.IO.File.Exists(configuraFileXML))
            {
                configurazioneBeldeno = LansaTra.Configurazione.ReadXML(configuraFileXML);
                // A section missing from the XML comes back null after ReadXML. Each null section
                // is replaced with a freshly constructed one, so later code can read every section
                // without null checks.
                if (configurazioneBeldeno.Tappeto == null)
                    configurazioneBeldeno.Tappeto = new LansaTra.SezTappeto();
                if (configurazioneBeldeno.Debug == null)
                    configurazioneBeldeno.Debug = new LansaTra.SezDebug();
                if (configurazioneBeldeno.Tastatore == null)
                    configurazioneBeldeno.Tastatore = new LansaTra.SezTastatura();
                if (configurazioneBeldeno.Fresa == null)
                    configurazioneBeldeno.Fresa = new LansaTra.SezFresa();
                if (configurazioneBeldeno.Flags == null)
                    configurazioneBeldeno.Flags = new LansaTra.SezFlags();
                if (configurazioneBeldeno.Coil == null)
                    configurazioneBeldeno.Coil = new LansaTra.SezCoil();
                // A stored value below 300 is replaced by its difference from QtaCaricoXML. For
                // example, a carico of 850 and a scarico of 200 give 650. A value of 300 or more
                // is kept as read.
                if (QtaScaricoXML < 300)
                {
                    QtaScaricoXML = QtaCaricoXML - QtaScaricoXML;
                }
                // Writes the configuration back with the false flag, after the missing sections
                // have been filled and the scarico value adjusted.
                SaveDataGenXml(false);
            }
            else if (System.IO.File.Exists(configuraFile))
            {
                // Each INI key follows the same pattern. The text has nDecIn replaced by nDecOut,
                // then goes through the culture-dependent TryParse. A failed parse, including an
                // empty key, leaves the out field at zero, and the assignment on the next line
                // replaces that zero with the default.
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "ErroreDistanza").Replace(nDecIn, nDecOut), out m_dErroreDistanza))
                    m_dErroreDistanza = 0.05;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "SogliaLungMin").Replace(nDecIn, nDecOut), out m_dSogliaLungMin))
                    m_dSogliaLungMin = 0.01;
                if (!int.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "DimVision").Replace(nDecIn, nDecOut), out m_nDimVision))
                    m_nDimVision = 4;
                if (!int.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "DimBuffer").Replace(nDecIn, nDecOut), out m_nDimBuffer))
                    m_nDimBuffer = 1000;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "SogliaG1").Replace(nDecIn, nDecOut), out m_dSogliaG1Norm))
                    m_dSogliaG1Norm = 10;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "SogliaG1Box").Replace(nDecIn, nDecOut), out m_dSogliaG1Box))
                    m_dSogliaG1Box = 1.2;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "CoefficienteAcc").Replace(nDecIn, nDecOut), out m_dRapp))
                    m_dRapp = 20;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "AngoloMax").Replace(nDecIn, nDecOut), out m_Angolo))
                    m_Angolo = 30;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "AngoloMin").Replace(nDecIn, nDecOut), out m_AngoloMin))
                    m_AngoloMin = 5;
                //Riduzione velocità/accelerazione
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "FeedRed").Replace(nDecIn, nDecOut), out m_FeedRed))
                    m_FeedRed = 1D;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("BIARCO", "AccRed").Replace(nDecIn, nDecOut), out m_AccRed))
                    m_AccRed = 1D;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("ISO", "RaggioMin").Replace(nDecIn, nDecOut), out m_RaggioMin))
                    m_RaggioMin = 3;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("ISO", "RaggioMaxCorre").Replace(nDecIn, nDecOut), out m_RaggioMaxCorre))
                    m_RaggioMaxCorre = 60;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("ISO", "RaggioMinLimite").Replace(nDecIn, nDecOut), out m_RaggioMinLimite))
                    m_RaggioMinLimite = 1;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("ISO", "RaggioMax").Replace(nDecIn, nDecOut), out m_RaggioMax))
                    m_RaggioMax = 1000;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("ISO", "LimiteFeedMin").Replace(nDecIn, nDecOut), out m_FeedMin))
                    m_FeedMin = 0.5;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("ISO", "LimiteG1acc").Replace(nDecIn, nDecOut), out m_G1Limit))
                    m_G1Limit = 100;
                if (!double.TryParse(pINI_CONFIGURA.ReadKey("ISO", "LimiteG0acc").Replace(nDecIn, nDecOut), out m_G0Limit))
                    m_G0Limit = 100;
                // This key is parsed as an unsigned integer without the separator replacement, so
                // a negative or decimal value fails and falls back to 0.
                if (!UInt32.TryParse(pINI_CONFIGURA.ReadKey("ISO", "Attesa Istruzioni"), out m_attesaISO))
                    m_attesaISO = 0U;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("ISO", "KVelG2G3").Replace(nDecIn, nDecOut), out KVelG2G3))
                    KVelG2G3 = 10000;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("ISO", "KVelG2G3Norm").Replace(nDecIn, nDecOut), out KVelG2G3Norm))
                    KVelG2G3Norm = 1000;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("LAMA", "OffsetL").Replace(nDecIn, nDecOut), out OffsetL))
                    OffsetL = 0;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("LAMA", "OffsetT").Replace(nDecIn, nDecOut), out OffsetT))
                    OffsetT = 0;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("LAMA", "Correzione Inversione X").Replace(nDecIn, nDecOut), out OffsetX))
                    OffsetX = 0;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("LAMA", "Correzione Inversione Y").Replace(nDecIn, nDecOut), out OffsetY))
                    OffsetY = 0;
                // The CARICO and SCARICO keys below come from the same configuraFile INI as the
                // BIARCO, ISO and LAMA keys above. In the fallback branch they are split across
                // two files.
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Quota Carico").Replace(nDecIn, nDecOut), out QtaCarico))
                    QtaCarico = 850;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Quota Rilascio").Replace(nDecIn, nDecOut), out QtaScarico))
                    QtaScarico = 0;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Quota Tappeto").Replace(nDecIn, nDecOut), out QtaDeltaC))
                    QtaDeltaC = 400;
                if (!int.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Inerzia Sensore").Replace(nDecIn, nDecOut), out InibitTime))
                    InibitTime = 500;
                if (!int.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo Discesa").Replace(nDecIn, nDecOut), out TempoDiscesa))
                    TempoDiscesa = 500;
                if (!int.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo Vuoto ON").Replace(nDecIn, nDecOut), out TempoVuotoOn))
                    TempoVuotoOn = 500;
                if (!int.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo Vuoto OFF").Replace(nDecIn, nDecOut), out TempoVuotoOff))
                    TempoVuotoOff = 500;
                if (!Int64.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "TimeOut Ciclo").Replace(nDecIn, nDecOut), out timeOutCiclo))
                    timeOutCiclo = 6000;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Avanzamento X").Replace(nDecIn, nDecOut), out VelCaricoX))
                    VelCaricoX = 20;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Avanzamento C").Replace(nDecIn, nDecOut), out VelCaricoC))
                    VelCaricoC = 20;
                // The tM fields are parsed as Int16, so a stored value above 32767 or below -32768
                // fails the parse and silently falls back to the default. For example, 40000
                // becomes 5.
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo prelievo alto").Replace(nDecIn, nDecOut), out tM100))
                    tM100 = 5;
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo prelievo basso").Replace(nDecIn, nDecOut), out tM101))
                    tM101 = 5;
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo basculante riposo").Replace(nDecIn, nDecOut), out tM102))
                    tM102 = 5;
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo basculante lavoro").Replace(nDecIn, nDecOut), out tM103))
                    tM103 = 5;
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo off venturi vuoto").Replace(nDecIn, nDecOut), out tM104))
                    tM104 = 5;
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo on venturi vuoto").Replace(nDecIn, nDecOut), out tM105))
                    tM105 = 5;
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo off venturi soffio").Replace(nDecIn, nDecOut), out tM106))
                    tM106 = 5;
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo on venturi soffio").Replace(nDecIn, nDecOut), out tM107))
                    tM107 = 500;
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo off soffio").Replace(nDecIn, nDecOut), out tM110))
                    tM110 = 100;
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "Tempo on soffio").Replace(nDecIn, nDecOut), out tM111))
                    tM111 = 1500;
                if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "ExtraTempo Inversione").Replace(nDecIn, nDecOut), out tM200Inv))
                    tM200Inv = 0;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("SCARICO", "Lunghezza Tappeto").Replace(nDecIn, nDecOut), out LunghTappeto))
                    LunghTappeto = 500;
                if (!float.TryParse(pINI_CONFIGURA.ReadKey("SCARICO", "Avanzamento C").Replace(nDecIn, nDecOut), out VelScaricoC))
                    VelScaricoC = 20;

                // With the INI values loaded, they are handed to SaveDataGenXml with the true
                // flag.
                SaveDataGenXml(true);
            }
            else
            {
                // Any exception in this branch jumps to the empty catch. Fields not yet read keep
                // their previous values, SaveDataGenXml is skipped, and nothing reports the
                // failure.
                try
                {
                    // The BIARCO, ISO and LAMA keys in this branch are read from pINI_BIARC
                    // instead of pINI_CONFIGURA, with the same defaults as the branch above.
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "ErroreDistanza").Replace(nDecIn, nDecOut), out m_dErroreDistanza))
                        m_dErroreDistanza = 0.05;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "SogliaLungMin").Replace(nDecIn, nDecOut), out m_dSogliaLungMin))
                        m_dSogliaLungMin = 0.01;
                    if (!int.TryParse(pINI_BIARC.ReadKey("BIARCO", "DimVision").Replace(nDecIn, nDecOut), out m_nDimVision))
                        m_nDimVision = 4;
                    if (!int.TryParse(pINI_BIARC.ReadKey("BIARCO", "DimBuffer").Replace(nDecIn, nDecOut), out m_nDimBuffer))
                        m_nDimBuffer = 1000;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "SogliaG1").Replace(nDecIn, nDecOut), out m_dSogliaG1Norm))
                        m_dSogliaG1Norm = 10;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "SogliaG1Box").Replace(nDecIn, nDecOut), out m_dSogliaG1Box))
                        m_dSogliaG1Box = 1.2;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "CoefficienteAcc").Replace(nDecIn, nDecOut), out m_dRapp))
                        m_dRapp = 20;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "AngoloMax").Replace(nDecIn, nDecOut), out m_Angolo))
                        m_Angolo = 30;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "AngoloMin").Replace(nDecIn, nDecOut), out m_AngoloMin))
                        m_AngoloMin = 5;
                    //Riduzione velocità/accelerazione
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "FeedRed").Replace(nDecIn, nDecOut), out m_FeedRed))
                        m_FeedRed = 1D;
                    if (!double.TryParse(pINI_BIARC.ReadKey("BIARCO", "AccRed").Replace(nDecIn, nDecOut), out m_AccRed))
                        m_AccRed = 1D;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "RaggioMin").Replace(nDecIn, nDecOut), out m_RaggioMin))
                        m_RaggioMin = 3;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "RaggioMaxCorre").Replace(nDecIn, nDecOut), out m_RaggioMaxCorre))
                        m_RaggioMaxCorre = 60;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "RaggioMinLimite").Replace(nDecIn, nDecOut), out m_RaggioMinLimite))
                        m_RaggioMinLimite = 1;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "RaggioMax").Replace(nDecIn, nDecOut), out m_RaggioMax))
                        m_RaggioMax = 1000;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "LimiteFeedMin").Replace(nDecIn, nDecOut), out m_FeedMin))
                        m_FeedMin = 0.5;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "LimiteG1acc").Replace(nDecIn, nDecOut), out m_G1Limit))
                        m_G1Limit = 100;
                    if (!double.TryParse(pINI_BIARC.ReadKey("ISO", "LimiteG0acc").Replace(nDecIn, nDecOut), out m_G0Limit))
                        m_G0Limit = 100;
                    if (!UInt32.TryParse(pINI_BIARC.ReadKey("ISO", "Attesa Istruzioni"), out m_attesaISO))
                        m_attesaISO = 0U;
                    if (!float.TryParse(pINI_BIARC.ReadKey("ISO", "KVelG2G3").Replace(nDecIn, nDecOut), out KVelG2G3))
                        KVelG2G3 = 10000;
                    if (!float.TryParse(pINI_BIARC.ReadKey("ISO", "KVelG2G3Norm").Replace(nDecIn, nDecOut), out KVelG2G3Norm))
                        KVelG2G3Norm = 1000;

                    if (!float.TryParse(pINI_BIARC.ReadKey("LAMA", "OffsetL").Replace(nDecIn, nDecOut), out OffsetL))
                        OffsetL = 0;
                    if (!float.TryParse(pINI_BIARC.ReadKey("LAMA", "OffsetT").Replace(nDecIn, nDecOut), out OffsetT))
                        OffsetT = 0;
                    if (!float.TryParse(pINI_BIARC.ReadKey("LAMA", "Correzione Inversione X").Replace(nDecIn, nDecOut), out OffsetX))
                        OffsetX = 0;
                    if (!float.TryParse(pINI_BIARC.ReadKey("LAMA", "Correzione Inversione Y").Replace(nDecIn, nDecOut), out OffsetY))
                        OffsetY = 0;
                    // m_dSogliaG1 is set from the normal threshold only in this branch. The XML
                    // and configuraFile branches leave it unchanged.
                    m_dSogliaG1 = m_dSogliaG1Norm;
                    // The CARICO and SCARICO timings and positions in this branch come from
                    // pINI_SISTEMA.
                    if (!float.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Quota Carico").Replace(nDecIn, nDecOut), out QtaCarico))
                        QtaCarico = 850;
                    if (!float.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Quota Rilascio").Replace(nDecIn, nDecOut), out QtaScarico))
                        QtaScarico = 0;
                    if (!float.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Quota Tappeto").Replace(nDecIn, nDecOut), out QtaDeltaC))
                        QtaDeltaC = 400;
                    if (!int.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Inerzia Sensore").Replace(nDecIn, nDecOut), out InibitTime))
                        InibitTime = 500;
                    if (!int.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo Discesa").Replace(nDecIn, nDecOut), out TempoDiscesa))
                        TempoDiscesa = 500;
                    if (!int.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo Vuoto ON").Replace(nDecIn, nDecOut), out TempoVuotoOn))
                        TempoVuotoOn = 500;
                    if (!int.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo Vuoto OFF").Replace(nDecIn, nDecOut), out TempoVuotoOff))
                        TempoVuotoOff = 500;
                    if (!Int64.TryParse(pINI_SISTEMA.ReadKey("CARICO", "TimeOut Ciclo").Replace(nDecIn, nDecOut), out timeOutCiclo))
                        timeOutCiclo = 6000;
                    if (!float.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Avanzamento X").Replace(nDecIn, nDecOut), out VelCaricoX))
                        VelCaricoX = 20;
                    if (!float.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Avanzamento C").Replace(nDecIn, nDecOut), out VelCaricoC))
                        VelCaricoC = 20;
                    if (!float.TryParse(pINI_SISTEMA.ReadKey("SCARICO", "Lunghezza Tappeto").Replace(nDecIn, nDecOut), out LunghTappeto))
                        LunghTappeto = 500;
                    if (!float.TryParse(pINI_SISTEMA.ReadKey("SCARICO", "Avanzamento C").Replace(nDecIn, nDecOut), out VelScaricoC))
                        VelScaricoC = 20;
                    if (!Int16.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo prelievo alto").Replace(nDecIn, nDecOut), out tM100))
                        tM100 = 5;
                    if (!Int16.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo prelievo basso").Replace(nDecIn, nDecOut), out tM101))
                        tM101 = 5;
                    if (!Int16.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo basculante riposo").Replace(nDecIn, nDecOut), out tM102))
                        tM102 = 5;
                    if (!Int16.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo basculante lavoro").Replace(nDecIn, nDecOut), out tM103))
                        tM103 = 5;
                    if (!Int16.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo off venturi vuoto").Replace(nDecIn, nDecOut), out tM104))
                        tM104 = 5;
                    if (!Int16.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo on venturi vuoto").Replace(nDecIn, nDecOut), out tM105))
                        tM105 = 5;
                    if (!Int16.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo off venturi soffio").Replace(nDecIn, nDecOut), out tM106))
                        tM106 = 5;
                    if (!Int16.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo on venturi soffio").Replace(nDecIn, nDecOut), out tM107))
                        tM107 = 500;
                    if (!Int16.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo off soffio").Replace(nDecIn, nDecOut), out tM110))
                        tM110 = 100;
                    if (!Int16.TryParse(pINI_SISTEMA.ReadKey("CARICO", "Tempo on soffio").Replace(nDecIn, nDecOut), out tM111))
                        tM111 = 1500;
                    // This one key is still read from pINI_CONFIGURA, even though this branch runs
                    // only when configuraFile does not exist. Whatever ReadKey returns for it is
                    // parsed, and the default 0 is used on failure.
                    if (!Int16.TryParse(pINI_CONFIGURA.ReadKey("CARICO", "ExtraTempo Inversione").Replace(nDecIn, nDecOut), out tM200Inv))
                        tM200Inv = 0;
                    // Reached only if every read above completed without an exception.
                    SaveDataGenXml(true);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Writes the corrections to correzioniFileXML. When mode is true, the current corrections
        /// are first replaced by an empty object with fresh Carico and Scarico sections, so the
        /// file is reset. When mode is false, the in-memory corrections are written as they are.
        /// </summary>
        public static void SaveCorrezioniXml(bool mode)
        {
            if (mode)
            {
                correzioniMDB = new LansaTra.Correzioni();
                correzioniMDB.Carico = new LansaTra.SezCaricoCorre();
                correzioniMDB.Scarico = new LansaTra.SezScaricoCorre();
            }
            correzioniMDB.WriteXML(correzioniFileXML);
        }

        /// <summary>
        /// Returns true only when correzioniFileXML exists and has been read into correzioniMDB.
        /// When the file is absent, correzioniMDB is left untouched and false is returned, so the
        /// caller decides whether to create a new file.
        /// </summary>
        public static bool LoadCorrezioniXml()
        {
            bool loaded = false;
            if (System.IO.File.Exists(correzioniFileXML))
            {
                correzioniMDB = LansaTra.Correzioni.ReadXML(correzioniFileXML);
                loaded = true;
            }
            return loaded;
        }

        /// <summary>
        /// Sends a filter value for one axis. The axis number is added to the base index, so each
        /// axis has its own slot. For example, asse 2 writes to base + 2.
        /// </summary>
        public static unsafe void SetOscFilter(float Val, UInt16 asse)
        {
            // The float is converted by FloatToLong on the same handle into a 4-byte integer, and
            // the address of that local is what SetDataUser receives, with a size of 4.
            int value = FloatToLong.Invoke(h1, Val);
            SetDataUser.Invoke(h1, (void*)(&value), 277413888 + asse, 4);
        }

        /// <summary>
        /// Enables or disables look-ahead on the controller. Nothing is sent and lookaheadMode is
        /// not changed unless Livello is above 18.
        /// </summary>
        public unsafe static void SetLookahead(bool en)
        {
            if (Livello > 18)
            {
                int value;
                if (en)
                {
                    // The enable flag goes to the base index first, and the nine parameters follow
                    // in their own slots. Each is passed as a 4-byte int through the same local.
                    value = 1;
                    SetDataUser.Invoke(h1, (void*)(&value), 278396928, 4);
                    value = fLookaheadTanMin;
                    SetDataUser.Invoke(h1, (void*)(&value), 278396929, 4);
                    value = fLookaheadAngleZero;
                    SetDataUser.Invoke(h1, (void*)(&value), 278396930, 4);
                    value = fLookaheadStep;
                    SetDataUser.Invoke(h1, (void*)(&value), 278396931, 4);
                    value = fLookaheadArcMult;
                    SetDataUser.Invoke(h1, (void*)(&value), 278396932, 4);
                    value = fLookaheadMinRap;
                    SetDataUser.Invoke(h1, (void*)(&value), 278396933, 4);
                    value = fLookaheadPercMin;
                    SetDataUser.Invoke(h1, (void*)(&value), 278396934, 4);
                    value = fLookaheadRagMin;
                    // The last two parameters go to base + 8 and base + 9. Base + 7 is not written
                    // by this method.
                    SetDataUser.Invoke(h1, (void*)(&value), 278396936, 4);
                    value = fLookaheadAngle;
                    SetDataUser.Invoke(h1, (void*)(&value), 278396937, 4);
                }
                else
                {
                    // Disabling writes only 0 to the enable slot. The parameter slots keep
                    // whatever was sent last.
                    value = 0;
                    SetDataUser.Invoke(h1, (void*)(&value), 278396928, 4);
                }
                // The software-side flag is true only when look-ahead was enabled and
                // lookaheadModeSoft is set. Disabling always clears it.
                lookaheadMode = (en && lookaheadModeSoft);
            }
        }

        /// <summary>
        /// Sends the coil table to the controller, and only when Livello is above 19. The ten
        /// 2-byte values go to ten consecutive indices from the base, with the axis ASSEB first and
        /// then the nine coil settings in a fixed order.
        /// </summary>
        public unsafe static void SetCoilTab()
        {
            if (Livello > 19)
            {
                // All writes reuse one UInt16 local, and each is sent with a size of 2, matching
                // the 16-bit value type.
                UInt16 value = ASSEB;
                SetDataUser.Invoke(h1, (void*)(&value), 278462464, 2);
                value = coil.fTolleranzaPeso;
                SetDataUser.Invoke(h1, (void*)(&value), 278462465, 2);
                value = coil.fRampaPeso;
                SetDataUser.Invoke(h1, (void*)(&value), 278462466, 2);
                value = coil.fTempoControlloPeso;
                SetDataUser.Invoke(h1, (void*)(&value), 278462467, 2);
                value = coil.fCorrezioneMantenimentoPeso;
                SetDataUser.Invoke(h1, (void*)(&value), 278462468, 2);
                value = coil.fTempoStabilQuota;
                SetDataUser.Invoke(h1, (void*)(&value), 278462469, 2);
                value = coil.fRealAdc;
                SetDataUser.Invoke(h1, (void*)(&value), 278462470, 2);
                value = coil.fScalaAdc;
                SetDataUser.Invoke(h1, (void*)(&value), 278462471, 2);
                value = coil.fScalaPwm;
                SetDataUser.Invoke(h1, (void*)(&value), 278462472, 2);
            }
        }

        /// <summary>
        /// Sends a coil command to its own index, two slots past the last coil table entry. Nothing
        /// happens unless Livello is above 19.
        /// </summary>
        public unsafe static void SetCommandCoil(UInt16 cmd)
        {
            if (Livello > 19)
            {
                UInt16 value = cmd;
                SetDataUser.Invoke(h1, (void*)(&value), 278462474, 2);
                // Only command 1 also sets qualeM to 80. Any other command is sent without
                // touching it.
                if (cmd == 1)
                    qualeM = 80;
            }
        }

        /// <summary>
        /// Updates the two coil scale settings, saves the general data, then resends the whole coil
        /// table, so the controller and the stored configuration receive the same values.
        /// </summary>
        public static void SetCoilConfig(int n1, int n2)
        {
            // The casts keep only the low 16 bits in the default unchecked context. For example,
            // 70000 becomes 4464 and -1 becomes 65535.
            coil.fScalaAdc = (ushort)n1;
            coil.fScalaPwm = (ushort)n2;
            // The settings are saved before they are sent. SetCoilTab skips the send when Livello
            // is 19 or lower, but the save still happens.
            SaveDataGenXml(false);
            SetCoilTab();
        }


        /// <summary>
        /// Opens the controller connection without the special option. It records the executable
        /// path, clears both connection flags, runs Init, and gives both statistics sets new zeroed
        /// counter arrays of statOutputMax entries before dispatching. It returns the board
        /// opener's status, or -1 for an unknown type.
        /// </summary>
        public static int inOpenCnc(int Com, int CncType, int mode, int Debug1, string percorso)
        {
            int status = -1;
            pathExe = percorso;
            ConnectionCompleted = false;
            ConnectionStarted = false;
            Init(percorso);
            statistiche.outputOnOffCounter = new int[statOutputMax];
            statisticheSingle.outputOnOffCounter = new int[statOutputMax];
            // The four supported types map one-to-one to the board openers, and each receives
            // special = false in this overload.
            switch (CncType)
            {
                case 100:
                    status = inOpenCncT1110(Com, CncType, mode, Debug1, false);
                    break;
                case 101:
                    status = inOpenCncT1006(Com, CncType, mode, Debug1, false);
                    break;
                case 102:
                    status = inOpenCncEI400(Com, CncType, mode, Debug1, false);
                    break;
                case 103:
                    status = inOpenCncEI800(Com, CncType, mode, Debug1, false);
                    break;
                // An unrecognized type still loads the general data, so settings are available
                // without a connection, and then returns -1 directly.
                default:
                    LoadDataGen();
                    return -1;
            }
            // A -2 status is returned after a 100 ms pause. Every other status is returned at
            // once.
            if (status == -2)
                System.Threading.Thread.Sleep(100);
            return status;
        }

        /// <summary>
        /// Same dispatch as the five-argument overload, but the caller's special flag is passed to
        /// every board opener.
        /// </summary>
        public static int inOpenCnc(int Com, int CncType, int mode, int Debug1, string percorso, bool special)
        {
            int status = -1;
            pathExe = percorso;
            // Here Init runs before the connection flags are cleared, so any value Init leaves in
            // them is overwritten with false.
            Init(percorso);
            ConnectionCompleted = false;
            ConnectionStarted = false;

            statistiche.outputOnOffCounter = new int[statOutputMax];
            statisticheSingle.outputOnOffCounter = new int[statOutputMax];
            switch (CncType)
            {
                case 100:
                    status = inOpenCncT1110(Com, CncType, mode, Debug1, special);
                    break;
                case 101:
                    status = inOpenCncT1006(Com, CncType, mode, Debug1, special);
                    break;
                case 102:
                    status = inOpenCncEI400(Com, CncType, mode, Debug1, special);
                    break;
                case 103:
                    status = inOpenCncEI800(Com, CncType, mode, Debug1, special);
                    break;
                default:
                    LoadDataGen();
                    return -1;
            }
            if (status == -2)
                System.Threading.Thread.Sleep(100);
            return status;
        }


        /// <summary>
        /// Checks whether an EI0400 board answers, without keeping the connection. It returns 1
        /// when no handle can be added, 0 when the handle checks out and both counters reached 2,
        /// and -2 otherwise. In both of the last two cases, h1 is released before returning.
        /// </summary>
        public static int inOpenCncEI400Test(int Com)
        {
            // A Com of -1 or less leaves port selection alone. Otherwise the value is increased by
            // one before forcing, so Com 0 forces port 1.
            if (Com > -1)
            {
                Com++;
                ForceCom((Int16)Com);
            }
            // The handle is created with the board type and the T1006 name, and it is written
            // straight into the shared h1 field.
            if (!AddComHandler.Invoke(TBoardType.BOARDTYPE_EI0400_EXT_IP, "T1006", out h1))
            {
                return 1;
            }
            else
            {
                uint cntTX, cntRX, cntTO, cntCRC;
                // SetStats is called on the new handle before the counters are read in the polling
                // loop below.
                SetStats(h1);
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                // Polls the statistics for up to 2000 ms until both cntTX and cntRX reach 2. The
                // tick difference stays correct across a TickCount wraparound.
                tWaitEnd = System.Environment.TickCount;
                do
                {
                    GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                } while (((System.Environment.TickCount - tWaitEnd) < 2000) && ((cntTX < 2) || (cntRX < 2)));

                // Success needs both a passing handle check and at least two transmitted and two
                // received frames. A timeout with fewer frames gives -2 even if the handle check
                // passes.
                if (CheckComHandler(h1) && (cntTX >= 2) && (cntRX >= 2))
                {
                    DelComHandler(out h1);
                    return 0;
                }
                else
                {
                    DelComHandler(out h1);
                    return -2;
                }
            }
        }

        /// <summary>
        /// Probe for the EI0800 board, identical to the EI0400 test except for the board type
        /// passed to AddComHandler. It uses the same return codes 1, 0 and -2, and releases h1
        /// before returning.
        /// </summary>
        public static int inOpenCncEI800Test(int Com)
        {
            if (Com > -1)
            {
                Com++;
                ForceCom((Int16)Com);
            }
            if (!AddComHandler.Invoke(TBoardType.BOARDTYPE_EI0800_EXT_IP, "T1006", out h1))
            {
                return 1;
            }
            else
            {
                uint cntTX, cntRX, cntTO, cntCRC;
                SetStats(h1);
                GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                // tWaitEnd holds the start tick. The loop below keeps polling until 2000 ms have
                // passed or both counters have reached 2.
                tWaitEnd = System.Environment.TickCount;
                do
                {
                    GetStats(h1, out cntTX, out cntRX, out cntTO, out cntCRC);
                } while (((System.Environment.TickCount - tWaitEnd) < 2000) && ((cntTX < 2) || (cntRX < 2)));

                if (CheckComHandler(h1) && (cntTX >= 2) && (cntRX >= 2))
                {
                    DelComHandler(out h1);
                    return 0;
                }
                else
                {
                    DelComHandler(out h1);
                    return -2;
                }
            }
        }


        /// <summary>
        /// Debug variant of inOpenCnc. It runs InitDebug instead of Init and dispatches with the
        /// same type codes, returning -1 after LoadDataGen for an unknown type and pausing 100 ms
        /// on a -2 status.
        /// </summary>
        public static int inOpenCncDebug(int Com, int CncType, int mode, int Debug1, string percorso, bool special)
        {
            int status = -1;
            pathExe = percorso;
            ConnectionCompleted = false;
            ConnectionStarted = false;
            // Unlike both inOpenCnc overloads, the flags are cleared before InitDebug runs, as in
            // the five-argument version.
            InitDebug(percorso);
            statistiche.outputOnOffCounter = new int[statOutputMax];
            statisticheSingle.outputOnOffCounter = new int[statOutputMax];
            switch (CncType)
            {
                case 100:
                    status = inOpenCncT1110(Com, CncType, mode, Debug1, special);
                    break;
                case 101:
                    status = inOpenCncT1006(Com, CncType, mode, Debug1, special);
                    break;
                case 102:
                    // The special flag reaches only the T1110 and T1006 openers. EI400 and EI800
                    // always receive false here, whatever the caller passes.
                    status = inOpenCncEI400(Com, CncType, mode, Debug1, false);
                    break;
                case 103:
                    status = inOpenCncEI800(Com, CncType, mode, Debug1, false);
                    break;
                default:
                    LoadDataGen();
                    return -1;
            }
            if (status == -2)
                System.Threading.Thread.Sleep(100);
            return status;
        }
    }
}
