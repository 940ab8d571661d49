/*
 * Provides the parts that directives and workbooks are stored with. ObjectSerializer turns objects
 * into XML text and back and defines the separator between the parts of a directive file;
 * FileOutput, FTPDirective and DirectoryFileSaveDirective are the serializable pieces of a
 * directive. WorkbookPublishingInfo keeps the links between worksheets and directive names inside
 * a workbook as a custom XML part. That part is reached through late-bound reflection calls and
 * found by its id attribute through CustomXMLPartsUtilities. PublishingDirectivesManager lists,
 * loads, renames and deletes the .rul directive files in one folder.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Collections;
using System.Reflection;
using System.Xml;
using Microsoft.Win32;
using System.IO;
using Evdavia.NET.Publishing.Interfaces;

namespace Evdavia.NET.Publishing
{
     public class WorksheetPublishingDirectiveLink
    {
        public string SheetName { get;set;}
        public string PublishingDirectiveName { get; set; }
    }

     public class WorksheetPublishingDirectiveLinkList : List<WorksheetPublishingDirectiveLink>
     {
     }

     public abstract class ObjectSerializer
     {
         /// <summary>
         /// A new XmlSerializer is built on every call. The text comes from a StringWriter, so its
         /// XML declaration names UTF-16 whatever encoding the file is later written in.
         /// </summary>
         public static string Serialize(Object objSave, Type objType)
         {
             System.Xml.Serialization.XmlSerializer objSerializer = new System.Xml.Serialization.XmlSerializer(objType);
             System.IO.StringWriter textWriter = new System.IO.StringWriter();
             objSerializer.Serialize(textWriter, objSave);
             return textWriter.ToString();
         }

         /// <summary>
         /// XmlSerializer throws InvalidOperationException when the text is not a document whose
         /// root matches the given type.
         /// </summary>
         public static Object Deserialize(string XML, Type objType)
         {
             System.Xml.Serialization.XmlSerializer objSerializer = new System.Xml.Serialization.XmlSerializer(objType);
             return objSerializer.Deserialize(new System.IO.StringReader(XML));
         }

         /// <summary>
         /// Made of two line breaks, a pipe and two line breaks, all using Environment.NewLine.
         /// Files are split on this exact string, so the line breaks in a file must match those of
         /// the process reading it.
         /// </summary>
         public static string ObjectFileDelimiter()
         {
             string sRes = "";
             sRes += Environment.NewLine;
             sRes += Environment.NewLine;
             sRes += "|";
             sRes += Environment.NewLine;
             sRes += Environment.NewLine;
             return sRes;
         }
     }


    
    /// <summary>
    /// Written as an element inside each destination's XML, not as a document of its own.
    /// </summary>
    [Serializable, XmlRoot("FileOutput")]
    public class FileOutput : IFileOutput
    {
        public String FileName { get; set; }
        public eFileFormatInfo Format { get; set; }
        public Boolean DistributeSeparateDocs { get; set; }
    }

    /// <summary>
    /// Third part of a directive file; PortNumber is saved with it even though only this class, not
    /// IFTPPublishPoint, exposes it.
    /// </summary>
    [Serializable()]
    [XmlRoot("FTPDirective")]
    public class FTPDirective : IFTPPublishPoint
    {
        private FileOutput _FileDetails = new FileOutput();
        private Boolean _isEnabled;

        public bool isEnabled
        {
            get { return _isEnabled; }
            set { this._isEnabled = value; }
        }

        public FileOutput FileDetails
        {
            get { return this._FileDetails; }
            set { this._FileDetails = value; }
        }

        public String XML
        {
            get
            {
                return ObjectSerializer.Serialize(this, typeof(FTPDirective));
            }
        }

        public string Username{get;set;}
        public string Password { get; set; }
        public string Server { get; set; }
        public String Folder { get; set; }
        public Int32 PortNumber { get; set; }
    }


    [Serializable()]
    [XmlRoot("DirectoryFileSaveDirective")]
    public class DirectoryFileSaveDirective : IDirectoryPublishPoint
    {
        private FileOutput _FileDetails = new FileOutput();
        private Boolean _isEnabled;

        public string Location { get; set; }

        public Boolean isEnabled { 
            get { return this._isEnabled;  }
            set { this._isEnabled = value;  }
        }

        public FileOutput FileDetails
        {
            get { return this._FileDetails; }
            set { this._FileDetails = value; }
        }

        public String XML
        {
            get
            {
                return ObjectSerializer.Serialize(this, typeof(DirectoryFileSaveDirective));
            }
        }

    }

    public class  WorkbookPublishingInfo
    {
        /// <summary>
        /// Fixed id written as the root's id attribute; CustomXMLPartsUtilities finds the
        /// workbook's part by comparing against it.
        /// </summary>
        public const string CUSTOM_XML_PART_ID = "f1d65eda-4999-4c53-9bad-7a9dfbe339b1";

        /// <summary>
        /// Late-bound workbook object. It stays null with the parameterless constructor, which
        /// XmlSerializer uses, so Save needs an instance built with the one-argument constructor.
        /// </summary>
        private object _workBook;
        private WorksheetPublishingDirectiveLinkList _PublishingDirectiveLinks = new WorksheetPublishingDirectiveLinkList();

        public WorkbookPublishingInfo()
        {
        }

        /// <summary>
        /// Looks up the part first and loads it if present; otherwise the empty link list stays.
        /// The workbook is stored only afterwards, so a failed load leaves no instance holding it.
        /// </summary>
        public WorkbookPublishingInfo(object workBook)
        {
            object objDefinitionXMLPart = CustomXMLPartsUtilities.GetCustomXMLPartForSerialisedXLBIObject(workBook, this.ID);
            if (objDefinitionXMLPart != null)
            {
                // The part's XML property is read by name through reflection, because the workbook
                // is known only as object.
                string sDefinition = (string)objDefinitionXMLPart.GetType().InvokeMember("XML", BindingFlags.GetProperty, null, objDefinitionXMLPart, null);
                this.LoadFromString(sDefinition);
            }
            _workBook = workBook;
        }

        private void LoadFromString(string xmlString)
        {
            // Deserializes into a second instance and copies its values, because a constructor
            // cannot replace its own instance.
            System.Xml.Serialization.XmlSerializer XmlSerializer = new System.Xml.Serialization.XmlSerializer(this.GetType());
            System.IO.StringReader TextReader = new System.IO.StringReader(xmlString);
            WorkbookPublishingInfo _instance = (WorkbookPublishingInfo)XmlSerializer.Deserialize(TextReader);
            TextReader.Close();
            this.ID = _instance.ID;
            this.PublishingDirectiveLinks = _instance.PublishingDirectiveLinks;
            this.AutoDistributeFromScheduledReport = _instance.AutoDistributeFromScheduledReport;
        }

        /// <summary>
        /// Always returns the constant. The empty setter lets XmlSerializer, which needs both get
        /// and set, write the attribute, and any id read back on load is discarded.
        /// </summary>
        [XmlAttribute("id")]
        public string ID
        {
            get { return WorkbookPublishingInfo.CUSTOM_XML_PART_ID; }
            set { }
        }

        [XmlAttribute("AutoDistributeFromScheduledReport")]
        public bool AutoDistributeFromScheduledReport { get;set;}

        public WorksheetPublishingDirectiveLinkList PublishingDirectiveLinks
        {
            get { return this._PublishingDirectiveLinks; }
            set { this._PublishingDirectiveLinks = value; }
        }

        /// <summary>
        /// Builds a fresh object array on each read, so changes to the array do not reach the list.
        /// </summary>
        public object[] PublishingDirectiveLinksCollection
        {
            get
            {
                ArrayList a = new ArrayList();
                foreach (WorksheetPublishingDirectiveLink link in this._PublishingDirectiveLinks)
                {
                    a.Add(link);
                }
                return a.ToArray();
            }
        }

        public int PublishingDirectiveLinksCount
        {
            get
            {
                // The setter can store null, which counts as zero here.
                if (_PublishingDirectiveLinks != null)
                    return _PublishingDirectiveLinks.Count;
                return 0;
            }
        }

        /// <summary>
        /// Zero-based; an index outside 0 to Count-1 throws ArgumentOutOfRangeException.
        /// </summary>
        public Object GetPublishingDirectiveLink(Int16 index)
        {
            return _PublishingDirectiveLinks[index];
        }

        /// <summary>
        /// Serializes before touching the workbook, so an error there leaves the old part in place.
        /// The old part is looked up before the new one is added, so only the earlier copy is
        /// deleted and the workbook ends with one part for this id.
        /// </summary>
        public void Save()
        {
            System.Xml.Serialization.XmlSerializer MySerializer = new System.Xml.Serialization.XmlSerializer(this.GetType());
            System.IO.StringWriter SerialStream = new System.IO.StringWriter();
            object existingXMLCustomPart = CustomXMLPartsUtilities.GetCustomXMLPartForSerialisedXLBIObject(_workBook, this.ID);
            MySerializer.Serialize(SerialStream, this);
            if (existingXMLCustomPart != null)
            {
                existingXMLCustomPart.GetType().InvokeMember("Delete", BindingFlags.InvokeMethod, null, existingXMLCustomPart, null);
            }
            object objocpCustomXMLParts = _workBook.GetType().InvokeMember("CustomXMLParts", BindingFlags.GetProperty, null, _workBook, null);
            objocpCustomXMLParts.GetType().InvokeMember("Add", BindingFlags.InvokeMethod, null, objocpCustomXMLParts, new object[] { SerialStream.ToString() });
        }
    }

    public class PublishingDirectivesManager
    {
        private const string DIRECTIVE_FILE_EXTENSION = "rul";
        private string _disPath = "";

        /// <summary>
        /// Creates the folder when it is missing, so FileList can enumerate it straight away.
        /// </summary>
        public PublishingDirectivesManager(string disPath)
        {
            _disPath = disPath;
            if (!System.IO.Directory.Exists(disPath))
            {
                System.IO.Directory.CreateDirectory(_disPath);
            }
        }

        public string[] FileList()
        {
            return System.IO.Directory.GetFiles(_disPath, "*." + DIRECTIVE_FILE_EXTENSION);
        }

        public List<Object> getAllOutLookObjects()
        {
            return new List<object>();
        }

        /// <summary>
        /// Loads every .rul file in full through PublishingDirective and keeps only its e-mail
        /// part, in the order Directory.GetFiles returns.
        /// </summary>
        public List<EmailMessage> getAllEmailDirectives()
        {
            List<EmailMessage> ecol = new List<EmailMessage>();

            PublishingDirective pd;
            foreach (string FN in FileList())
            {
                pd = new PublishingDirective(FN);
                ecol.Add((EmailMessage)pd.EmaileDirective);
                
            }

            return ecol;
        }

        public void RenameDirective(string Name, string NewName)
        {
            string sFile="";
            string sNewFile="";
            string sExt="";
            int iLen = 0;

            // Name may carry the extension or not, and the check ignores case: 'Weekly' becomes
            // 'Weekly.rul' and 'Weekly.RUL' is kept as is. A name of four characters or fewer
            // always gets the extension, so '.rul' becomes '.rul.rul'. NewName always has '.rul'
            // appended.
            iLen = Name.Length;
            sExt = iLen > 4 ? Name.Substring(Name.Length - 4) : "";
            if (sExt.ToLower()!=".rul")
            {
                Name += ".rul";
            }
            
            sFile = _disPath + "\\" + Name;
            sNewFile = _disPath + "\\" + NewName + ".rul";

            // File.Move throws IOException if the new name already exists, and a missing source
            // raises an Exception that names the path.
            if (System.IO.File.Exists(sFile))
            {
                System.IO.File.Move(sFile, sNewFile);
            }
            else
            {
                throw new Exception(string.Format("The file {0} does not exist", sFile));
            }
        }

        /// <summary>
        /// Always appends .rul, unlike RenameDirective, so Name must be given without it:
        /// 'Weekly.rul' would look for 'Weekly.rul.rul' and throw.
        /// </summary>
        public void DeleteDirective(string Name)
        {
            string sFile = "";
            int iLen = 0;

            iLen = Name.Length;
            Name += ".rul";

            sFile = _disPath + "\\" + Name;

            if (System.IO.File.Exists(sFile))
            {
                System.IO.File.Delete(sFile);
            }
            else
            {
                throw new Exception(string.Format("The file {0} does not exist", sFile));
            }
        }
    } 

    class CustomXMLPartsUtilities
    {
        /// <summary>
        /// Walks the workbook's CustomXMLParts by 1-based index, getting each part by passing the
        /// index to the CustomXMLParts property, and checks every attribute of the part's root
        /// element. Returns the first part with an attribute whose base name is ID and whose text
        /// equals id, both compared ignoring case, or null when none matches. The found flag
        /// carries the inner break out of the outer loop.
        /// </summary>
        public static object GetCustomXMLPartForSerialisedXLBIObject(object workBook, string id)
        {
            bool found = false;
            object objXMLPart = null;

            object oCustomXMLParts = workBook.GetType().InvokeMember("CustomXMLParts", BindingFlags.GetProperty, null, workBook, null);
            int count = (int)oCustomXMLParts.GetType().InvokeMember("Count", BindingFlags.GetProperty, null, oCustomXMLParts, null);
            for (int i = 1; i <= count; i++)
            {
                object o = workBook.GetType().InvokeMember("CustomXMLParts", BindingFlags.GetProperty, null, workBook, new object[] { i });
                object root = o.GetType().InvokeMember("DocumentElement", BindingFlags.GetProperty, null, o, null);
                object attribs = root.GetType().InvokeMember("Attributes", BindingFlags.GetProperty, null, root, null);
                int attribCount = (int)attribs.GetType().InvokeMember("Count", BindingFlags.GetProperty, null, attribs, null);
                // A root without attributes is skipped at once.
                if (attribCount > 0)
                {
                    for (int j = 1; j <= attribCount; j++)
                    {
                        object att = root.GetType().InvokeMember("Attributes", BindingFlags.GetProperty, null, root, new object[] { j });
                        string baseName = (string)att.GetType().InvokeMember("BaseName", BindingFlags.GetProperty, null, att, null);
                        string attText = (string)att.GetType().InvokeMember("Text", BindingFlags.GetProperty, null, att, null);
                        if (baseName.ToUpper() == "ID" && attText.ToUpper() == id.ToUpper())
                        {
                            found = true;
                            objXMLPart = o;
                            break;
                        }
                    }
                    if (found)
                    {
                        break;
                    }
                }
            }
            return objXMLPart;

        }
    }

}
