/*
 * Tests the publishing layer: the mail settings file, the saving and loading of publishing
 * directives, and a folder of directives. A directive's email, directory and FTP sections are
 * saved to a file and read back. The settings file stores the password in a form other than as
 * typed. Workbook publishing links are kept in one custom XML part of the workbook.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Evdavia.NET.Publishing;
using Evdavia.NET.Publishing.Interfaces;
using Xunit;

namespace Tests
{
    // The code builds paths with backslashes: run with MONO_IOMAP=all, as the README says.
    public class PublishingTests
    {
        /// <summary>
        /// Returns a unique path under the temp folder without creating it, so each test gets its
        /// own folder or file name.
        /// </summary>
        private static string TempFolder()
        {
            return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
        }

        /// <summary>
        /// Fills the email, directory and FTP sections of a directive, so a round trip checks that
        /// each section survives saving.
        /// </summary>
        private static PublishingDirective Directive(string to)
        {
            var directive = new PublishingDirective(new EmailMessage { To = to, Subject = "Hi", isEnabled = true });
            directive.EmaileDirective.FileDetails = new FileOutput { FileName = "out.pdf", Format = new eFileFormatInfo(eFileFormat.PDF) };
            directive.DirectoryDirective.Location = "out";
            directive.DirectoryDirective.isEnabled = true;
            // PortNumber is set through a cast to FTPDirective because the property is reached on
            // that type.
            directive.FTPDirective.Server = "ftp.example";
            ((FTPDirective)directive.FTPDirective).PortNumber = 21;
            return directive;
        }

        [Fact]
        public void EmailSettingsAreCreatedWithDefaultsSavedAndRemoved()
        {
            // Deletes any settings file a previous run left, so the constructor below has to
            // create one with defaults.
            new EmailSettings("").Remove();
            var settings = new EmailSettings("");
            // Just building the settings writes the file; the defaults are port 25 and the OUTLOOK
            // option.
            Assert.True(File.Exists(EmailSettings.GetFilePath()));
            Assert.Equal(25, settings.PortNumber);
            Assert.Equal(EmailSettings.MailServerOption.OUTLOOK, settings._MailServerOption);

            settings.SMTPOutgoingMailServer = "smtp.example";
            settings.PortNumber = 587;
            settings.useSSL = true;
            settings.SMTPPassword = "s3cret";
            settings.Save();
            // The saved text must not hold the password as typed, yet the reload below gives
            // "s3cret" back, so loading reverses what saving did to it.
            Assert.DoesNotContain("s3cret", File.ReadAllText(EmailSettings.GetFilePath()));
            var loaded = new EmailSettings("");
            Assert.Equal("smtp.example", loaded.SMTPOutgoingMailServer);
            Assert.Equal(587, loaded.PortNumber);
            Assert.True(loaded.useSSL);
            Assert.Equal("s3cret", loaded.SMTPPassword);

            // A file saved with the password as it stands still reads.
            File.WriteAllText(EmailSettings.GetFilePath(), Regex.Replace(loaded.XML, "<SMTPPassword>.*</SMTPPassword>", "<SMTPPassword>old</SMTPPassword>"));
            // A plain "old" in the file loads unchanged as "old".
            Assert.Equal("old", new EmailSettings("").SMTPPassword);

            loaded.Remove();
            Assert.False(File.Exists(EmailSettings.GetFilePath()));
        }

        [Fact]
        public void DirectiveReadsBackWhatItSaved()
        {
            // Adds ".rul" to the unique path so it serves as a directive file name.
            var path = TempFolder() + ".rul";
            Directive("a@b.c").Save(path);

            var loaded = new PublishingDirective(path);
            Assert.Equal("a@b.c", loaded.EmaileDirective.To);
            Assert.Equal("Hi", loaded.EmaileDirective.Subject);
            Assert.Equal(eFileFormat.PDF, loaded.EmaileDirective.FileDetails.Format.fileFormat);
            Assert.Equal("out", loaded.DirectoryDirective.Location);
            Assert.True(loaded.DirectoryDirective.isEnabled);
            Assert.Equal("ftp.example", loaded.FTPDirective.Server);
            Assert.Equal(21, ((FTPDirective)loaded.FTPDirective).PortNumber);
        }

        [Fact]
        public void DirectivesFolderListsRenamesAndDeletes()
        {
            var folder = TempFolder();
            var manager = new PublishingDirectivesManager(folder);
            Directive("a@b.c").Save(Path.Combine(folder, "Monthly.rul"));
            Directive("d@e.f").Save(Path.Combine(folder, "Weekly.rul"));
            // The manager lists directives in no asserted order, so the addresses are sorted
            // before comparing.
            Assert.Equal(new[] { "a@b.c", "d@e.f" }, manager.getAllEmailDirectives().Select(m => m.To).OrderBy(t => t));

            // Rename takes the old name with ".rul" and the new name without it, and delete takes
            // a bare name; the single file left shows that ".rul" was added to "Quarterly".
            manager.RenameDirective("Monthly.rul", "Quarterly");
            manager.DeleteDirective("Weekly");
            Assert.Equal("Quarterly.rul", Path.GetFileName(manager.FileList().Single()));
        }

        [Fact]
        public void MissingDirectivesAndFileNamesFail()
        {
            var folder = TempFolder();
            var manager = new PublishingDirectivesManager(folder);
            // Assert.Throws matches the exact type, so these calls must throw Exception itself,
            // not a subclass.
            Assert.Throws<Exception>(() => manager.RenameDirective("Missing", "Other"));
            Assert.Throws<Exception>(() => manager.DeleteDirective("Missing"));

            // Building a directive from a path with no file does not throw; its fields stay null.
            var unsaved = new PublishingDirective(Path.Combine(folder, "Missing.rul"));
            Assert.Null(unsaved.EmaileDirective.To);
            // A directive made without a path has nowhere to save, and Save throws.
            Assert.Throws<Exception>(() => new PublishingDirective().Save());
        }

        [Fact]
        public void WorkbookKeepsOnePartWithItsPublishingLinks()
        {
            var book = new Excel.Application().Workbooks.Add();
            // An unrelated part is added first, so the count of 2 after two saves shows that
            // saving replaces its own part and leaves other parts alone.
            book.CustomXMLParts.Add("<Other id=\"x\"/>");
            var info = new WorkbookPublishingInfo(book);
            info.PublishingDirectiveLinks.Add(new WorksheetPublishingDirectiveLink { SheetName = "Sheet1", PublishingDirectiveName = "Monthly" });
            info.AutoDistributeFromScheduledReport = true;
            info.Save();
            info.Save();

            var loaded = new WorkbookPublishingInfo(book);
            Assert.Equal(2, book.CustomXMLParts.Count);
            Assert.True(loaded.AutoDistributeFromScheduledReport);
            // The link comes back as a general type and is cast to read the sheet and directive
            // names.
            var link = (WorksheetPublishingDirectiveLink)loaded.GetPublishingDirectiveLink(0);
            Assert.Equal("Sheet1", link.SheetName);
            Assert.Equal("Monthly", link.PublishingDirectiveName);
        }
    }
}
