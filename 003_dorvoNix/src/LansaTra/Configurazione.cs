/*
 * Saves and loads two groups of machine settings as XML files through XmlSerializer:
 * Configurazione holds eleven configuration sections and Correzioni holds load and unload
 * corrections. Each class has a parameterless WriteXML or ReadXML that uses a file path kept in
 * beldenoISOClass, and an overload that takes the path. Writing and reading build the same root
 * override, so files written here read back into the same type. After the configuration file is
 * written, and only while beldenoISOClass.GiaConnesso is true, a text command is sent over the
 * shared client stream and one reply is awaited.
 */
using System;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Windows.Forms;
using dorvoNix;

namespace LansaTra
{
    /// <summary>
    /// Each public field becomes one child element named by its XmlElement attribute; a section
    /// absent from the file stays null after reading, so callers must check a section before using
    /// it.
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
        /// Costruttore
        /// </summary>
        public Configurazione()
        {
        }

        /// <summary>
        /// Writes to the fixed configuration path held by beldenoISOClass.
        /// </summary>
        public void WriteXML()
        {
            WriteXML(beldenoISOClass.configuraFileXML);
        }

        /// <summary>
        /// Scrive il file XML dei valori di configurazione
        /// </summary>
        public void WriteXML(string path)
        {
            // An XmlRootAttribute with no name makes the root element take the type name, so
            // renaming the class changes the root of files written from now on.
            XmlRootAttribute root = new XmlRootAttribute();

            XmlAttributes attrs = new XmlAttributes();
            attrs.XmlRoot = root;

            XmlAttributeOverrides xor = new XmlAttributeOverrides();
            xor.Add(GetType(), attrs);
            XmlSerializer serializer = new XmlSerializer(GetType(), xor);
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            // File.Create replaces any existing file at the path, so the earlier contents are gone
            // before serialization starts.
            FileStream fs = File.Create(path);
            serializer.Serialize(new StreamWriter(fs, new UTF8Encoding()), this, ns);
            fs.Close();

            // This exchange happens only for the configuration file; Correzioni.WriteXML never
            // touches the connection.
            if (beldenoISOClass.GiaConnesso)
            {
                ASCIIEncoding encoder = new ASCIIEncoding();
                Byte[] buffer = encoder.GetBytes("TXCNC;LOAD_DATA;");
                Byte[] receiveBytes = new Byte[4096];

                // The stream is taken again from the shared client and stored in the shared field
                // on every save, so this write goes through whatever connection
                // beldenoISOClass.client holds at that moment.
                beldenoISOClass.clientStream = beldenoISOClass.client.GetStream();

                beldenoISOClass.clientStream.Write(buffer, 0, buffer.Length);
                beldenoISOClass.clientStream.Flush();

                // Read blocks until the peer sends data and returns the number of bytes received;
                // one call takes at most 4096 bytes and may return only part of a longer reply.
                Int32 bytes = beldenoISOClass.clientStream.Read(receiveBytes, 0, receiveBytes.Length);
                string returndata = encoder.GetString(receiveBytes, 0, bytes);
            }
        }
        public void ReadXML()
        {
            ReadXML(beldenoISOClass.configuraFileXML);
        }
        /// <summary>
        /// Legge il file XML dei valori di configurazione
        /// </summary>
        /// <returns>Configurazione</returns>
        public static Configurazione ReadXML(string path)
        {
            // A fresh instance with every section null is what comes back when the file does not
            // exist or when reading fails.
            Configurazione rCfg = new Configurazione();

            try
            {
                XmlRootAttribute root = new XmlRootAttribute();
                XmlAttributes attrs = new XmlAttributes();
                attrs.XmlRoot = root;
                XmlAttributeOverrides xor = new XmlAttributeOverrides();
                xor.Add(rCfg.GetType(), attrs);
                XmlSerializer mySerializer = new XmlSerializer(rCfg.GetType(), xor);      //Ver. 3.0.0
                XmlSerializerNamespaces ns = new XmlSerializerNamespaces();

                if (File.Exists(path))
                {
                    FileStream myFileStream = File.Open(path, FileMode.Open, FileAccess.Read);
                    // A document that contains a DTD raises an exception here instead of being
                    // processed, and that exception ends in the catch below.
                    XmlReader reader = XmlReader.Create(myFileStream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null });
                    rCfg = (Configurazione)mySerializer.Deserialize(reader);    //Ver. 3.0.0
                    myFileStream.Close();
                }
            }
            catch (Exception errore)
            {
                // Every exception in the block, including a malformed file, is shown to the user
                // in a message box and then swallowed, so the caller gets the default instance and
                // no error.
                MessageBox.Show(errore.Message);
            }

            return rCfg;
        }
    }

    /// <summary>
    /// Serializes to its own file, separate from the configuration file, with only the CARICO and
    /// SCARICO sections as children.
    /// </summary>
    public class Correzioni
    {
        [XmlElement("CARICO")]
        public SezCaricoCorre Carico;
        [XmlElement("SCARICO")]
        public SezScaricoCorre Scarico;

        /// <summary>
        /// Costruttore
        /// </summary>
        public Correzioni()
        {
        }

        /// <summary>
        /// Removes the corrections file at the stored path when one exists; when none exists,
        /// nothing happens and no error is raised.
        /// </summary>
        public void DeleteFile()
        {
            if (File.Exists(beldenoISOClass.correzioniFileXML))
            {
                File.Delete(beldenoISOClass.correzioniFileXML);
            }
        }
        public void WriteXML()
        {
            WriteXML(beldenoISOClass.correzioniFileXML);
        }

        /// <summary>
        /// Scrive il file XML dei valori di configurazione
        /// </summary>
        public void WriteXML(string path)
        {
            XmlRootAttribute root = new XmlRootAttribute();

            XmlAttributes attrs = new XmlAttributes();
            attrs.XmlRoot = root;

            XmlAttributeOverrides xor = new XmlAttributeOverrides();
            xor.Add(GetType(), attrs);
            XmlSerializer serializer = new XmlSerializer(GetType(), xor);
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            FileStream fs = File.Create(path);
            serializer.Serialize(new StreamWriter(fs, new UTF8Encoding()), this, ns);
            fs.Close();
        }
        public void ReadXML()
        {
            ReadXML(beldenoISOClass.correzioniFileXML);
        }
        /// <summary>
        /// Legge il file XML dei valori di configurazione
        /// </summary>
        /// <returns>Correzioni</returns>
        public static Correzioni ReadXML(string path)
        {
            // Unlike Configurazione.ReadXML there is no try block here, so a malformed file, an
            // unreadable path or a DTD throws straight to the caller.
            Correzioni rCfg = new Correzioni();

            XmlRootAttribute root = new XmlRootAttribute();
            XmlAttributes attrs = new XmlAttributes();
            attrs.XmlRoot = root;
            XmlAttributeOverrides xor = new XmlAttributeOverrides();
            xor.Add(rCfg.GetType(), attrs);
            XmlSerializer mySerializer = new XmlSerializer(rCfg.GetType(), xor);      //Ver. 3.0.0
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();

            if (File.Exists(path))
            {
                FileStream myFileStream = File.Open(path, FileMode.Open, FileAccess.Read);
                XmlReader reader = XmlReader.Create(myFileStream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null });
                rCfg = (Correzioni)mySerializer.Deserialize(reader);    //Ver. 3.0.0
                myFileStream.Close();
            }

            return rCfg;
        }
    }
}
