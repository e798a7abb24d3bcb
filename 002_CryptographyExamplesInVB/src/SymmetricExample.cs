/*
 * Keeps a set of database connection settings in a file as a Rijndael-encrypted XML document and
 * loads them back. Encrypt writes the public fields as children of /Configuration/Data through an
 * encrypting CryptoStream. Decrypt reads the file through the matching decryptor and copies each
 * element's text back into the fields. Both use the key and IV set in the constructor, so any
 * instance can read a file written by another. Decrypt calls Encrypt first when the file is
 * absent, which writes the current field values.
 */
namespace CryptographyExamplesInVB
{
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.IO;
    using System.Security.Cryptography;
    using System.Text;
    using System.Windows.Forms;
    using System.Xml;

    public class SymmetricExample
    {
        /// <summary>
        /// The 16-byte IV matches Rijndael's default 128-bit block; both arrays are passed to every
        /// encryptor and decryptor created here.
        /// </summary>
        private byte[] iv;
        private byte[] key;
        private string filename = @"c:\SymmetricExample.xml";
        public string Database;
        public string Password;
        public string Provider;
        public string Server;
        public string User;
        private RijndaelManaged cryptoprovider;

        /// <summary>
        /// These defaults are what Encrypt writes when Decrypt finds no file.
        /// </summary>
        public SymmetricExample()
        {
            this.key = new byte[] { 0x00, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09, 0x0a, 0x0b, 0x0c, 0x0d, 0x0e, 0x0f };
            this.iv = new byte[] { 1, 2, 3, 4, 5, 6, 0x11, 8, 9, 10, 11, 12, 13, 14, 15, 0x10 };
            this.cryptoprovider = new RijndaelManaged();
            this.Server = "(local)";
            this.Database = "Northwind";
            this.User = "sa";
            this.Password = "";
            this.Provider = "SQLOLEDB";
        }

        public void Decrypt()
        {
            XmlDocument document;
            FileStream stream = null;
            // Writing the file first ensures that the open below finds one.
            if (!File.Exists(this.filename))
            {
                this.Encrypt();
            }
            try
            {
                stream = new FileStream(this.filename, FileMode.Open);
                ICryptoTransform decryptor = this.cryptoprovider.CreateDecryptor(this.key, this.iv);
                CryptoStream cryptoStream = new CryptoStream(stream, decryptor, CryptoStreamMode.Read);
                XmlTextReader reader = new XmlTextReader(cryptoStream);
                reader.DtdProcessing = DtdProcessing.Prohibit;
                document = new XmlDocument();
                string nodePath = "/Configuration/Data/";
                // Load pulls the whole decrypted stream, so decryption errors surface here as
                // CryptographicException.
                document.Load(reader);
                reader.Close();
                cryptoStream.Close();
                // Fields are assigned only after a successful Load, in the element order Encrypt
                // writes.
                this.Server = document.SelectSingleNode(nodePath + "Server").InnerText;
                this.Database = document.SelectSingleNode(nodePath + "Database").InnerText;
                this.User = document.SelectSingleNode(nodePath + "User").InnerText;
                this.Password = document.SelectSingleNode(nodePath + "Password").InnerText;
                this.Provider = document.SelectSingleNode(nodePath + "Provider").InnerText;
            }
            catch (CryptographicException exception)
            {
                // This records the exception in the Visual Basic Err object, and ClearProjectError
                // resets it after the message box.
                ProjectData.SetProjectError(exception);
                this.Server = "";
                this.Database = "";
                this.Provider = "";
                this.User = "";
                this.Password = "";
                MessageBox.Show("Invalid encryption key!\nDetails: " + exception.Message, "Cryptography Example", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                ProjectData.ClearProjectError();
            }
            catch (ArgumentException exception)
            {
                ProjectData.SetProjectError(exception);
                this.Server = "";
                this.Database = "";
                this.Provider = "";
                this.User = "";
                this.Password = "";
                MessageBox.Show("Invalid encryption key!\nDetails: " + exception.Message, "Cryptography Example", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                ProjectData.ClearProjectError();
            }
            finally
            {
                // If Load throws, the earlier closes are skipped, so the file handle is released
                // here.
                if (stream != null)
                {
                    stream.Close();
                }
            }
        }

        public void Encrypt()
        {
            // FileMode.Create truncates an existing file, so each call replaces all saved
            // settings.
            FileStream stream = new FileStream(this.filename, FileMode.Create);
            ICryptoTransform encryptor = this.cryptoprovider.CreateEncryptor(this.key, this.iv);
            CryptoStream cryptoStream = new CryptoStream(stream, encryptor, CryptoStreamMode.Write);
            XmlTextWriter writer = new XmlTextWriter(cryptoStream, Encoding.UTF8);
            writer.WriteStartDocument();
            writer.WriteStartElement("Configuration");
            writer.WriteStartElement("Data");
            writer.WriteElementString("Server", this.Server);
            writer.WriteElementString("Database", this.Database);
            writer.WriteElementString("User", this.User);
            writer.WriteElementString("Password", this.Password);
            writer.WriteElementString("Provider", this.Provider);
            writer.WriteEndElement();
            writer.WriteEndElement();
            writer.WriteEndDocument();
            // The close order is writer, then CryptoStream, then file. Closing the CryptoStream
            // writes the final padded block, which Decrypt needs to read the data back.
            writer.Close();
            cryptoStream.Close();
            stream.Close();
        }
    }
}
