/*
 * Drives the assistant's main window the way a user would, on a fresh SQLite FRx database built
 * from the schema and Specs, and on an Excel workbook with named ranges, tree info and a column
 * set. Each test gets its own temp folder and main form. A timer started in the constructor closes
 * every message box and keeps its text in _messages, so tests can assert on what was reported.
 * Modal dialogs are handled by WhenShown, which must be armed before the click that opens the
 * dialog, because that click does not return until the dialog closes. Pages are read back through
 * their grids, tree and Genie getters.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ClosedXML.Excel;
using Evdavia.XLBI;
using FRxConversionAssistant;
using Microsoft.VisualBasic;
using Xunit;

namespace Tests
{
    /// <summary>
    /// The assistant's window as the program runs it, on an FRx database and a workbook that the
    /// tests make. Needs a display (Xvfb under CI).
    /// </summary>
    [Collection("Windows")]
    public class AssistantTests : IDisposable
    {
        // Catalog INC: a header, two GL rows (Costs limited to tree unit East), a calculation, a
        // total of one row, a worksheet-linked row and an IF calculation; a GL and a CALC column;
        // the tree East with its unit NY. Catalog BAL has the same specs.
        private const string Specs = @"
insert into Control values ('6.7', '11027');
insert into Catalog (CatalogID, CatalogName, Description, CompanyCode, Spec_Set, RowFormat, ColumnLayout, TreeType, ReportingTree)
  values (1, 'INC', 'Income', 'C1', 'P', 'INCROW', 'INCCOL', 1, 'GEO'), (2, 'BAL', 'Balance', 'C1', 'P', 'INCROW', 'INCCOL', 1, 'GEO');
insert into [Row] (ID, Spec_Set, Name) values (4, 'P', 'INCROW');
insert into Row_Detail (ID, Row_Number, Row_Label, Description, Format_Code, Related_Rows, CR_Balance) values
  (4, 100, 'REV', 'Revenue', 5, '', 0), (4, 200, 'SAL', 'Sales', 0, '', 1), (4, 300, 'CST', 'Costs', 0, 'UNIT=EAST', 0),
  (4, 400, 'PRF', 'Profit', 3, '@SAL-@CST', 1), (4, 500, 'SAL2', 'Sales again', 2, '200', 0), (4, 600, 'BUD', 'Budget', 0, '', 0),
  (4, 700, 'BIG', 'Big sales', 3, 'IF @SAL>100 THEN @SAL ELSE 0', 0);
insert into Row_Link_Control (ID, Name, Type) values (4, 'GL', 1);
insert into Row_Link_Detail (ID, Type, Row_Number, Link_Counter, Range, Link, ToLink, NegSign) values
  (4, 1, 200, 1, 1, '4000', '4099', 0), (4, 1, 300, 1, 0, '5', null, 0), (4, 1, 600, 1, 0, '@WKS:B2', null, 0);
insert into [Column] (ID, SpecSet, Name) values (7, 'P', 'INCCOL');
insert into Column_Header (ID, Row_Number, Column_Number, Description) values (7, 1, 3, 'Double');
insert into Column_Detail (ID, Column_Number, col_type, book_code) values (7, 1, 'DESC', null), (7, 2, 'GL', 'ACTUAL'), (7, 3, 'CALC', null);
insert into Tree (ID, Spec_Set, Name) values (9, 'P', 'GEO');
insert into Tree_Detail (ID, Unit_Number, H_Code, Company_Code, Unit_Code, Description) values
  (9, 1, 'EAST', 'C1', 'EAST', 'East'), (9, 2, 'EAST^NY', '@ANY', 'NY', 'New York');
insert into TreeRow_Link_Detail (ID, Type, Row_Number, Link_Counter, Link) values (9, 1, 1, 1, '5&&&'), (9, 1, 2, 1, '6&&&');
";

        /// <summary>
        /// Each entry is company, account, description and amount, in the order of the Data sheet's
        /// columns A to D. Accounts 4000 to 4020 fall in row 200's 4000 to 4099 range from both
        /// companies. Row 300 links '5' but is limited to unit EAST (company C1, link
        /// 5&amp;&amp;&amp;), so only C1's 5000 fits and C2's 5100 stays unused.
        /// </summary>
        private static readonly object[][] Accounts =
        {
            new object[] { "C1", 4000, "Sales A", 100 }, new object[] { "C1", 4010, "Sales B", 50 },
            new object[] { "C2", 4020, "Sales C", 30 }, new object[] { "C1", 5000, "Costs A", 40 },
            new object[] { "C2", 5100, "Costs B", 10 }, new object[] { "C1", 6000, "Other", 5 }
        };

        /// <summary>
        /// A new folder for each test instance; it holds Target.xlsx and Work.xml, and the workbook
        /// names it as its repository path.
        /// </summary>
        private readonly string _folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        /// <summary>
        /// xUnit makes a class instance per test, so each test works on its own main form, closed
        /// in Dispose.
        /// </summary>
        private readonly frmMain _main = new frmMain();
        /// <summary>
        /// Texts of the message boxes the timer closed; ShowCatalog expects this to be empty.
        /// </summary>
        private readonly List<string> _messages = new List<string>();
        /// <summary>
        /// A WinForms timer ticks from the UI thread's message loop, so it still fires while a
        /// modal message box runs its own loop.
        /// </summary>
        private readonly Timer _messageCloser = new Timer() { Interval = 100 };

        /// <summary>Message boxes are closed as they come and their texts kept.</summary>
        public AssistantTests()
        {
            Directory.CreateDirectory(_folder);
            // Runs every 100 ms for the test's whole life, not only while a box is expected.
            _messageCloser.Tick += (s, e) =>
            {
                // Message boxes are found by the name of their non-public form type. ToList copies
                // the matches first, because closing a box changes OpenForms during enumeration.
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                {
                    FieldInfo text = box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
                    // When the private msgbox_text field is missing, the form's Text is kept
                    // instead, which is its caption rather than the message.
                    _messages.Add(text == null ? box.Text : (string)text.GetValue(box));
                    box.Close();
                }
            };
            _messageCloser.Start();
        }

        public void Dispose()
        {
            // The timer goes first so no tick runs while the main form is closed and disposed.
            _messageCloser.Dispose();
            _main.Close();
            _main.Dispose();
        }

        /// <summary>
        /// The extra SQL runs after Specs, so it can change the inserted rows, as with "update
        /// Control set Minor = '11028';".
        /// </summary>
        private string Database(string sql = "")
        {
            return TestDatabase.Create("frx_schema.sql", Specs + sql);
        }

        /// <summary>
        /// A data sheet with RawData, RawDataCols and a name per column, the reporting tree info
        /// (account, company, description), a display name for Amount, and the repository path.
        /// </summary>
        private string Workbook()
        {
            // The same path each call, so a second call overwrites the workbook.
            string path = Path.Combine(_folder, "Target.xlsx");
            using (XLWorkbook made = new XLWorkbook())
            {
                IXLWorksheet sheet = made.Worksheets.Add("Data");
                string[] headings = { "Company", "Account", "Description", "Amount" };
                // Each pass writes one column: the heading in row 1, a sheet name covering the
                // whole column, then the six Accounts values in rows 2 to 7.
                for (int c = 0; c < headings.Length; c++)
                {
                    sheet.Cell(1, c + 1).Value = headings[c];
                    sheet.DefinedNames.Add(headings[c], sheet.Column(c + 1).AsRange());
                    for (int r = 0; r < Accounts.Length; r++)
                        sheet.Cell(r + 2, c + 1).Value = XLCellValue.FromObject(Accounts[r][c]);
                }
                // RawData spans A1:D7, the heading row plus Accounts.Length (6) rows.
                made.DefinedNames.Add("RawData", sheet.Range(1, 1, Accounts.Length + 1, 4));
                made.DefinedNames.Add("RawDataCols", sheet.Range("A:D"));
                // The name's value is a quoted text constant holding the folder path.
                made.DefinedNames.Add("ENG_BI_REPOS_PATH", "\"" + _folder + "\"");
                made.SaveAs(path);
            }
            // The saved file is reopened through Excel automation because ReportTreeInfo and
            // ColumnSet are built on the automation workbook object.
            object book = Open(path);
            new ReportTreeInfo(book, "Account", "Company", new string[0], "Description").Save();
            ColumnSet columns = new ColumnSet(book, "Data");
            // The picker later offers this display name as Amount__USD_, with spaces and
            // parentheses turned into underscores.
            columns.DataColumns.Single(c => c.Name == "Amount").DesignDisplayNameCalc = "Amount (USD)";
            columns.Save();
            // Saved again so the tree info and column set are in the file the assistant opens.
            Interaction.CallByName(book, "Save", CallType.Method);
            return path;
        }

        private static object Open(string path)
        {
            // Each call creates a new Excel application through late binding and opens the file in
            // it.
            object workbooks = Interaction.CallByName(Interaction.CreateObject("Excel.Application"), "Workbooks", CallType.Get);
            return Interaction.CallByName(workbooks, "Open", CallType.Method, path);
        }

        private T Find<T>(string name) where T : Control
        {
            // Single throws when the name matches no control or more than one, so a renamed
            // control fails the test here.
            return (T)_main.Controls.Find(name, true).Single();
        }

        /// <summary>Opens the database and the workbook and picks the catalog, as a user does.</summary>
        private void ShowCatalog(string sql = "")
        {
            _main.Show();
            // OpenFRxDatabase returns false when the database is refused, as the version test
            // shows.
            Assert.True(_main.OpenFRxDatabase(Database(sql)));
            _main.OpenWorkbook(Workbook());
            // Index 0 is INC, because the catalog list is ordered by CatalogID (1 INC, 2 BAL).
            Find<ComboBox>("cboCatalogs").SelectedIndex = 0;
            // Any message box raised while the database, workbook or catalog loaded fails the test
            // here.
            Assert.Empty(_messages);
        }

        /// <summary>Runs the action on the first shown form of type T, once a modal loop runs.</summary>
        private static void WhenShown<T>(Action<T> action) where T : Form
        {
            // Polls every 50 ms. Invisible forms and the main form are skipped, so only a newly
            // shown dialog matches.
            Timer timer = new Timer() { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                T form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible && !(f is frmMain));
                if (form == null)
                    return;
                // Stopped before the action runs, so a tick cannot reach it again while the
                // action's clicks pump messages.
                timer.Stop();
                timer.Dispose();
                action(form);
            };
            timer.Start();
        }

        /// <summary>Shows the grid's page and presses and releases the mouse on the cell, as a user does.</summary>
        private static void Click(DataGridView grid, DataGridViewCell cell)
        {
            // Expects the grid to sit in a container on a tab page; the cast throws otherwise. The
            // page is selected because GetCellDisplayRectangle returns an empty rectangle for a
            // cell that is not displayed.
            TabPage page = (TabPage)grid.Parent.Parent;
            ((TabControl)page.Parent).SelectedTab = page;
            Rectangle bounds = grid.GetCellDisplayRectangle(cell.ColumnIndex, cell.RowIndex, false);
            // The press lands at the cell's centre, so the hit test finds that cell.
            MouseEventArgs press = new MouseEventArgs(MouseButtons.Left, 1, bounds.X + bounds.Width / 2, bounds.Y + bounds.Height / 2, 0);
            // The handlers are protected, so they are invoked by reflection. Press and release
            // both go to the same cell, which the grid handles as a click on it.
            foreach (string handler in new[] { "OnMouseDown", "OnMouseUp" })
                typeof(DataGridView).GetMethod(handler, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(grid, new object[] { press });
        }

        private static IEnumerable<Control> Within(Control control)
        {
            // Depth first: each child comes before its own descendants, and the starting control
            // itself is left out.
            return control.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(Within(c)));
        }

        private static T Child<T>(Form form, string name) where T : Control
        {
            return (T)form.Controls.Find(name, true).Single();
        }

        private Dictionary<string, string[]> Mappings()
        {
            // Keys are row descriptions, such as "Sales", plus FRXCONVERTER_UNUSED for accounts
            // not linked to any row. Values are copied to arrays so they stay fixed as the page
            // changes.
            return Find<ucRowFormat>("ucRowFormat").GetGenieMappings().ToDictionary(m => m.Key, m => m.Value.ToArray());
        }

        private DataGridViewRow RowFormatRow(string rowNumber)
        {
            // Rows are matched by the RawRowFormatDetail in their Tag, not by displayed text.
            return Find<DataGridView>("dgvwRowFormat").Rows.Cast<DataGridViewRow>()
                .Single(r => ((Sage.FRxDataObjects.RawRowFormatDetail)r.Tag).Row_Number == rowNumber);
        }

        private string[] PreviewOf(string unitCode)
        {
            TreeView tree = Find<TreeView>("tvwReportingTree");
            tree.ExpandAll();
            // Searches only the top nodes and their direct children, by text prefix. Selecting the
            // node fills the preview grid.
            tree.SelectedNode = tree.Nodes.Cast<TreeNode>().SelectMany(n => new[] { n }.Concat(n.Nodes.Cast<TreeNode>())).Single(n => n.Text.StartsWith(unitCode));
            // The new-row placeholder is skipped, and each row reads as company, account and
            // description, such as "C1 5000 Costs A".
            return Find<DataGridView>("dgvwPreview").Rows.Cast<DataGridViewRow>().Where(r => !r.IsNewRow)
                .Select(r => r.Cells[0].Value + " " + r.Cells[1].Value + " " + r.Cells[2].Value).ToArray();
        }

        [Fact]
        public void TheProgramStartsWithItsThreePages()
        {
            string[] pages = null;
            // Armed before the entry point is invoked, because the invoke blocks until the
            // program's window closes.
            Timer close = new Timer() { Interval = 200 };
            close.Tick += (s, e) =>
            {
                // f != _main picks the window the program opened, not the test's own form.
                frmMain main = Application.OpenForms.OfType<frmMain>().FirstOrDefault(f => f != _main);
                if (main == null)
                    return;
                close.Stop();
                TabControl tabs = (TabControl)main.Controls.Find("tabPages", true).Single();
                // Each page is given as its title and the type of its first control, such as "Row
                // Format:ucRowFormat".
                pages = tabs.TabPages.Cast<TabPage>().Select(p => p.Text + ":" + p.Controls[0].GetType().Name).ToArray();
                main.Close();
            };
            close.Start();

            // Runs the program's real entry point, which returns only after the timer closes its
            // main window.
            typeof(frmMain).Assembly.EntryPoint.Invoke(null, null);

            Assert.Equal(new[] { "Reporting Tree:ucReportingTree", "Row Format:ucRowFormat", "Column Layout:ucColumnLayout" }, pages);
        }

        [Fact]
        public void AnFRxDatabaseFillsTheCatalogListUnlessItsVersionIsRefused()
        {
            _main.Show();
            // The Control row holds Minor '11027'. Changing it to '11028' makes the database be
            // refused.
            Assert.False(_main.OpenFRxDatabase(Database("update Control set Minor = '11028';")));
            // Assert.Single also proves exactly one message box was raised.
            Assert.Contains("is not of a version that can be converted", Assert.Single(_messages));
            Assert.Empty(Find<ComboBox>("cboCatalogs").Items);

            Assert.True(_main.OpenFRxDatabase(Database()));
            // Items read as CatalogName - Description.
            Assert.Equal(new object[] { "INC - Income", "BAL - Balance" }, Find<ComboBox>("cboCatalogs").Items.Cast<object>());
        }

        [Fact]
        public void TheWorkbookGivesColumnsAndAccountsAndTheTreePagePreviewsAUnit()
        {
            ShowCatalog();

            // Each page is shown and its grids painted, warning images and all; FRx header row 1 is the row titled 1.
            TabControl tabs = Find<TabControl>("tabPages");
            // Drawing each grid to a bitmap runs its painting, warning images included, so a
            // painting error fails the test.
            foreach (TabPage page in tabs.TabPages)
            {
                tabs.SelectedTab = page;
                foreach (DataGridView grid in Within(page).OfType<DataGridView>())
                    using (Bitmap bitmap = new Bitmap(grid.Width, grid.Height))
                        grid.DrawToBitmap(bitmap, new Rectangle(Point.Empty, grid.Size));
            }
            // Column_Header holds 'Double' for header row 1, column 3, which lands in the row's
            // cell at index 3.
            DataGridViewRow headerRow = Find<DataGridView>("dgvwHeader").Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells[0].Value == "1");
            Assert.Equal("Double", headerRow.Cells[3].Value);

            Assert.Equal(new[] { "Account", "Description" }, Find<ucColumnLayout>("ucColumnLayout").GetGenieLeftColumns().Select(c => c.Name));
            // Before any linking, every workbook account is unused, listed in ascending order.
            Assert.Equal(new[] { "4000", "4010", "4020", "5000", "5100", "6000" }, Mappings()["FRXCONVERTER_UNUSED"]);
            // Tree links give EAST 5&&& for C1 and NY 6&&&. EAST lists C1's 5000 and 6000 but not
            // C2's 5100; NY, under EAST, lists 6000 only.
            Assert.Equal(new[] { "C1 5000 Costs A", "C1 6000 Other" }, PreviewOf("EAST"));
            Assert.Equal(new[] { "C1 6000 Other" }, PreviewOf("NY"));
        }

        [Fact]
        public void AutoLinkTakesEachRowsAccountsWithinItsTreeUnit()
        {
            ShowCatalog();

            Find<Button>("btnAutoLink").PerformClick();

            Dictionary<string, string[]> mappings = Mappings();
            // Row 200 has no unit limit, so its 4000 to 4099 range takes accounts from both
            // companies.
            Assert.Equal(new[] { "4000", "4010", "4020" }, mappings["Sales"]);
            // Row 300's UNIT=EAST limits link '5' to C1, so 5100 from C2 is left out.
            Assert.Equal(new[] { "5000" }, mappings["Costs"]);
            // Row 600 links a worksheet cell (@WKS:B2), not accounts, so 6000 stays unused.
            Assert.Equal(new[] { "5100", "6000" }, mappings["FRXCONVERTER_UNUSED"]);
        }

        [Fact]
        public void TheAccountLinkerMovesAccountsOnOKAndChangesNothingOnCancel()
        {
            ShowCatalog();
            DataGridView grid = Find<DataGridView>("dgvwRowFormat");

            // Armed before the click, because the click opens the linker modally.
            WhenShown<frmAccountLinker>(linker =>
            {
                // With nothing linked yet, index 1 of the available list is 4010.
                Child<ListBox>(linker, "lstAvailable").SelectedIndex = 1;
                Child<Button>(linker, "btnLink").PerformClick();
                Child<Button>(linker, "btnOK").PerformClick();
            });
            // The row's only button cell opens the linker. Click returns once the dialog's OK
            // closes it.
            Click(grid, RowFormatRow("200").Cells.OfType<DataGridViewButtonCell>().Single());
            Assert.Equal(new[] { "4010" }, Mappings()["Sales"]);
            Assert.Equal(new[] { "4000", "4020", "5000", "5100", "6000" }, Mappings()["FRXCONVERTER_UNUSED"]);

            WhenShown<frmAccountLinker>(linker =>
            {
                Child<ListBox>(linker, "lstAvailable").SelectedIndex = 0;
                Child<Button>(linker, "btnLink").PerformClick();
                // Cancel throws away the link just made, so Costs stays empty and the preview is
                // unchanged.
                Child<Button>(linker, "btnCancel").PerformClick();
            });
            Click(grid, RowFormatRow("300").Cells.OfType<DataGridViewButtonCell>().Single());
            Assert.Empty(Mappings()["Costs"]);
            Assert.Equal(new[] { "4000", "4020", "5000", "5100", "6000" }, Mappings()["FRXCONVERTER_UNUSED"]);
            Assert.Equal(new[] { "C1 5000 Costs A", "C1 6000 Other" }, PreviewOf("EAST"));
        }

        /// <summary>
        /// Maps column 2 to Amount through the picker and column 3 to a calculation through the
        /// calculator, as a user does; returns the names the picker offered.
        /// </summary>
        private string[] MapColumns()
        {
            DataGridView grid = Find<DataGridView>("dgvwColumnLayout");
            // Finds a grid row by its trimmed first-cell title, then takes the cell at the given
            // column index.
            Func<string, int, DataGridViewCell> cell = (title, column) => grid.Rows.Cast<DataGridViewRow>()
                .Single(r => r.Cells[0].Value.ToString().Trim() == title).Cells[column];

            string[] offered = null;
            WhenShown<frmGenieColumnPicker>(picker =>
            {
                ListBox list = Child<ListBox>(picker, "lstColumns");
                offered = list.Items.Cast<string>().ToArray();
                // Index 3 is Amount__USD_, the fourth name offered.
                list.SelectedIndex = 3;
                Child<Button>(picker, "btnOK").PerformClick();
            });
            Click(grid, cell("Designer Column", 2));
            WhenShown<frmGenieCalculator>(calculator =>
            {
                // The formula uses the picker's name for Amount. The page stores it with the
                // spaces dropped and the original name restored: "(Amount+Amount)*2".
                Child<TextBox>(calculator, "txtCalculation").Text = "(Amount__USD_ + Amount__USD_) * 2";
                Child<Button>(calculator, "btnOK").PerformClick();
            });
            Click(grid, cell("OR Designer Calculation", 3));
            return offered;
        }

        [Fact]
        public void ColumnsAreMappedByThePickerAndTheCalculator()
        {
            ShowCatalog();

            Assert.Equal(new[] { "Company", "Account", "Description", "Amount__USD_" }, MapColumns());

            ucColumnLayout layout = Find<ucColumnLayout>("ucColumnLayout");
            Assert.Equal(new[] { "Amount", "ONEZEROZEROTWO" }, layout.GetGenieMeasureColumns().Select(c => c.Name));
            CalcColumn calc = layout.GetGenieCalculatedColumns().Single();
            Assert.Equal("(Amount+Amount)*2", calc.Calculation);
            // The calculated column's display name comes from the header 'Double' of column 3 and
            // is padded, hence the Trim.
            Assert.Equal("Double", calc.DesignDisplayName.Trim());
        }

        [Fact]
        public void RowGroupsFollowTheRowFormat()
        {
            // Adds row 800, a format 2 row whose related rows 'SAL+ (CST) ' name rows by label,
            // with spaces.
            ShowCatalog("insert into Row_Detail (ID, Row_Number, Row_Label, Description, Format_Code, Related_Rows) values (4, 800, 'TOT', 'Total', 2, 'SAL+ (CST) ');");
            ucRowFormat rowFormat = Find<ucRowFormat>("ucRowFormat");

            RowGroupSet groups = rowFormat.GetGenieRowGroupSet();
            // Group IDs are row numbers spelled digit by digit, so row 200 is TWOZEROZERO. Only
            // row 200 has CR_Balance 1, so only it switches sign.
            Assert.Equal(new[] { "TWOZEROZERO:True", "THREEZEROZERO:False", "SIXZEROZERO:False" }, groups.DataGroups.Select(g => g.ID + ":" + g.SwitchSign));
            CalcGroup profit = groups.CalcGroups.Single(g => g.ID == "FOURZEROZERO");
            // Profit's CR_Balance of 1 switches its sign.
            Assert.True(profit.SwitchSign);
            // Spaces next to a parenthesis are no row.
            Assert.Equal("TWOZEROZERO+(THREEZEROZERO)", groups.CalcGroups.Single(g => g.ID == "EIGHTZEROZERO").Calculation);
            // The total of a single row is left out of the report.
            Assert.False((bool)RowFormatRow("500").Cells[0].Value);
            // Row 500 totals only row 200 and is left out, while the other rows stay in the
            // report.
            Assert.DoesNotContain("FIVEZEROZERO", rowFormat.GetGenieReportRows().Select(r => r.ID));
        }

        [Fact]
        public void ConvertingWritesTheCatalogIntoTheSavedWorkbook()
        {
            // Reads the workbook's custom document properties, name to value, through late
            // binding.
            Func<object, Dictionary<string, object>> propertiesOf = saved => ((System.Collections.IEnumerable)Interaction.CallByName(saved, "CustomDocumentProperties", CallType.Get))
                .Cast<object>().ToDictionary(p => (string)Interaction.CallByName(p, "Name", CallType.Get), p => Interaction.CallByName(p, "Value", CallType.Get));
            ShowCatalog();
            Find<Button>("btnAutoLink").PerformClick();
            MapColumns();

            // Picked again after another, the catalog converts with nothing linked or mapped: every account in one category.
            Find<ComboBox>("cboCatalogs").SelectedIndex = 1;
            Find<ComboBox>("cboCatalogs").SelectedIndex = 0;
            // The arguments become the map column name and the new column name, as the properties
            // asserted later show; the last one names the report.
            _main.ConvertToWorkbook("Account", "FRxRow", "Fresh");
            object book = Open(Path.Combine(_folder, "Target.xlsx"));
            Assert.Empty(new ReportManager(book).GetExistingReport("Fresh").MeasureColumns);
            // The categories may span several properties, joined here in key order.
            string categories = string.Concat(propertiesOf(book).Where(p => p.Key.StartsWith("ExcelGenieAccountCategories")).OrderBy(p => p.Key).Select(p => p.Value));
            // A single distinct 36-character prefix across all lines means every account is in one
            // category.
            Assert.Single(categories.Split('\n').Select(line => line.Substring(0, 36)).Distinct());

            Find<Button>("btnAutoLink").PerformClick();
            MapColumns();
            _main.ConvertToWorkbook("Account", "FRxRow", "Income");

            book = Open(Path.Combine(_folder, "Target.xlsx"));
            Dictionary<string, object> properties = propertiesOf(book);
            Assert.Equal("Account", properties["EvdaviaMapper_MapColumnName"]);
            Assert.Equal("FRxRow", properties["EvdaviaMapper_NewColumnMappedName"]);
            // The first category property names account 4010.
            Assert.Contains("<-!----!---!-->4010", (string)properties["ExcelGenieAccountCategories0"]);

            RowGroupSet groups = new RowGroupSet() { GroupByColumn = "FRxRow" };
            groups.LoadFromWorkbook(book);
            // Data groups are saved under their row descriptions.
            Assert.Equal(new[] { "Sales", "Costs", "Budget" }, groups.DataGroups.Select(g => g.Name));
            // Labels become spelled row numbers: @SAL-@CST turns into TWOZEROZERO-THREEZEROZERO.
            Assert.Equal("TWOZEROZERO-THREEZEROZERO", groups.CalcGroups.Single(g => g.Name == "Profit").Calculation);

            Assert.Equal("(Amount+Amount)*2", new ColumnSet(book, "Data").CalcColumns.Single(c => c.Name == "ONEZEROZEROTWO").Calculation);

            ReportDefinition report = new ReportManager(book).GetExistingReport("Income");
            Assert.Equal(new[] { "Account", "Description" }, report.LeftColumns.Select(c => c.Name));
            Assert.Equal(new[] { "Amount", "ONEZEROZEROTWO" }, report.MeasureColumns.Select(c => c.Name));
            // Row 500 is missing, left out as a single-row total.
            Assert.Equal(new[] { "ONEZEROZERO", "TWOZEROZERO", "THREEZEROZERO", "FOURZEROZERO", "SIXZEROZERO", "SEVENZEROZERO" }, report.CustomGroupOrderItems.Select(g => g.ID));
            // The IF row's group, like every group the report names, is in the saved row group set.
            Assert.Empty(report.CustomGroupOrderItems.Select(g => g.ID).Except(groups.DataGroups.Select(g => g.ID).Concat(groups.CalcGroups.Select(g => g.ID))));
            // The tree is saved under its FRx name, GEO, as GEO.xml.
            Assert.Equal("GEO.xml", report.ReportingTreeName);

            Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity tree = new Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity(
                new Sage.FRxConversionAssistant.Helper.WorkbookHelper().GetReportingTreesPath(book) + report.ReportingTreeName);
            // EAST's link 5&&& becomes the rule 5???, with company C1.
            Assert.Equal("EAST:5???:C1", string.Join(",", tree.Children.Select(u => u.Name + ":" + u.BusinessRule + ":" + u.CompanyCode)));
            Assert.Equal("NY", tree.Children[0].Children.Single().Name);
            // NY's 6&&& link matches account 6010.
            Assert.True(tree.Children[0].Children[0].MatchRule.IsMatch("6010"));
        }

        [Fact]
        public void SavedWorkLoadsBackIntoTheCatalogsPages()
        {
            ShowCatalog();
            Find<Button>("btnAutoLink").PerformClick();
            MapColumns();
            string work = Path.Combine(_folder, "Work.xml");

            _main.SaveWork(work);
            // Loads back into the same form that just saved, so the assertions check the round
            // trip.
            _main.LoadWork(work);

            Dictionary<string, string[]> mappings = Mappings();
            Assert.Equal(new[] { "4000", "4010", "4020" }, mappings["Sales"]);
            Assert.Equal(new[] { "5100", "6000" }, mappings["FRXCONVERTER_UNUSED"]);
            Assert.Equal(new[] { "Amount", "ONEZEROZEROTWO" }, Find<ucColumnLayout>("ucColumnLayout").GetGenieMeasureColumns().Select(c => c.Name));
            Assert.Contains("<FRxDB>", File.ReadAllText(work));
            // The worksheet-linked row keeps its warning image, and the tree page keeps every account.
            DataGridViewRow budget = RowFormatRow("600");
            // The worksheet-linked row's last cell holds its warning image.
            Assert.IsType<Bitmap>(budget.Cells[budget.Cells.Count - 1].Value);
            Assert.Equal(new[] { "C1 5000 Costs A", "C1 6000 Other" }, PreviewOf("EAST"));
        }
    }

    /// <summary>
    /// Application.OpenForms is shared by the whole process, so parallel tests would find each
    /// other's windows and message boxes.
    /// </summary>
    [CollectionDefinition("Windows", DisableParallelization = true)]
    public class WindowsCollection
    {
    }
}
