/*
 * Keeps the mail settings shared by all users of the machine in one XML file. It also describes
 * what a publishing directive does with a report: e-mail it, save it to a folder or send it by
 * FTP. EmailSettings built with a path argument loads that file, and first writes defaults when
 * the file is missing; the SMTP password is stored in a form protected for the user who saves it.
 * PublishingDirective holds one EmailMessage, one DirectoryFileSaveDirective and one FTPDirective
 * and writes them to a single text file as three XML documents joined by ObjectSerializer's
 * delimiter, in that order. Loading splits the text and maps each part back by its position.
 */
using System;
using System.Xml.Serialization;
using Microsoft.Win32;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Evdavia.NET.Publishing.Interfaces;

namespace Evdavia.NET.Publishing
{
    /// <summary>
    /// Every public read/write property not marked XmlIgnore is written to the file, and
    /// XmlSerializer uses the parameterless constructor when reading it back.
    /// </summary>
    [Serializable()]
    [XmlRoot("EmailSettings")]
    public class EmailSettings
    {
        /// <summary>
        /// XmlSerializer stores these by member name, so renaming a member makes settings files
        /// that hold the old name fail to load.
        /// </summary>
        public enum MailServerOption
        {
            NONE,
            SMTP,
            EXCHANGE,
            OUTLOOK
        }

        /// <summary>
        /// Reads the file named by GetFilePath into a temporary instance and copies each stored
        /// value onto this one, because a constructor cannot replace its own instance. When no file
        /// exists it fills in defaults (port 25, no SSL, OUTLOOK, empty strings) and saves them at
        /// once, so the next load finds a file.
        /// </summary>
        public EmailSettings(string ConfigPath)
        {
            _filePath = EmailSettings.GetFilePath();
            if (System.IO.File.Exists(_filePath))
            {
                this.ConfigurationExists = true;

                string ObjXML = System.IO.File.ReadAllText(_filePath);
                // The temporary instance comes from the parameterless constructor, and the
                // ProtectedSMTPPassword setter has already unprotected its password, so
                // SMTPPassword is copied as plain text.
                EmailSettings cfg = (EmailSettings)ObjectSerializer.Deserialize(ObjXML, typeof(EmailSettings));

                this.ConfigurationExists = true;
                this.ExchangeServer = cfg.ExchangeServer;
                this.ExchUserName = cfg.ExchUserName;
                this.SMTPEmailAddr = cfg.SMTPEmailAddr;
                this.SMTPLogonUserName = cfg.SMTPLogonUserName;
                this.SMTPOutgoingMailServer = cfg.SMTPOutgoingMailServer;
                this.SMTPPassword = cfg.SMTPPassword;
                this.SMTPYourName = cfg.SMTPYourName;
                this.useSSL = cfg.useSSL;
                this.PortNumber = cfg.PortNumber;
                this._MailServerOption = cfg._MailServerOption;

            }
            else
            {
                this.ConfigurationExists = true;
                this.useSSL = false;
                this.ExchangeServer = "";
                this.ExchUserName = "";
                this.SMTPEmailAddr = "";
                this.SMTPLogonUserName = "";
                this.SMTPOutgoingMailServer = "";
                this.SMTPPassword = "";
                this.SMTPYourName = "";
                this.PortNumber = 25;
                this._MailServerOption = MailServerOption.OUTLOOK;
                this.Save();
            }
        }

        /// <summary>
        /// Reads nothing, so every property keeps its type default until set: strings null,
        /// PortNumber 0 and _MailServerOption NONE, the first member.
        /// </summary>
        public EmailSettings()
        {
            _filePath = EmailSettings.GetFilePath();
        }

        /// <summary>
        /// Target of Save and Remove; both constructors set it from GetFilePath, and FilePath can
        /// change it.
        /// </summary>
        private string _filePath;

        public void Save()
        {
            // File.WriteAllText does not create folders, so the folder is made first on a first
            // save.
            string FolderPath = GetFolderPath();
            if (!System.IO.Directory.Exists(FolderPath))
            {
                try
                {
                    System.IO.Directory.CreateDirectory(FolderPath);
                }
                catch (Exception ex)
                {
                    throw ex;
                }
            }


            // Overwrites the whole file with the current values, and the password goes out only in
            // protected form through ProtectedSMTPPassword.
            System.IO.File.WriteAllText(_filePath, ObjectSerializer.Serialize(this, typeof(EmailSettings)));
        }

        public void Remove()
        {
            // File.Delete does nothing when the file is already gone, and this instance keeps its
            // values in memory.
            System.IO.File.Delete(_filePath);
        }

        /// <summary>
        /// Both paths are built by plain concatenation with a backslash, so GetFilePath is always
        /// the settings file inside GetFolderPath.
        /// </summary>
        public static string GetFolderPath()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\BiCore";
        }

