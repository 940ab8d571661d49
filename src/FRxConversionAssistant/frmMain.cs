using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Sage.FRxDataObjects;
using Sage.FRxConversionAssistant.SupportingObjects;
using Evdavia.XLBI;
using Evdavia.NET.ReportTreeInterfaces;

namespace FRxConversionAssistant
{
    /// <summary>
    /// The main window: opens an FRx database and the target workbook, feeds the chosen catalog
    /// to the reporting tree, row format and column layout pages, and runs their commands.
    /// </summary>
    public class frmMain : Form
    {
        const string CAPTION = "FRx Conversion Assistant Utility";
        const string PRODUCT_NAME = "the report designer";

        private FRxObjectLoader _loader;
        private string _databasepath;
        private object _excel;
        private object _book;
        private ReportTreeInfo _reporttreeinfo;
        private ConversionAssistantGenieColumn[] _geniecolumns;
        private ConversionAssistantSettings _settings;
        private List<AccountInfo> _accounts;
        private RawCatalog _catalog;

        private FlowLayoutPanel pnlCommands;
        private Button btnOpenDatabase;
        private Button btnOpenWorkbook;
        private ComboBox cboCatalogs;
        private Button btnAutoLink;
        private Button btnConvert;
        private Button btnSaveWork;
        private Button btnLoadWork;
        private TabControl tabPages;
        private TabPage tabReportingTree;
        private TabPage tabRowFormat;
        private TabPage tabColumnLayout;
        private ucReportingTree ucReportingTree;
        private ucRowFormat ucRowFormat;
        private ucColumnLayout ucColumnLayout;

        public frmMain()
        {
            InitializeComponent();
            this.btnOpenDatabase.Click += new EventHandler(btnOpenDatabase_Click);
            this.btnOpenWorkbook.Click += new EventHandler(btnOpenWorkbook_Click);
            this.cboCatalogs.SelectedIndexChanged += new EventHandler(cboCatalogs_SelectedIndexChanged);
            this.btnAutoLink.Click += new EventHandler(btnAutoLink_Click);
            this.btnConvert.Click += new EventHandler(btnConvert_Click);
            this.btnSaveWork.Click += new EventHandler(btnSaveWork_Click);
            this.btnLoadWork.Click += new EventHandler(btnLoadWork_Click);
        }

