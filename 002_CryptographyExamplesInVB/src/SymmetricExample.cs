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
        private byte[] iv;
        private byte[] key;
        private string filename = @"c:\SymmetricExample.xml";
        public string Database;
        public string Password;
        public string Provider;
        public string Server;
        public string User;
        private RijndaelManaged cryptoprovider;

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
            if (!File.Exists(this.filename))
            {
                this.Encrypt();
            }
            try
            {
                stream = new FileStream(this.filename, FileMode.Open);
                ICryptoTransform transform1 = this.cryptoprovider.CreateDecryptor(this.key, this.iv);
                CryptoStream stream2 = new CryptoStream(stream, transform1, CryptoStreamMode.Read);
                XmlTextReader reader = new XmlTextReader(stream2);
                reader.DtdProcessing = DtdProcessing.Prohibit;
                document = new XmlDocument();
                string name = "/Configuration/Data/";
                document.Load(reader);
                reader.Close();
                stream2.Close();
                stream.Close();
                this.Server = document.SelectSingleNode(name + "Server").InnerText;
                this.Database = document.SelectSingleNode(name + "Database").InnerText;
                this.User = document.SelectSingleNode(name + "User").InnerText;
                this.Password = document.SelectSingleNode(name + "Password").InnerText;
                this.Provider = document.SelectSingleNode(name + "Provider").InnerText;
            }
            catch (CryptographicException exception)
            {
                ProjectData.SetProjectError(exception);
                CryptographicException ex = exception;
                this.Server = "";
                this.Database = "";
                this.Provider = "";
                this.User = "";
                this.Password = "";
                MessageBox.Show("Invalid encryption key!\nDetails: " + ex.Message, "Cryptography Example", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                ProjectData.ClearProjectError();
            }
            catch (ArgumentException exception2)
            {
                ProjectData.SetProjectError(exception2);
                ArgumentException exception = exception2;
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
                if (stream != null)
                {
                    stream.Close();
                }
            }
        }

        public void Encrypt()
        {
            FileStream stream = new FileStream(this.filename, FileMode.Create);
            ICryptoTransform transform1 = this.cryptoprovider.CreateEncryptor(this.key, this.iv);
            CryptoStream stream2 = new CryptoStream(stream, transform1, CryptoStreamMode.Write);
            XmlTextWriter writer = new XmlTextWriter(stream2, Encoding.UTF8);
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
            writer.Close();
            stream2.Close();
            stream.Close();
        }
    }
}