        public static string GetFilePath()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\BiCore\\EmailSettings.xml";
        }

        public string ExchangeServer { get; set; }
        public string ExchUserName { get; set; }
        public string SMTPYourName { get; set; }
        public string SMTPEmailAddr { get; set; }
        public string SMTPOutgoingMailServer { get; set; }        
        public string SMTPLogonUserName { get; set; }
        /// <summary>
        /// Kept out of the XML so the plain password is never written; ProtectedSMTPPassword
        /// carries it under the same element name.
        /// </summary>
        [XmlIgnore]
        public string SMTPPassword { get; set; }

        /// <summary>
        /// The SMTP password as the settings file holds it. The file is shared by the machine's
        /// users, so the password is protected for the user who saves it. A value this user cannot
        /// unprotect, as in a file saved before passwords were protected, is taken as it stands.
        /// </summary>
        [XmlElement("SMTPPassword")]
        public string ProtectedSMTPPassword
        {
            // Each read encrypts afresh with the Windows data protection API for the current user
            // and returns Base64, so two serializations of the same password give different text.
            // A null password yields null, and XmlSerializer then omits the element.
            get { return SMTPPassword == null ? null : Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(SMTPPassword), null, DataProtectionScope.CurrentUser)); }
            set
            {
                try
                {
                    // FormatException comes from text that is not Base64, and
                    // CryptographicException from a blob this user cannot unprotect.
                    SMTPPassword = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(value), null, DataProtectionScope.CurrentUser));
                }
                catch (FormatException)
                {
                    SMTPPassword = value;
                }
                catch (CryptographicException)
                {
                    SMTPPassword = value;
                }
            }
        }
        public int PortNumber { get; set; }
        public bool useSSL { get; set; }
        public MailServerOption _MailServerOption { get; set; }

        [XmlIgnore]
        public bool ConfigurationExists { get; set; }

        /// <summary>
        /// Changing it redirects only Save and Remove; the path constructor always reads
        /// GetFilePath.
        /// </summary>
        [XmlIgnore] 
        public string FilePath
        {
            get { return _filePath; }
            set { _filePath = value; }
        }
        /// <summary>
        /// Serializes the current values, so the password appears here in protected form too.
        /// </summary>
        [XmlIgnore]
        public String XML
        {
            get
            {
                return ObjectSerializer.Serialize(this, typeof(EmailSettings));
            }
        }



        private FileOutput _FileDetails = new FileOutput();
        /// <summary>
        /// Not saved with the settings, so each instance starts with an empty FileOutput.
        /// </summary>
        [XmlIgnore]
        public FileOutput FileDetails
        {
            get { return this._FileDetails; }
            set { this._FileDetails = value; }
        }



    }

    /// <summary>
    /// Serialized as the first part of a directive file; isEnabled and FileDetails are saved along
    /// with the address fields.
    /// </summary>
    [Serializable()]
    [XmlRoot("EmailMessage")]
    public class EmailMessage : IEmailMessage
    {
        private FileOutput _FileDetails = new FileOutput();
        private Boolean _isEnabled;

        public String To { get; set; }
        public String CC { get; set; }
        public String BCC { get; set; }
        public String Subject { get; set; }
        public String Body { get; set; }
        public String Attachments { get; set; }

        public Boolean isEnabled
        {
            get { return this._isEnabled; }
            set { this._isEnabled = value; }
        }

        public String XML
        {
            get
            {
                return ObjectSerializer.Serialize(this, typeof(EmailMessage));
            }
        }

        public FileOutput FileDetails
        {
            get { return this._FileDetails; }
            set { this._FileDetails = value; }
        }
    }

    public class PublishingDirective : IPublishDirective
    {
        
        

        public PublishingDirective()
        {
        }

        /// <summary>
        /// Loads the file if it exists and records its name either way, so a directive for a new
        /// name starts with empty destinations and Save() writes it there.
        /// </summary>
        public PublishingDirective(string FileName)
        {
            this.Load(FileName);
            this.File = FileName;
        }

        /// <summary>
        /// Wraps the caller's message; File stays null, so Save() throws until Save(filename) has
        /// been used.
        /// </summary>
        public PublishingDirective(EmailMessage EmailMsg)
        {
            this._email = EmailMsg;
        }

        /// <summary>
        /// Each destination starts as an empty default, so the properties never return null and
        /// Deserialize can copy values into them.
        /// </summary>
        EmailMessage _email = new EmailMessage();
        DirectoryFileSaveDirective _dirSave = new DirectoryFileSaveDirective();
        FTPDirective _ftpDirective = new FTPDirective();

        public String File { get; set; }



        public IEmailMessage EmaileDirective
        {
            get
            {
                return this._email;
            }
            set
            {
                // Only EmailMessage instances are accepted, and any other IEmailMessage causes an
                // InvalidCastException. The directory and FTP setters cast the same way.
                this._email = (EmailMessage)value;
            }
        }

        public ISMSMessage SMSDirective
        {
            get
            {
                throw new NotImplementedException();
            }
            set
            {
                throw new NotImplementedException();
            }
        }

        public IWebPublishPoint WebDirective
        {
            get
            {
                throw new NotImplementedException();
            }
            set
            {
                throw new NotImplementedException();
            }
        }

        public ISharePoint SharePointDirective
        {
            get
            {
                throw new NotImplementedException();
            }
            set
            {
                throw new NotImplementedException();
            }
        }

        public IDirectoryPublishPoint DirectoryDirective
        {
            get
            {
                return this._dirSave;
            }
            set
            {
                this._dirSave = (DirectoryFileSaveDirective)value;
            }
        }

        public IFTPPublishPoint FTPDirective
        {
            get
            {
                return this._ftpDirective;
            }
            set
            {
                this._ftpDirective = (FTPDirective)value;
            }
        }

        /// <summary>
        /// Joins the parts in the fixed order email, directory, FTP that Deserialize relies on.
        /// Each part is a complete XML document with its own declaration.
        /// </summary>
        public string XML()
        {
            string sRes = "";
            sRes += this._email.XML;
            sRes += ObjectSerializer.ObjectFileDelimiter();
            sRes += this._dirSave.XML;
            sRes += ObjectSerializer.ObjectFileDelimiter();
            sRes += this._ftpDirective.XML;
            return sRes;
        }

        public void Save()
        {
            // Save() needs a name from the file constructor or from an earlier Save(filename).
            if (this.File == null)
            {
                throw new Exception("File name not specified");
            }
            Save(this.File);
        }

        public void Save(string filename)
        {
            // Overwrites any existing file, and the name is recorded only after the write
            // succeeds.
            System.IO.File.WriteAllText(filename, XML());
            this.File = filename;
        }

        private void Load(string filename)
        {
            // A missing file is not an error; the defaults stay in place.
            if (System.IO.File.Exists(filename))
            {
                string sFileText = System.IO.File.ReadAllText(filename);
                Deserialize(sFileText);
            }
        }

        private void Deserialize(string XML)
        {
            EmailMessage _om=null;
            DirectoryFileSaveDirective _dir=null;
            FTPDirective _ftpD = null;

            // Splitting on the exact delimiter yields one part per object. For example, email XML,
            // delimiter, nothing, delimiter, FTP XML gives three parts: the empty middle one is
            // skipped and the directory keeps its defaults.
            string[] parts = XML.Split(new string[]{ObjectSerializer.ObjectFileDelimiter()}, StringSplitOptions.None);
            
            string strOutput="";
            int iCount = 0;
            foreach (string strPart in parts)
            {
                strOutput = strPart.Trim();
                if (strOutput.Length > 0)
                {
                    if (iCount == 0)
                    {
                        _om = ((EmailMessage)ObjectSerializer.Deserialize(strOutput, typeof(EmailMessage)));
                    }
                    if (iCount == 1)
                    {
                        _dir = ((DirectoryFileSaveDirective)ObjectSerializer.Deserialize(strOutput, typeof(DirectoryFileSaveDirective)));
                    }
                    if (iCount == 2)
                    {
                        _ftpD = ((FTPDirective)ObjectSerializer.Deserialize(strOutput, typeof(FTPDirective)));
                    }
                }
                // The counter also advances for empty parts, so position rather than content
                // decides the type, and any parts after the third are ignored.
                iCount++;
            }

            // Values are copied onto the existing objects through the interface properties rather
            // than replacing the objects.
            if (_om != null)
            {
                this.EmaileDirective.Body = _om.Body;
                this.EmaileDirective.To = _om.To;
                this.EmaileDirective.CC = _om.CC;
                this.EmaileDirective.BCC = _om.BCC;
                this.EmaileDirective.Attachments = _om.Attachments;
                this.EmaileDirective.Subject = _om.Subject;
                this.EmaileDirective.FileDetails = _om.FileDetails;
                this.EmaileDirective.isEnabled = _om.isEnabled;
            }
            if (_dir!=null)
            {
                this.DirectoryDirective.Location = _dir.Location;
                this.DirectoryDirective.FileDetails = _dir.FileDetails;
                this.DirectoryDirective.isEnabled = _dir.isEnabled;
            }
            // PortNumber exists only on the concrete FTPDirective and not on IFTPPublishPoint, so
            // the last assignment casts to reach it.
            if (_ftpD!=null)
            {
                this.FTPDirective.isEnabled = _ftpD.isEnabled;
                this.FTPDirective.FileDetails = _ftpD.FileDetails;
                this.FTPDirective.Server = _ftpD.Server;
                this.FTPDirective.Username = _ftpD.Username;
                this.FTPDirective.Password = _ftpD.Password;
                this.FTPDirective.Folder = _ftpD.Folder;
                ((FTPDirective)this.FTPDirective).PortNumber = _ftpD.PortNumber;
            }
        }

    }
}