        private void InitializeComponent()
        {
            this.pnlCommands = new FlowLayoutPanel();
            this.btnOpenDatabase = new Button();
            this.btnOpenWorkbook = new Button();
            this.cboCatalogs = new ComboBox();
            this.btnAutoLink = new Button();
            this.btnConvert = new Button();
            this.btnSaveWork = new Button();
            this.btnLoadWork = new Button();
            this.tabPages = new TabControl();
            this.tabReportingTree = new TabPage();
            this.tabRowFormat = new TabPage();
            this.tabColumnLayout = new TabPage();
            this.ucReportingTree = new ucReportingTree();
            this.ucRowFormat = new ucRowFormat();
            this.ucColumnLayout = new ucColumnLayout();
            this.SuspendLayout();
            this.pnlCommands.Name = "pnlCommands";
            this.btnOpenDatabase.Name = "btnOpenDatabase";
            this.btnOpenWorkbook.Name = "btnOpenWorkbook";
            this.cboCatalogs.Name = "cboCatalogs";
            this.btnAutoLink.Name = "btnAutoLink";
            this.btnConvert.Name = "btnConvert";
            this.btnSaveWork.Name = "btnSaveWork";
            this.btnLoadWork.Name = "btnLoadWork";
            this.tabPages.Name = "tabPages";
            this.tabReportingTree.Name = "tabReportingTree";
            this.tabRowFormat.Name = "tabRowFormat";
            this.tabColumnLayout.Name = "tabColumnLayout";
            this.ucReportingTree.Name = "ucReportingTree";
            this.ucRowFormat.Name = "ucRowFormat";
            this.ucColumnLayout.Name = "ucColumnLayout";
            this.Name = "frmMain";

            this.btnOpenDatabase.Text = "Open FRx Database...";
            this.btnOpenDatabase.AutoSize = true;
            this.btnOpenWorkbook.Text = "Open Workbook...";
            this.btnOpenWorkbook.AutoSize = true;
            this.cboCatalogs.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cboCatalogs.Width = 260;
            this.cboCatalogs.Enabled = false;
            this.btnAutoLink.Text = "Auto-link Accounts";
            this.btnAutoLink.AutoSize = true;
            this.btnAutoLink.Enabled = false;
            this.btnConvert.Text = "Convert...";
            this.btnConvert.AutoSize = true;
            this.btnConvert.Enabled = false;
            this.btnSaveWork.Text = "Save Work...";
            this.btnSaveWork.AutoSize = true;
            this.btnSaveWork.Enabled = false;
            this.btnLoadWork.Text = "Load Work...";
            this.btnLoadWork.AutoSize = true;
            this.btnLoadWork.Enabled = false;
            this.pnlCommands.Dock = DockStyle.Top;
            this.pnlCommands.AutoSize = true;
            this.pnlCommands.Controls.AddRange(new Control[] { this.btnOpenDatabase, this.btnOpenWorkbook, this.cboCatalogs, this.btnAutoLink, this.btnConvert, this.btnSaveWork, this.btnLoadWork });

            this.tabReportingTree.Text = "Reporting Tree";
            this.tabRowFormat.Text = "Row Format";
            this.tabColumnLayout.Text = "Column Layout";
            this.ucReportingTree.Dock = DockStyle.Fill;
            this.ucRowFormat.Dock = DockStyle.Fill;
            this.ucColumnLayout.Dock = DockStyle.Fill;
            this.tabReportingTree.Controls.Add(this.ucReportingTree);
            this.tabRowFormat.Controls.Add(this.ucRowFormat);
            this.tabColumnLayout.Controls.Add(this.ucColumnLayout);
            this.tabPages.TabPages.AddRange(new TabPage[] { this.tabReportingTree, this.tabRowFormat, this.tabColumnLayout });
            this.tabPages.Dock = DockStyle.Fill;

            this.ClientSize = new System.Drawing.Size(1024, 700);
            this.Controls.Add(this.tabPages);
            this.Controls.Add(this.pnlCommands);
            this.Text = CAPTION;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #region Public methods

        /// <summary>
        /// The reporting tree page's units that a row's UNIT= filter stands for.
        /// </summary>
        public List<ReportTreeEntity> GetNodesToUseForFilter(bool norollup, RawTreeDetail frxtreenode)
        {
            return this.ucReportingTree.GetNodesToUseForFilter(norollup, frxtreenode);
        }

        /// <summary>
        /// Loads the FRx database, showing the progress. A database whose control record is not
        /// of the version the converter reads is refused with a message. Returns whether it loaded.
        /// </summary>
        public bool OpenFRxDatabase(string path)
        {
            FRxObjectLoader loader = new FRxObjectLoader(path);
            if (loader.Control == null || !loader.Control.IsValidForConverter())
            {
                MessageBox.Show(this, "The FRx database " + path + " is not of a version that can be converted.", CAPTION);
                return false;
            }

            frmProgress progress = new frmProgress();
            progress.Text = "Loading FRx database...";
            loader.LoadProgress += (sender, e) => progress.SetProgress(e.Percent, e.Status);
            progress.Show(this);
            try
            {
                loader.LoadFRxObjects();
            }
            finally
            {
                progress.Close();
            }

            _loader = loader;
            _databasepath = path;
            _catalog = null;
            this.cboCatalogs.Items.Clear();
            foreach (RawCatalog catalog in loader.Catalogs)
            {
                this.cboCatalogs.Items.Add(catalog.CatalogName + " - " + catalog.Description);
            }
            this.EnableCommands();
            return true;
        }

        /// <summary>
        /// Opens the target workbook and reads its reporting tree info, its columns and its
        /// accounts.
        /// </summary>
        public void OpenWorkbook(string path)
        {
            if (_excel == null)
                _excel = Interaction.CreateObject("Excel.Application");
            object workbooks = Interaction.CallByName(_excel, "Workbooks", CallType.Get);
            _book = Interaction.CallByName(workbooks, "Open", CallType.Method, path);

            _reporttreeinfo = new ReportTreeInfo(_book);
            ColumnSet columnset = new ColumnSet(_book, "");
            _geniecolumns = columnset.DataColumns.Cast<ColumnBase>().Concat(columnset.CalcColumns)
                .Select(c => new ConversionAssistantGenieColumn() { GenieColumnID = c.Name, AssistantName = this.ucColumnLayout.StripIllegalChars(c.DesignDisplayName) })
                .ToArray();
            _settings = new ConversionAssistantSettings()
            {
                SageIntelligenceProductName = PRODUCT_NAME,
                AccountNumberColumn = _geniecolumns.FirstOrDefault(c => c.GenieColumnID == _reporttreeinfo.ColumnToApplyMatchRuleTo),
                AccountDescriptionColumn = _geniecolumns.FirstOrDefault(c => c.GenieColumnID == _reporttreeinfo.ColumnToDescribeAccount),
                MeasureColumns = _geniecolumns
            };
            _accounts = ReadAccounts();
            _catalog = null;
            this.EnableCommands();
        }

        /// <summary>
        /// Feeds the catalog to the three pages in the order their code needs.
        /// </summary>
        public void SelectCatalog(RawCatalog catalog)
        {
            _catalog = catalog;

            this.ucReportingTree.SetReportTreeInfo(_reporttreeinfo);
            this.ucReportingTree.SetAccountsList(_accounts);
            this.ucReportingTree.SetTree(catalog.TREE);

            this.ucRowFormat.SetCatalog(catalog);
            this.ucRowFormat.SetAccountSets(_loader.AccountSets);
            this.ucRowFormat.SetAccountsList(_accounts);
            this.ucRowFormat.SetRowFormat(catalog.ROWFORMAT);

            this.ucColumnLayout.SetAssistantSettings(_settings);
            this.ucColumnLayout.SetGenieColumns(_geniecolumns);
            this.ucColumnLayout.SetColumnLayout(catalog.COLUMNLAYOUT);

            this.EnableCommands();
        }

        /// <summary>
        /// Writes the conversion of the shown catalog into the workbook and saves the workbook.
        /// </summary>
        public void ConvertToWorkbook(string mapFromColumnName, string mapToColumnName, string reportName)
        {
            new FRxToGenieConverter().Convert(_book, mapFromColumnName, mapToColumnName, reportName, this.ucRowFormat, this.ucColumnLayout, this.ucReportingTree);
            Interaction.CallByName(_book, "Save", CallType.Method);
        }

        /// <summary>
        /// Saves the processed row format and column layout of the shown catalog to a file.
        /// </summary>
        public void SaveWork(string path)
        {
            ProcessedWork work = new ProcessedWork();
            work.RowFormat = this.ucRowFormat.GetProcessedRowFormat();
            work.RowFormat.FRxDB = _databasepath;
            work.ColumnLayout = this.ucColumnLayout.GetProcessedColumnLayout();
            using (StreamWriter writer = new StreamWriter(path))
            {
                new XmlSerializer(typeof(ProcessedWork)).Serialize(writer, work);
            }
        }

        /// <summary>
        /// Shows the catalog afresh, then restores the saved work of its row format and column
        /// layout where their IDs match.
        /// </summary>
        public void LoadWork(string path)
        {
            ProcessedWork work;
            using (StreamReader reader = new StreamReader(path))
            {
                work = (ProcessedWork)new XmlSerializer(typeof(ProcessedWork)).Deserialize(reader);
            }
            SelectCatalog(_catalog);
            if (work.RowFormat != null && work.RowFormat.RowFormatID == _catalog.ROWFORMAT.ID)
                this.ucRowFormat.LoadProcessedRowFormat(work.RowFormat);
            if (work.ColumnLayout != null && work.ColumnLayout.ColumnLayoutID == _catalog.COLUMNLAYOUT.ID)
                this.ucColumnLayout.LoadProcessedColumnLayout(work.ColumnLayout);
        }

        #endregion

        #region Private methods

        /// <summary>
        /// The distinct accounts of the data sheet's RawData, read through the reporting tree
        /// info's columns for account, company and description. An account is keyed by its number.
        /// </summary>
        private List<AccountInfo> ReadAccounts()
        {
            object sheet = Interaction.CallByName(_book, "Worksheets", CallType.Get, 1);
            object rawdata = Interaction.CallByName(sheet, "Range", CallType.Get, "RawData");
            object[,] values = (object[,])Interaction.CallByName(rawdata, "Value", CallType.Get);
            int firstcolumn = Convert.ToInt32(Interaction.CallByName(rawdata, "Column", CallType.Get));
            int accountcol = ColumnOf(sheet, _reporttreeinfo.ColumnToApplyMatchRuleTo, firstcolumn);
            int companycol = ColumnOf(sheet, _reporttreeinfo.ColumnToSimpleFilterForValue, firstcolumn);
            int descriptioncol = ColumnOf(sheet, _reporttreeinfo.ColumnToDescribeAccount, firstcolumn);

            List<AccountInfo> accounts = new List<AccountInfo>();
            HashSet<string> seen = new HashSet<string>();
            // The first row of RawData holds the headings.
            for (int row = values.GetLowerBound(0) + 1; row <= values.GetUpperBound(0); row++)
            {
                string account = CellText(values, row, accountcol);
                string company = CellText(values, row, companycol);
                if (account == "" || !seen.Add(account + "\t" + company))
                    continue;
                accounts.Add(new AccountInfo()
                {
                    AccountNumber = account,
                    CompanyCode = company,
                    AccountDescription = CellText(values, row, descriptioncol),
                    AccountType = "",
                    AccountNumberCompanyCode = account
                });
            }
            return accounts;
        }

        /// <summary>
        /// The named column's index within RawData, which starts at firstColumn; 0 for no name.
        /// </summary>
        private static int ColumnOf(object sheet, string columnName, int firstColumn)
        {
            if (string.IsNullOrEmpty(columnName))
                return 0;
            return Convert.ToInt32(Interaction.CallByName(Interaction.CallByName(sheet, "Range", CallType.Get, columnName), "Column", CallType.Get)) - firstColumn + 1;
        }

        private static string CellText(object[,] values, int row, int column)
        {
            if (column == 0)
                return "";
            object value = values[row, column];
            return value == null ? "" : value.ToString();
        }

        private void EnableCommands()
        {
            this.cboCatalogs.Enabled = _loader != null && _book != null;
            this.btnAutoLink.Enabled = _catalog != null;
            this.btnConvert.Enabled = _catalog != null;
            this.btnSaveWork.Enabled = _catalog != null;
            this.btnLoadWork.Enabled = _catalog != null;
        }

        private void btnOpenDatabase_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                dialog.Title = "Open FRx Database";
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    RunCommand(() => OpenFRxDatabase(dialog.FileName));
            }
        }

