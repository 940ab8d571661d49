/*
 * Declares the contracts for a publishing directive and its destinations (e-mail, SMS, web,
 * SharePoint, directory, FTP). It also defines the output file format that the e-mail, directory
 * and FTP destinations carry in FileDetails. eFileFormat lists the formats, and eFileFormatInfo
 * wraps one for XML serialization and adds a display text.
 */
using System;
using System.Xml.Serialization;


namespace Evdavia.NET.Publishing.Interfaces
{
    public interface IFileOutput
    {
        String FileName { get; set; }
        eFileFormatInfo Format { get; set; }
        Boolean DistributeSeparateDocs { get; set; }
    }

    public interface IPublishDirective
    {
        String File { get; set; }

        IEmailMessage EmaileDirective { get; set; }
        ISMSMessage SMSDirective { get; set; }
        IWebPublishPoint WebDirective { get; set; }
        ISharePoint SharePointDirective { get; set; }
        IDirectoryPublishPoint DirectoryDirective { get; set; }
        IFTPPublishPoint FTPDirective { get; set; }
    }

    public interface IEmailMessage
    {
        FileOutput FileDetails { get; set; }
        Boolean isEnabled { get; set; }
        String To { get; set; }
        String CC { get; set; }
        String BCC { get; set; }
        String Subject { get; set; }
        String Body { get; set; }
        String Attachments { get; set; }

        String XML { get; }
    }

    public interface ISMSMessage
    {
        String To { get; set; }
        String Body { get; set; }
    }

    public interface IWebPublishPoint
    {
        String Location { get; set; }
    }

    public interface ISharePoint
    {
        String Location { get; set; }

        String XML { get; }
    }

    public interface IDirectoryPublishPoint
    {
        String Location { get; set; }
        FileOutput FileDetails { get; set; }
        Boolean isEnabled { get; set; }
    }

    public interface IFTPPublishPoint
    {
        FileOutput FileDetails { get; set; }
        Boolean isEnabled { get; set; }
        String Server { get; set; }
        String Folder { get; set; }
        String Username { get; set; }
        String Password { get; set; }
    }

    

    /// <summary>
    /// XmlSerializer writes these by name, so renaming a member breaks saved directives; the
    /// numbers matter only for integer conversions.
    /// </summary>
    public enum eFileFormat
    {
        Excel97 = 0,
        Excel2007 = 1,
        Excel2007Macros = 2,
        PDF = 3,
        MHT = 4,
        HTML = 5
    }

    [Serializable, XmlRoot("eFileFormatInfo")]
    public class eFileFormatInfo
    {
        /// <summary>
        /// Has no setter, so XmlSerializer leaves it out and only fileFormat is stored. Any value
        /// without a case, including an out-of-range integer cast to the enum, falls to the empty
        /// string.
        /// </summary>
        public String value
        {
            get
            {
                switch (fileFormat)
                {
                    case eFileFormat.Excel97:
                        return "Excel 97-2003 Workbook (*.xls)";
                    case eFileFormat.Excel2007:
                        return "Excel Workbook (*.xlsx)";
                    case eFileFormat.Excel2007Macros:
                        return "Excel Macro-Enabled Workbook (*.xlsm)";
                    case eFileFormat.PDF:
                        return "PDF (*.pdf)";
                    case eFileFormat.MHT:
                        return "MHMTL (*.mht)";
                    default:
                        return "";
                }
            }
        }
        
        public eFileFormat fileFormat { get; set; }
        

        /// <summary>
        /// Needed by XmlSerializer; fileFormat then defaults to Excel97, the zero member.
        /// </summary>
        public eFileFormatInfo()
        {
            
        }

        public eFileFormatInfo(eFileFormat Format)
        {
            this.fileFormat = Format;
        }
    }
}
