/*
 * Keeps five connection settings encrypted on disk with a 2048-bit RSA key that is itself saved as
 * XML. The constructor must run first: it either writes the newly generated key pair to the key
 * file or loads the one saved earlier, so later runs can decrypt what earlier runs wrote. Encrypt
 * writes the public fields as a small XML document, turns it into bytes and stores the RSA
 * ciphertext in the data file. Decrypt reverses this and overwrites the fields.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace CryptographyExamplesInVB
{
    public class AsymmetricExample
    {
        private string KeyFileName;
        private string FileName;

        private System.Security.Cryptography.RSACryptoServiceProvider CryptoProvider;

        public string Server;
        public string Database;
        public string User;
        public string Password;
        public string Provider;

        public AsymmetricExample()
        {
            //Variables
            KeyFileName = "c:\\AsymmetricKey.xml";
            FileName = "c:\\AsymmetricExample.xml";

            // Generating a 2048-bit key here means a fresh random pair exists even when none has
            // been saved; the else branch below replaces it.
            CryptoProvider = new System.Security.Cryptography.RSACryptoServiceProvider(2048);

            //default value
            Server = "(local)";
            Database = "Northwind";
            User = "sa";
            Password = "";
            Provider = "SQLOLEDB";

            if (!System.IO.File.Exists(KeyFileName))
            {
                System.IO.FileStream FS = new System.IO.FileStream(KeyFileName, System.IO.FileMode.Create);
                System.Xml.XmlTextWriter XmlWriter = new System.Xml.XmlTextWriter(FS, System.Text.Encoding.UTF8);
                // Passing true includes the private parameters, which Decrypt needs to read the
                // data file in a later run.
                XmlWriter.WriteRaw(this.CryptoProvider.ToXmlString(true));
                XmlWriter.Close();
                FS.Close();
            }
            else
            {
                System.IO.FileStream FS = new System.IO.FileStream(KeyFileName, System.IO.FileMode.Open);
                System.Xml.XmlDocument XmlDoc;
                System.Xml.XmlTextReader XmlReader = new System.Xml.XmlTextReader(FS);
                XmlReader.DtdProcessing = System.Xml.DtdProcessing.Prohibit;
                XmlDoc = new System.Xml.XmlDocument();
                XmlDoc.Load(XmlReader);
                // The loaded key replaces the generated one, so a data file written by an earlier
                // instance still decrypts.
                this.CryptoProvider.FromXmlString(XmlDoc.InnerXml);
                FS.Close();
            }
        }

        public void Encrypt()
        {
            string strBackup;
            System.IO.FileStream FS;
            System.IO.StringWriter MyStringWriter = new System.IO.StringWriter();
            System.Xml.XmlTextWriter XmlWriter = new System.Xml.XmlTextWriter(MyStringWriter);

            XmlWriter.WriteStartDocument();
            // The Configuration/Data nesting must match the path Decrypt queries.
            XmlWriter.WriteStartElement("Configuration");
            XmlWriter.WriteStartElement("Data");

            XmlWriter.WriteElementString("Server", this.Server);
            XmlWriter.WriteElementString("Database", this.Database);
            XmlWriter.WriteElementString("User", this.User);
            XmlWriter.WriteElementString("Password", this.Password);
            XmlWriter.WriteElementString("Provider", this.Provider);

            XmlWriter.WriteEndElement();
            XmlWriter.WriteEndElement();
            XmlWriter.WriteEndDocument();

            strBackup = MyStringWriter.ToString();

            // Each character becomes one byte, so any character above 255 makes Convert.ToByte
            // throw an OverflowException before FileName is opened, and the file keeps what it held.
            byte[] PlainText = new byte[strBackup.Length];
            for (int i = 0; i < strBackup.Length; i++)
                PlainText[i] = Convert.ToByte(strBackup[i]);

            // False selects PKCS#1 v1.5 padding, which limits a 2048-bit key to 256 - 11 = 245
            // plaintext bytes. Longer XML makes Encrypt throw before the data file is touched.
            byte[] CypherText = this.CryptoProvider.Encrypt(PlainText, false);

            // Create truncates any existing data file, so each call replaces the stored settings.
            FS = new System.IO.FileStream(this.FileName, System.IO.FileMode.Create);
            FS.Write(CypherText, 0, CypherText.Length);
            FS.Close();
            XmlWriter.Close();
            MyStringWriter.Close();
        }

        public void Decrypt()
        {
            // With no data file, the current field values are written first, so the call reads
            // back exactly those values.
            if (!System.IO.File.Exists(this.FileName))
                this.Encrypt();

            System.IO.FileStream FS = new System.IO.FileStream(this.FileName, System.IO.FileMode.Open);
            byte[] CypherText = new byte[Convert.ToInt32(FS.Length)];
            FS.Read(CypherText, 0, Convert.ToInt32(FS.Length));
            FS.Close();

            // The padding flag must match the one in Encrypt. A key other than the one used for
            // encryption makes this throw.
            byte[] PlainBytes = this.CryptoProvider.Decrypt(CypherText, false);

            char[] PlainChars = new char[PlainBytes.Length];
            // Each byte becomes the character with the same code, undoing the
            // one-byte-per-character step in Encrypt.
            PlainBytes.CopyTo(PlainChars, 0);

            string strPlainText = new string(PlainChars);

            System.IO.StringReader MyStringReader = new System.IO.StringReader(strPlainText);

            System.Xml.XmlDocument XmlDoc;
            System.Xml.XmlTextReader XmlReader = new System.Xml.XmlTextReader(MyStringReader);
            XmlReader.DtdProcessing = System.Xml.DtdProcessing.Prohibit;
            XmlDoc = new System.Xml.XmlDocument();
            XmlDoc.Load(XmlReader);

            // SelectSingleNode returns null for a missing element, so a document without any of
            // these five children fails on the InnerText access.
            string strNode = "/Configuration/Data/";
            this.Server = XmlDoc.SelectSingleNode(strNode + "Server").InnerText;
            this.Database = XmlDoc.SelectSingleNode(strNode + "Database").InnerText;
            this.User = XmlDoc.SelectSingleNode(strNode + "User").InnerText;
            this.Password = XmlDoc.SelectSingleNode(strNode + "Password").InnerText;
            this.Provider = XmlDoc.SelectSingleNode(strNode + "Provider").InnerText;

            MyStringReader.Close();
            XmlReader.Close();
        }
    }
}