        private void btnOpenWorkbook_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                dialog.Title = "Open Workbook";
                dialog.Filter = "Excel Workbooks (*.xlsx)|*.xlsx";
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    RunCommand(() => OpenWorkbook(dialog.FileName));
            }
        }

        private void cboCatalogs_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (this.cboCatalogs.SelectedIndex >= 0)
                RunCommand(() => SelectCatalog(_loader.Catalogs[this.cboCatalogs.SelectedIndex]));
        }

        private void btnAutoLink_Click(object sender, EventArgs e)
        {
            RunCommand(() => this.ucRowFormat.AutoLinkAccounts());
        }

        private void btnConvert_Click(object sender, EventArgs e)
        {
            string mapfrom = Interaction.InputBox("Column whose account values are mapped:", CAPTION, _reporttreeinfo.ColumnToApplyMatchRuleTo);
            string mapto = mapfrom == "" ? "" : Interaction.InputBox("New column that the rows are mapped to:", CAPTION, SafeIDMaker.GetSafeID(_catalog.ROWFORMAT.Name));
            string reportname = mapto == "" ? "" : Interaction.InputBox("Name of the report:", CAPTION, _catalog.CatalogName);
            if (reportname != "")
                RunCommand(() => ConvertToWorkbook(mapfrom, mapto, reportname));
        }

        private void btnSaveWork_Click(object sender, EventArgs e)
        {
            using (SaveFileDialog dialog = new SaveFileDialog())
            {
                dialog.Title = "Save Work";
                dialog.Filter = "Saved Work (*.xml)|*.xml";
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    RunCommand(() => SaveWork(dialog.FileName));
            }
        }

        private void btnLoadWork_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                dialog.Title = "Load Work";
                dialog.Filter = "Saved Work (*.xml)|*.xml";
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    RunCommand(() => LoadWork(dialog.FileName));
            }
        }

        private void RunCommand(Action command)
        {
            try
            {
                this.Cursor = Cursors.WaitCursor;
                command();
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, CAPTION);
            }
            finally
            {
                this.Cursor = Cursors.Default;
            }
        }

        #endregion
    }
}
