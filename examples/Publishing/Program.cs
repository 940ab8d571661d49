// Example of the publishing library (004): saves a publishing directive, lists the directives
// folder, and stores a workbook's publishing links in the workbook (made through the Excel
// stand-in). Run with MONO_IOMAP=all, since the library builds paths with backslashes.
using System;
using System.IO;
using Evdavia.NET.Publishing;
using Evdavia.NET.Publishing.Interfaces;

class Program
{
    static void Main(string[] args)
    {
        string folder = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "directives");
        var manager = new PublishingDirectivesManager(folder);

        var directive = new PublishingDirective(new EmailMessage { To = "finance@example.com", Subject = "Monthly report", isEnabled = true });
        directive.EmaileDirective.FileDetails = new FileOutput { FileName = "Monthly.pdf", Format = new eFileFormatInfo(eFileFormat.PDF) };
        directive.Save(Path.Combine(folder, "Monthly.rul"));

        foreach (string file in manager.FileList())
            Console.WriteLine("directive " + Path.GetFileNameWithoutExtension(file) + ": e-mail to " + new PublishingDirective(file).EmaileDirective.To);

        var book = new Excel.Application().Workbooks.Add();
        var info = new WorkbookPublishingInfo(book);
        info.PublishingDirectiveLinks.Add(new WorksheetPublishingDirectiveLink { SheetName = "Sheet1", PublishingDirectiveName = "Monthly" });
        info.Save();
        string path = Path.Combine(folder, "Report.xlsx");
        book.SaveAs(path);

        var reopened = new WorkbookPublishingInfo(new Excel.Application().Workbooks.Open(path));
        var link = (WorksheetPublishingDirectiveLink)reopened.GetPublishingDirectiveLink(0);
        Console.WriteLine(path + ": " + reopened.PublishingDirectiveLinksCount + " publishing link(s), sheet " + link.SheetName + " -> "
            + link.PublishingDirectiveName);
    }
}
