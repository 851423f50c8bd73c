/*
 * These tests check how the driver saves and loads its configuration. Each test opens a fresh
 * temporary folder with inOpenCnc in mode 1000, so only the general configuration is loaded and
 * the call returns -1. Values set on the static fields are written to XML, cleared, and read back
 * by opening the folder again. The tests also cover the correction file, reading the older INI
 * file when no XML exists, and DataSendExp with its board calls replaced by lambdas.
 */
using System.IO;
using Xunit;

namespace dorvoNix.Tests
{
    public class ConfigurazioneTests
    {
        [Fact]
        public void ConfigurazioneXml_SalvataELetta_DaInOpenCncSoloConfigurazione()
        {
            string dir = Comune.Cartella();
            // type 1000: no board, only the general configuration is loaded (-1)
            Assert.Equal(-1, beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir));
            // Distinct non-zero values are used so that the reload below can be told apart from
            // default values.
            beldenoISOClass.QtaCaricoXML = 910;
            beldenoISOClass.QtaScaricoXML = 650;
            beldenoISOClass.OffsetL = 1.25f;
            beldenoISOClass.m_Angolo = 42;
            beldenoISOClass.coil.fScalaPwm = 31;
            beldenoISOClass.SaveDataGenXml(true);
            Assert.True(File.Exists(beldenoISOClass.configuraFileXML));

            // Every field is cleared first, so the asserts after the second inOpenCnc pass only if
            // the values came back from the file just saved.
            beldenoISOClass.QtaCaricoXML = 0;
            beldenoISOClass.QtaScaricoXML = 0;
            beldenoISOClass.OffsetL = 0;
            beldenoISOClass.m_Angolo = 0;
            beldenoISOClass.coil.fScalaPwm = 0;
            Assert.Equal(-1, beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir));

            Assert.Equal(910f, beldenoISOClass.QtaCaricoXML);
            Assert.Equal(650f, beldenoISOClass.QtaScaricoXML);
            Assert.Equal(1.25f, beldenoISOClass.OffsetL);
            Assert.Equal(42.0, beldenoISOClass.m_Angolo);
            Assert.Equal((ushort)31, beldenoISOClass.coil.fScalaPwm);
            // The load also fills the nested configurazioneBeldeno object: QuotaCarico gets the
            // same 910 as QtaCaricoXML.
            Assert.Equal(910f, beldenoISOClass.configurazioneBeldeno.Carico.QuotaCarico);
        }

        [Fact]
        public void ConfigurazioneXml_QuotaRilascioRelativaConvertita()
        {
            // an old file keeps the release height relative to the load height (below 300)
            string dir = Comune.Cartella();
            beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir);
            beldenoISOClass.QtaCaricoXML = 850;
            beldenoISOClass.QtaScaricoXML = 100;
            beldenoISOClass.SaveDataGenXml(true);
            beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir);
            // A release height of 100 is below 300, so it is taken as relative to the load height
            // and becomes 850 - 100 = 750.
            Assert.Equal(750f, beldenoISOClass.QtaScaricoXML);
            // it was saved converted: a second load keeps it
            beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir);
            Assert.Equal(750f, beldenoISOClass.QtaScaricoXML);
        }

        [Fact]
        public void CorrezioniXml_SalvateELette()
        {
            string dir = Comune.Cartella();
            beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir);
            // A new folder has no correction file, so the load reports false.
            Assert.False(beldenoISOClass.LoadCorrezioniXml());
            beldenoISOClass.QtaCarico_corre = 15;
            beldenoISOClass.TempoDiscesa_corre = -20;
            beldenoISOClass.SaveCorrezioniXml(false);
            beldenoISOClass.QtaCarico_corre = 0;
            beldenoISOClass.TempoDiscesa_corre = 0;

            // The load returns true only when the file exists, and it restores both the float and
            // the integer correction.
            Assert.True(beldenoISOClass.LoadCorrezioniXml());
            Assert.Equal(15f, beldenoISOClass.QtaCarico_corre);
            Assert.Equal(-20, beldenoISOClass.TempoDiscesa_corre);

            // Once the file is deleted through correzioniMDB, the load reports false again.
            beldenoISOClass.correzioniMDB.DeleteFile();
            Assert.False(beldenoISOClass.LoadCorrezioniXml());
        }

        [Fact]
        public void ConfigurazioneIni_LettaSenzaXml()
        {
            // without configurazione.xml the older configurazione.dat (INI) is read, then saved as XML
            string dir = Comune.Cartella();
            // Init is called with the folder first, so configuraFile points inside it before the
            // INI text is written there.
            beldenoISOClass.Init(dir);
            File.WriteAllText(beldenoISOClass.configuraFile, "[BIARCO]\r\nAngoloMax=25\r\n[CARICO]\r\nQuota Carico=870\r\n");
            beldenoISOClass.inOpenCnc(0, 1000, 0, 0, dir);
            Assert.Equal(25.0, beldenoISOClass.m_Angolo);
            // Reading the INI also writes the XML, so later loads use the XML file.
            Assert.True(File.Exists(beldenoISOClass.configuraFileXML));
        }

        [Fact]
        public void DataSendExp_NonScriveSuiFileDellaSchedaPrincipale()
        {
            string dir = Comune.Cartella();
            beldenoISOClass.Init(dir);
            System.Collections.Generic.List<string> scritti = new System.Collections.Generic.List<string>();
            // With h_exp set to a non-zero value and every board call replaced, DataSendExp runs
            // without hardware; the two save lambdas record the file names they receive.
            beldenoISOClass.h_exp = (System.IntPtr)1;
            beldenoISOClass.LoadSetupFile = (h, f) => true;
            beldenoISOClass.LoadParamFile = (h, f) => true;
            beldenoISOClass.SaveSetupFile = (h, f) => { scritti.Add(f); return true; };
            beldenoISOClass.SaveParamFile = (h, f) => { scritti.Add(f); return true; };
            beldenoISOClass.SetSetup = h => true;
            beldenoISOClass.SetParam = h => true;
            try
            {
                beldenoISOClass.DataSendExp(dir);
                // Exactly two files are saved, and neither is the main board's setup or parameter
                // file.
                Assert.Equal(2, scritti.Count);
                Assert.DoesNotContain(beldenoISOClass.cfgFile, scritti);
                Assert.DoesNotContain(beldenoISOClass.parFile, scritti);
            }
            finally
            {
                // The statics are shared by all tests, so the handle and delegates are reset even
                // when an assert fails.
                beldenoISOClass.h_exp = System.IntPtr.Zero;
                beldenoISOClass.LoadSetupFile = null;
                beldenoISOClass.LoadParamFile = null;
                beldenoISOClass.SaveSetupFile = null;
                beldenoISOClass.SaveParamFile = null;
                beldenoISOClass.SetSetup = null;
                beldenoISOClass.SetParam = null;
            }
        }
    }
}
