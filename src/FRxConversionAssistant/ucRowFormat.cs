/*
 * Shows one row format in a WinForms grid, one grid row per format row. The user ticks the rows to
 * convert, edits Designer calculations and credit signs, and links general-ledger accounts to
 * linked rows; the control then turns the result into Designer row groups, a report row order and
 * account mappings. SetRowFormat fills the grid through LoadRowFormat, which also records the cell
 * indexes every later method reads, so it has to run before the others. SetAccountsList,
 * SetCatalog and SetAccountSets supply the data that linking reads. Accounts move between a shared
 * unlinked pool and the rows: AutoLinkAccounts claims them in grid order from each row's link
 * text, the link button's dialog edits them by hand, and LoadProcessedRowFormat restores a saved
 * selection. GetGenieRowGroupSet, GetGenieReportRows and GetGenieMappings build IDs and names the
 * same way, so their outputs refer to one another.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Sage.FRxDataObjects;
using Evdavia.XLBI;
using System.Text.RegularExpressions;
using Evdavia.NET.ReportTreeInterfaces;
using Sage.ReportObjects;

namespace FRxConversionAssistant
{
    /// <summary>
    /// Keeps the grid and the account pools in step. Each grid row's Tag is its RawRowFormatDetail,
    /// the designer link cell's Tag holds the accounts that row claims, and the link text cell's
    /// Tag holds every account its rule matched. Cells are always read by the stored index fields,
    /// not by column name.
    /// </summary>
    public class ucRowFormat : UserControl
    {
        /// <summary>
        /// Captions of the designer link button: LINKED_BUTTON_TEXT once a row has claimed at least
        /// one account, NOTLINKED_BUTTON_TEXT otherwise. The dialog, AutoLinkAccounts, AutoLinkRow
        /// and LoadProcessedRowFormat all switch between these two.
        /// </summary>
        const string NOTLINKED_BUTTON_TEXT = "Link Accounts";
        const string LINKED_BUTTON_TEXT = "Modify Links";

        /// <summary>
        /// The row format last passed to SetRowFormat. Its ROWS order is used to find rows by label
        /// in calculations, to count earlier rows with the same description when naming groups, and
        /// to build the mappings.
        /// </summary>
        private RawRowFormat _rowformat;
        /// <summary>
        /// The full account list as the caller passed it. AutoLinkRow tests every link rule against
        /// all of it, and AutoLinkAccounts refills the unlinked pool from it.
        /// </summary>
        private List<AccountInfo> _allaccountslist;
        /// <summary>
        /// Accounts no row has claimed yet. Auto-linking and LoadProcessedRowFormat remove claimed
        /// accounts from it, the link dialog replaces it with its own remaining list, and
        /// GetUnmappedAccountNumbers reports what is left.
        /// </summary>
        private List<AccountInfo> _unlinkedaccountslist;
        /// <summary>
        /// Only its TREE is read, by the UNIT= handling in AutoLinkRow.
        /// </summary>
        private RawCatalog _catalog;
        /// <summary>
        /// Searched by name in AutoLinkRow to expand an account-set link into its items.
        /// </summary>
        private List<RawAccountSet> _accountSets;
        /// <summary>
        /// Cell positions within a grid row. The selector and warning positions are fixed at 0 and
        /// 1. The other four stay 0 until LoadRowFormat sets them while it builds cells: 6 for the
        /// designer calc, 8 for the designer norm bal, 11 for the link text and 12 for the designer
        /// link. Any method that reads these cells needs LoadRowFormat to have run first.
        /// </summary>
        private int _warningcolindex = 1;
        private int _selectorcolindex = 0;
        private int _designeraccountlinkcolindex = 0;
        private int _designernormbalcolindex = 0;
        private int _designerrelatedrowscalcindex = 0;
        private int _rowlinkcol = 0;
        /// <summary>
        /// Holds the 13 fixed columns from InitializeComponent. LoadRowFormat appends one more
        /// column per extra link type of the row format and removes them again on the next load.
        /// </summary>
        private System.Windows.Forms.DataGridView dgvwRowFormat;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column11;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column10;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column1;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column2;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column3;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column4;
        private System.Windows.Forms.DataGridViewTextBoxColumn DesignerCalc;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column5;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column9;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column6;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column7;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column8;
        private System.Windows.Forms.DataGridViewTextBoxColumn DesignerMapping;
        private System.ComponentModel.IContainer components;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            this.dgvwRowFormat = new System.Windows.Forms.DataGridView();
            this.Column11 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column10 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column2 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column3 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column4 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.DesignerCalc = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column5 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column9 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column6 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column7 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column8 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.DesignerMapping = new System.Windows.Forms.DataGridViewTextBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(this.dgvwRowFormat)).BeginInit();
            this.SuspendLayout();
            // 
            // dgvwRowFormat
            // 
            this.dgvwRowFormat.AllowUserToAddRows = false;
            this.dgvwRowFormat.AllowUserToDeleteRows = false;
            this.dgvwRowFormat.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvwRowFormat.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvwRowFormat.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Column11,
            this.Column10,
            this.Column1,
            this.Column2,
            this.Column3,
            this.Column4,
            this.DesignerCalc,
            this.Column5,
            this.Column9,
            this.Column6,
            this.Column7,
            this.Column8,
            this.DesignerMapping});
            this.dgvwRowFormat.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter;
            this.dgvwRowFormat.Location = new System.Drawing.Point(4, 4);
            this.dgvwRowFormat.Name = "dgvwRowFormat";
            this.dgvwRowFormat.Size = new System.Drawing.Size(838, 369);
            this.dgvwRowFormat.TabIndex = 0;
            // 
            // Column11
            // 
            this.Column11.HeaderText = "";
            this.Column11.Name = "Column11";
            this.Column11.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column11.Width = 20;
            // 
            // Column10
            // 
            this.Column10.HeaderText = global::FRxConversionAssistant.Properties.Resources.string4;
            this.Column10.Name = "Column10";
            this.Column10.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column10.Width = 20;
            // 
            // Column1
            // 
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.Column1.DefaultCellStyle = dataGridViewCellStyle1;
            this.Column1.HeaderText = "A - Row Code";
            this.Column1.Name = "Column1";
            this.Column1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column1.Width = 60;
            // 
            // Column2
            // 
            this.Column2.HeaderText = "B - Description";
            this.Column2.Name = "Column2";
            this.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column2.Width = 200;
            // 
            // Column3
            // 
            this.Column3.HeaderText = "C - Fmt Code";
            this.Column3.Name = "Column3";
            this.Column3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column3.Width = 40;
            // 
            // Column4
            // 
            this.Column4.HeaderText = "D - Related Rates/Row/Unit";
            this.Column4.Name = "Column4";
            this.Column4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // DesignerCalc
            // 
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.DesignerCalc.DefaultCellStyle = dataGridViewCellStyle2;
            this.DesignerCalc.HeaderText = "D - Designer Calc";
            this.DesignerCalc.Name = "DesignerCalc";
            this.DesignerCalc.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // Column5
            // 
            this.Column5.HeaderText = "E -Norm Bal";
            this.Column5.Name = "Column5";
            this.Column5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column5.Width = 40;
            // 
            // Column9
            // 
            dataGridViewCellStyle3.BackColor = System.Drawing.Color.LightGreen;
            this.Column9.DefaultCellStyle = dataGridViewCellStyle3;
            this.Column9.HeaderText = "E - Designer Norm Bal";
            this.Column9.Name = "Column9";
            this.Column9.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column9.Width = 45;
            // 
            // Column6
            // 
            this.Column6.HeaderText = "F - Print Ctrl";
            this.Column6.Name = "Column6";
            this.Column6.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column6.Width = 40;
            // 
            // Column7
            // 
            this.Column7.HeaderText = "G - Column";
            this.Column7.Name = "Column7";
            this.Column7.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column7.Width = 50;
            // 
            // Column8
            // 
            this.Column8.HeaderText = "H - Link To General Ledger";
            this.Column8.Name = "Column8";
            this.Column8.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column8.Width = 120;
            // 
            // DesignerMapping
            // 
            dataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.DesignerMapping.DefaultCellStyle = dataGridViewCellStyle4;
            this.DesignerMapping.HeaderText = "H - Designer Link";
            this.DesignerMapping.Name = "DesignerMapping";
            this.DesignerMapping.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.DesignerMapping.Width = 80;
            // 
            // ucRowFormat
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.dgvwRowFormat);
            this.Name = "ucRowFormat";
            this.Size = new System.Drawing.Size(845, 376);
            ((System.ComponentModel.ISupportInitialize)(this.dgvwRowFormat)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        public ucRowFormat()
        {
            InitializeComponent();
            // CellClick opens the account linker for link buttons; CellMouseClick offers the tick
            // and untick menu on a right click.
            dgvwRowFormat.CellClick += new DataGridViewCellEventHandler(dgvwRowFormat_CellClick);
            dgvwRowFormat.CellMouseClick += new DataGridViewCellMouseEventHandler(dgvwRowFormat_CellMouseClick);
            modHelper.ShowCellToolTips(dgvwRowFormat);
        }

        private void dgvwRowFormat_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            try
            {
                if (e.Button == MouseButtons.Right) //show right click menu
                {
                    if (e.RowIndex >= 0 && e.ColumnIndex >= 0) //means its part of the worksheet
                    {
                        // SelectedRows holds only rows selected as a whole, for example through
                        // the row header. The menu therefore appears only when at least one such
                        // row exists.
                        if (dgvwRowFormat.SelectedRows.Count > 0)
                        {
                            // A new menu is built on each right click; item 0 ticks the selected
                            // rows and item 1 unticks them.
                            ContextMenu cxtmenu = new ContextMenu();
                            cxtmenu.MenuItems.Add(new MenuItem("Check Selected Rows"));
                            cxtmenu.MenuItems[0].Click += new EventHandler(popmenucheck_Click);
                            cxtmenu.MenuItems.Add(new MenuItem("Uncheck Selected Rows"));
                            cxtmenu.MenuItems[1].Click += new EventHandler(popmenuuncheck_Click);

                            // The cursor position is converted to grid coordinates so the menu
                            // opens where the user clicked.
                            cxtmenu.Show(dgvwRowFormat, dgvwRowFormat.PointToClient(Cursor.Position));
                        }
                         
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure while building or showing the menu is reported in a message box
                // instead of being thrown.
                MessageBox.Show(ex.Message, "FRx Conversion Assistant Utility");
            }
        }

        /// <summary>
        /// Ticks the selector checkbox of every fully selected row, which marks those rows for
        /// conversion.
        /// </summary>
        private void popmenucheck_Click(object sender, EventArgs e)
        {
            if (dgvwRowFormat.SelectedRows.Count > 0)
            {
                foreach (DataGridViewRow dgvwRow in dgvwRowFormat.SelectedRows)
                {
                    dgvwRow.Cells[_selectorcolindex].Value = true;
                }
            }
        }

        /// <summary>
        /// Clears the selector checkbox of every fully selected row. Unticked rows get no data
        /// group and no entry in the report row order.
        /// </summary>
        private void popmenuuncheck_Click(object sender, EventArgs e)
        {
            if (dgvwRowFormat.SelectedRows.Count > 0)
            {
                foreach (DataGridViewRow dgvwRow in dgvwRowFormat.SelectedRows)
                {
                    dgvwRow.Cells[_selectorcolindex].Value = false;
                }
            }
        }

        /// <summary>
        /// Loads a row format into the grid. Any GenieAccountLINKS left on its rows are cleared
        /// first, so earlier links are dropped. The unlinked pool is not refilled here;
        /// SetAccountsList and AutoLinkAccounts do that.
        /// </summary>
        public void SetRowFormat(RawRowFormat rowFormat)
        {
            _rowformat = rowFormat;
            foreach (RawRowFormatDetail rowdetail in rowFormat.ROWS)
                rowdetail.GenieAccountLINKS.Clear();
            // Rebuilds every grid row and sets the cell index fields.
            LoadRowFormat(rowFormat);
        }

        /// <summary>
        /// The unlinked pool starts as a copy of the full list, so linking leaves the caller's
        /// list as it is.
        /// </summary>
        public void SetAccountsList(List<AccountInfo> accountsList)
        {
            _unlinkedaccountslist = new List<AccountInfo>(accountsList);
            // The full list is kept as the caller's own list object, so AutoLinkAccounts refills
            // the pool from whatever that list holds at the time.
            _allaccountslist = accountsList;
        }

        public void SetCatalog(RawCatalog catalog)
        {
            // Needed before AutoLinkAccounts whenever a row's Related_Rows contains UNIT=, because
            // AutoLinkRow then reads the catalog's TREE.
            _catalog = catalog;
        }

        public void SetAccountSets(List<RawAccountSet> accountSets)
        {
            // Needed before AutoLinkAccounts whenever a row's link text holds an account-set link,
            // because AutoLinkRow searches this list by name.
            _accountSets = accountSets;
        }

        /// <summary>
        /// Opens the account linker dialog when a link button is clicked. LoadRowFormat creates
        /// button cells only in the designer link column of rows whose links are supported, so any
        /// button cell clicked here belongs to such a row.
        /// </summary>
        private void dgvwRowFormat_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            DataGridView dataGridView = sender as DataGridView;
            if (e.RowIndex >= 0 && e.ColumnIndex >= 0
                && dataGridView[e.ColumnIndex, e.RowIndex] is DataGridViewButtonCell) //it's the account linker!
            {
                DataGridViewButtonCell linkButton = dataGridView[e.ColumnIndex, e.RowIndex] as DataGridViewButtonCell;
                RawRowFormatDetail rowdetail = (linkButton.OwningRow.Tag as RawRowFormatDetail);
                frmAccountLinker linker = new frmAccountLinker();
                // A row that was never linked starts from an empty list. After auto-linking,
                // loading or an earlier dialog, the button's Tag holds the accounts this row has
                // claimed.
                List<AccountInfo> rowaccountlist = new List<AccountInfo>();
                if (linkButton.Tag != null)
                {
                    rowaccountlist = (linkButton.Tag as List<AccountInfo>);
                }
                linker.SetAccounts(
                    _unlinkedaccountslist,
                    rowaccountlist
                    );
                // The dialog also gets the row's Link to GL text from the link text cell, which
                // LoadRowFormat always fills for linked rows.
                linker.SetRow(rowdetail, linkButton.OwningRow.Cells[_rowlinkcol].Value.ToString());
                Application.DoEvents(); //or else the auto caption is off
                linker.ShowDialog();
                // On cancel, the pool, the Tag and the row's GenieAccountLINKS all stay as they
                // were.
                if (linker.DialogResult == DialogResult.OK)
                {
                    // The dialog's remaining list becomes the shared pool. Accounts taken here are
                    // no longer offered to other rows, and accounts released here are offered
                    // again.
                    _unlinkedaccountslist = linker.AvailableAccounts;
                    linkButton.Tag = linker.LinkedAccounts;
                    //save back to rowdetail as well!
                    rowdetail.GenieAccountLINKS.Clear();
                    foreach (AccountInfo linkedaccount in linker.LinkedAccounts)
                    {
                        rowdetail.GenieAccountLINKS.Add(linkedaccount.AccountNumberCompanyCode);
                    }
                    // The caption follows whether anything is still linked after the edit.
                    if (linker.LinkedAccounts.Count > 0)
                        linkButton.Value = LINKED_BUTTON_TEXT;
                    else
                        linkButton.Value = NOTLINKED_BUTTON_TEXT;
                }
                linker.Dispose();
            }
        }

        /// <summary>
        /// Tells whether related rows form one plain numeric range: exactly one TO, in any case,
        /// with only digits left once spaces, one leading ( and one trailing ) are removed.
        /// Example: "(100 TO 150)" becomes "100150" and passes; "10 TO 20 TO 30" loses four
        /// characters and fails. A string that is only TO also passes, because an empty remainder
        /// counts as all digits.
        /// </summary>
        private bool IsSimpleRange(string relatedRows)
        {
            bool RetVal = false;

            string test = relatedRows;
            int origlen = test.Length;
            // Comparing lengths before and after removing every TO counts the occurrences: a
            // single TO shortens the string by exactly 2.
            test = System.Text.RegularExpressions.Regex.Replace(test, "TO", "", RegexOptions.IgnoreCase);
            int afterlen = test.Length;

            if (afterlen != origlen - 2)
                return false;

            test = test.Replace(" ", "");
            // The Length checks keep a lone ( or ) in place, so it then fails the digit test.
            if (test.StartsWith("(") && test.Length > 1)
                test = test.Substring(1);
            if (test.EndsWith(")") && test.Length > 1)
                test = test.Substring(0, test.Length - 1);

            bool isnumeric = true; //assumption
            foreach (char c in test)
            {
                if (!IsDigit(c))
                    isnumeric = false;
            }
            if (isnumeric == true)
                RetVal = true;
            return RetVal;
        }

        /// <summary>
        /// Turns a simple range into a sum of the rows inside it that carry values. A row is added,
        /// in ROWS order, when its Row_Label parses as an integer within the bounds (inclusive) and
        /// it has links or is a TOT or CAL row. Example: "(10 TO 30)" over row 10 (linked), row 20
        /// (no links, blank format) and row 30 (TOT) gives "10+30".
        /// </summary>
        private string GetSimpleRangeGuessedDesignerCalc(string relatedRows)
        {
            string returnValue = relatedRows;
            // Anything that is not a simple range comes back unchanged.
            if (!IsSimpleRange(returnValue))
                return returnValue;
            string rangeValue = "";
            returnValue = returnValue.Replace(" ", "");
            if (returnValue.StartsWith("(") && returnValue.Length > 1)
                returnValue = returnValue.Substring(1);
            if (returnValue.EndsWith(")") && returnValue.Length > 1)
                returnValue = returnValue.Substring(0, returnValue.Length - 1);
            // After stripping, "10TO30" splits into "10" and "30"; like IsSimpleRange, the split
            // ignores case.
            string[] range = System.Text.RegularExpressions.Regex.Split(returnValue,"TO", RegexOptions.IgnoreCase);
            string fromrange = range[0];
            string torange = range[1];
            int testnum = 0;
            // A bare TO passes IsSimpleRange but leaves empty bounds, so here the input is
            // returned unchanged.
            if (!int.TryParse(fromrange, out testnum) || !int.TryParse(torange, out testnum))
            {
                return relatedRows;
            }
            //determine fixed rows
            foreach (RawRowFormatDetail row in _rowformat.ROWS)
            {
                if (int.TryParse(row.Row_Label, out testnum) && int.Parse(row.Row_Label) >= int.Parse(fromrange) && int.Parse(row.Row_Label) <= int.Parse(torange))
                {
                    if (row.LINKS.Count > 0 || row.Format_Code_CodeString == "TOT" || row.Format_Code_CodeString == "CAL")
                    {
                        if (rangeValue.Length > 0)
                            rangeValue += "+";
                        rangeValue += row.Row_Label;
                    }
                }
            }
            // Empty when no row in the range qualifies, and LoadRowFormat then shows a blank
            // designer calc.
            return rangeValue;
        }

        /// <summary>
        /// Converts a 1-based column number into a spreadsheet-style letter title, used for the
        /// headers of extra link columns. Traced examples: 9 gives "I"; 27 has remainder 1 and
        /// quotient 1, so "A" then "A" makes "AA". Zero or a negative number gives an empty string.
        /// </summary>
        private string GetColumnTitleFromColumnNumber(int columnNumber)
        {
            if (columnNumber > 16384)
                throw new Exception("Can't handle this many columns : " + columnNumber);
            // This is a recursive method that receives the columnIndex and returns a string of chars that resolve to the column name
            // To start with a simple example, let's say that the columnNumber is 28.
            // As per our logic the answer should be AB
            // In the first iteration of this method, we now assign a new variable with the columnNumber
            string columnTitle = "";
            int index = columnNumber;
            int remainder = 0;

            // loop until number gets down to zero
            while (index != 0)
            {
                // meaning get's down to first 26 columns A-Z
                
                if (index == 26)
                {
                    // index equals 26 only on the first pass. This branch is therefore reached
                    // only when columnNumber is 26, and it yields "Z".
                    if (columnNumber == 26)
                    {
                        columnTitle = columnTitle + 'Z';
                        break;
                    }
                    else
                        columnTitle = columnTitle + "A";
                    break;
                }

                // we are still over 26 iterations
                //80 % 26 = 2
                remainder = index % 26;
                long lremainder = 0;
                //we calc the remainder then 80 / 26 get whole so we get 3  but then looping again
                //3 / 26 gets 0 thus exiting loop
                index = (int)Math.DivRem(index, 26, out lremainder);
                // Each pass either breaks or ends with index set to 0, so the loop body runs once;
                // quotients above 26 are handled by the recursive calls below.
                if (index > 0)
                {
                    // For a quotient above 26, the leading letters come from calling this method
                    // on the quotient. Example: 703 has quotient 27 and remainder 1, giving "AA" +
                    // "A" = "AAA". 702 has remainder 0, so it recurses on 26 for "Z" and appends
                    // "Z", giving "ZZ".
                    if (index > 26)
                    {
                        //26 can be represented by Z
                        if (remainder == 0)
                        {
                            //if remainder of 0 then drop back because it rolled over to A not Z
                            columnTitle = columnTitle + GetColumnTitleFromColumnNumber(index - 1) + "Z";
                        }
                        else
                        {
                            columnTitle = columnTitle + GetColumnTitleFromColumnNumber(index);
                            columnTitle = columnTitle + Convert.ToChar(Convert.ToInt32('A') + remainder - 1);
                            index = 0;
                            break;
                        }
                    }
                    else
                    {
                        // A zero remainder means the last letter is Z and the leading letter drops
                        // back by one. Example: 78 gives quotient 3, so "B" then "Z" makes "BZ".
                        if (remainder == 0)
                        {
                            columnTitle = columnTitle + Convert.ToChar(Convert.ToInt32('A') + index - 2) + "Z";
                        }
                        else
                        {
                            // there is an in integral quotient
                            columnTitle = columnTitle + Convert.ToChar(Convert.ToInt32('A') + index - 1);


                        }
                    }
                }


                // if the modulo is greater than 0, we still have remainders
                if (remainder > 0)
                {
                    // there is a remainder
                    columnTitle = columnTitle + Convert.ToChar(Convert.ToInt32('A') + remainder - 1);
                }
                // is the remainder greater than 26?
                if (remainder > 26)
                {
                    index = remainder % 26;
                }
                else
                    index = 0;
            }

            return columnTitle;
        }

        /// <summary>
        /// Adds a warning to the row's warning cell. The first warning replaces the plain text cell
        /// at index 1 with a zoomed warning icon. Later warnings reuse that cell and append their
        /// text to its tooltip on a new line, so one tooltip can show several warnings.
        /// </summary>
        private void AddWarning(DataGridViewRow row, string warning)
        {
            DataGridViewImageCell warnCell = null;
            if (row.Cells[_warningcolindex] is DataGridViewImageCell)
                warnCell = ((DataGridViewImageCell)row.Cells[_warningcolindex]);
            else
            {
                warnCell = new DataGridViewImageCell();
                System.Drawing.Icon warningicon = global::FRxConversionAssistant.Properties.Resources.warningicon1;
                warnCell.Value = warningicon.ToBitmap();
                warnCell.ImageLayout = DataGridViewImageCellLayout.Zoom;
                modHelper.SetCell(row, _warningcolindex, warnCell);
            }
            if (string.IsNullOrEmpty(warnCell.ToolTipText))
                warnCell.ToolTipText = "";
            else
                warnCell.ToolTipText += "\r\n"; // new line
            warnCell.ToolTipText += warning;
        }

        /// <summary>
        /// Builds one grid row per row of the format, with 13 cells in column order. The source
        /// values go into read-only cells. The user's inputs are the checkbox, the designer calc of
        /// TOT and CAL rows, the norm bal drop-down of linked rows and the link button. Warnings
        /// for unsupported content are attached while the cells are built.
        /// </summary>
        private void LoadRowFormat(RawRowFormat rowFormat)
        {
            dgvwRowFormat.Rows.Clear();

            //remove previous column links
            if (dgvwRowFormat.Columns.Count > 13)
            {
                //remove the extra columns added for extra links!
                while (dgvwRowFormat.Columns.Count > 13)
                {
                    dgvwRowFormat.Columns.Remove(dgvwRowFormat.Columns[dgvwRowFormat.Columns.Count - 1]);
                }
            }

            foreach (RawRowFormatDetail rowdetail in rowFormat.ROWS)
            {
                DataGridViewRow row = new DataGridViewRow();
                // Rows start ticked for conversion.
                DataGridViewCheckBoxCell chkbox = new DataGridViewCheckBoxCell();
                chkbox.Value = true;
                row.Cells.Add(chkbox);
                DataGridViewTextBoxCell warningcell = new DataGridViewTextBoxCell();
                row.Cells.Add(warningcell);

                DataGridViewTextBoxCell col = new DataGridViewTextBoxCell();
                col.Value = rowdetail.Row_Label;
                row.Cells.Add(col);
                col.ReadOnly = true;

                col = new DataGridViewTextBoxCell();
                col.Value = rowdetail.Description;
                row.Cells.Add(col);
                col.ReadOnly = true;

                col = new DataGridViewTextBoxCell();
                col.Value = rowdetail.Format_Code_CodeString;
                row.Cells.Add(col);
                col.ReadOnly = true;

                col = new DataGridViewTextBoxCell();
                col.Value = rowdetail.Related_Rows;
                row.Cells.Add(col);
                col.ReadOnly = true;

                bool settonotchecked = false;
                DataGridViewCell designerrelaterowscol = new DataGridViewTextBoxCell();
                // Only TOT and CAL rows get a designer calc value; for other rows the cell stays
                // an empty grey read-only text cell.
                if (rowdetail.Format_Code_CodeString == "TOT" ||
                    rowdetail.Format_Code_CodeString == "CAL") //total rows can be edited 
                {
                    //special suprises possible in total rows, let's check!
                    string relatedrows = rowdetail.Related_Rows;
                    //clean up first
                    if (!string.IsNullOrEmpty(relatedrows))
                    {
                        //comments are not supported
                        if (relatedrows.Contains("\""))
                        {
                            // Text from the first double quote onward is a comment and is dropped.
                            // Example: +100 TO 200 "sub" becomes +100 TO 200, and once the leading
                            // plus is removed below, 100 TO 200.
                            relatedrows = relatedrows.Substring(0, relatedrows.IndexOf("\""));
                            relatedrows = relatedrows.Trim();
                        }
                        relatedrows = relatedrows.Trim();
                        if (relatedrows.StartsWith("+"))
                        {
                            if (relatedrows.Length == 1)
                                relatedrows = "";
                            else
                                relatedrows = relatedrows.Substring(1);
                        }
                    }
                    // A simple range is replaced by an explicit sum of qualifying rows, which the
                    // user can still edit.
                    if (IsSimpleRange(relatedrows))
                    {
                        designerrelaterowscol.Value = GetSimpleRangeGuessedDesignerCalc(relatedrows);
                    }
                    else
                    {
                        int fooint = 0;
                        // A total that is just one row number has no Designer equivalent. The row
                        // is left blank here, and after the row is added to the grid its
                        // calculation cell is made read-only and the row is unticked.
                        if (!string.IsNullOrEmpty(relatedrows) && int.TryParse(relatedrows, out fooint))
                        {
                            // the column only has a row number
                            designerrelaterowscol.Value = ""; // leave it blank
                            settonotchecked = true; // this will set the row to not checked so that it gets ignored in the designer
                        }
                        else if (relatedrows.Contains("IF") ||
                            (relatedrows.Contains("=") && !(relatedrows.ToUpper().StartsWith("UNIT="))))
                        {
                            // The calculation cell is replaced by an image cell.
                            // GetGenieRowGroupSet and GetGenieReportRows treat such a row as one
                            // with an empty calculation.
                            designerrelaterowscol = new DataGridViewImageCell();
                            System.Drawing.Icon warningicon = global::FRxConversionAssistant.Properties.Resources.warningicon1;
                            designerrelaterowscol.Value = warningicon.ToBitmap();
                            ((DataGridViewImageCell)designerrelaterowscol).ImageLayout = DataGridViewImageCellLayout.Zoom;
                            // IF is matched case-sensitively, so only an upper-case IF gets this
                            // text. An = that is not part of a UNIT= prefix gets the column-link
                            // text instead.
                            if (relatedrows.Contains("IF"))
                                designerrelaterowscol.ToolTipText = "IF/THEN/ELSE within row format calculations cannot be converted with this utility, it is recommended for this logic to be applied to your report after conversion using Excel formulas.";
                            else if (relatedrows.Contains("="))
                                designerrelaterowscol.ToolTipText = "Link from row format to column in related rows is not supported in Report Designer, recommend using formulas within Excel to achieve same result.";

                            // The same text also goes onto the row's warning cell, so the problem
                            // shows in the warning column too.
                            AddWarning(row, designerrelaterowscol.ToolTipText);
                        }
                        else
                            designerrelaterowscol.Value = relatedrows; //allow the user to stip up and parse the relatedrows if needed, or remove confusing links that don't apply to Genie
                    }
                }
                // The designer calc cell is always the seventh cell, so the index recorded next is
                // 6 for every row.
                row.Cells.Add(designerrelaterowscol);
                _designerrelatedrowscalcindex = row.Cells.Count - 1; // this is designer calculation column
                if (rowdetail.Format_Code_CodeString != "TOT" && rowdetail.Format_Code_CodeString != "CAL")
                {
                    designerrelaterowscol.ReadOnly = true;
                    designerrelaterowscol.Style.BackColor = System.Drawing.Color.LightGray;
                }
                
                col = new DataGridViewTextBoxCell();
                // A CR_Balance of TRUE, in any case, shows as CR; anything else leaves the cell
                // blank.
                if (!string.IsNullOrEmpty(rowdetail.CR_Balance))
                    if (rowdetail.CR_Balance.ToUpper() == "TRUE")
                        col.Value = "CR";
                row.Cells.Add(col);
                col.ReadOnly = true;

                // Only linked rows can change their normal balance. The drop-down offers blank or
                // CR and starts from the source value.
                if (rowdetail.LINKS.Count > 0)
                {
                    System.Windows.Forms.DataGridViewComboBoxCell drpDown = new DataGridViewComboBoxCell();
                    drpDown.Items.Add("");
                    drpDown.Items.Add("CR");
                    if (!string.IsNullOrEmpty(rowdetail.CR_Balance))
                        if (rowdetail.CR_Balance.ToUpper() == "TRUE")
                            drpDown.Value = "CR";
                    row.Cells.Add(drpDown);
                }
                else
                {
                    DataGridViewTextBoxCell txtbox = new DataGridViewTextBoxCell();
                    row.Cells.Add(txtbox);
                    txtbox.ReadOnly = true;
                    txtbox.Style.BackColor = System.Drawing.Color.LightGray;
                }
                _designernormbalcolindex = row.Cells.Count - 1; // this is designer norm bal column


                // Empty read-only cell under the print control column.
                col = new DataGridViewTextBoxCell();
                row.Cells.Add(col);
                col.ReadOnly = true;

                col = new DataGridViewTextBoxCell();
                col.Value = rowdetail.Column_Range;
                row.Cells.Add(col);
                col.ReadOnly = true;
                
                col = new DataGridViewTextBoxCell();
                // Builds the Link to GL text from the row's links in order. Each link is
                // bracketed, with a range written as (from TO to). A negated link gets a leading
                // minus, and each later positive link gets a plus. Example: a range 1100 to 1199
                // followed by a negated 2000 gives (1100 TO 1199)-(2000).
                if (rowdetail.LINKS.Count > 0)
                {
                    string linkstring = "";
                    List<string> modifierlist = new List<string>();
                    foreach (RawRowFormatDetailLink link in rowdetail.LINKS)
                    {
                        string thislinkstring = "";
                        if (link.Range == "True")
                            thislinkstring = "(" + link.Link + " TO " + link.ToLink + ")";
                        else
                            thislinkstring = "(" + link.Link + ")";
                        if (link.NegSign == "True")
                            thislinkstring = "-" + thislinkstring;
                        else if (linkstring != "")
                            thislinkstring = "+" + thislinkstring; 
                        linkstring += thislinkstring;

                        // Each modifier is collected once, in the order first seen.
                        if (!string.IsNullOrEmpty(link.Modifier))
                        {
                            if (!modifierlist.Contains(link.Modifier))
                                modifierlist.Add(link.Modifier);
                        }
                    }

                    string modifier = "";
                    string WarningModifierList = "";
                    // Modifiers are appended after a comma with no separator between them, and all
                    // of them except /A are named in a warning. Example: /A and /X give ", /A/X"
                    // and a warning that names /X.
                    if (modifierlist.Count > 0)
                    {
                        if (modifier == "")
                            modifier = ", ";
                        foreach (string modif in modifierlist)
                        {
                            modifier += modif;
                            if (modif != "/A") //allowed to support the use of /A because we handle it through account set processing
                                WarningModifierList += " " + modif;
                        }
                    }
                    col.Value = linkstring + modifier;
                    if (WarningModifierList != "")
                    {
                        WarningModifierList = "The following Row Modifiers are not supported for conversion:" + WarningModifierList;
                        AddWarning(row, WarningModifierList);
                    }
                }
                row.Cells.Add(col);
                col.ReadOnly = true;
                // The link text cell is the twelfth cell, index 11. AutoLinkRow parses its value,
                // and its Tag later holds every account the rule matched.
                _rowlinkcol = row.Cells.Count - 1; //link display col

                if (rowdetail.LINKS.Count > 0)
                {
                    string notsupportedreason = "";
                    // A supported link gets a button that opens the linker. A worksheet link gets
                    // a warning icon instead, and both AutoLinkAccounts and the dialog skip that
                    // row because its cell is not a button.
                    if (col.Value != null && IsLinkSupported(col.Value.ToString(), out notsupportedreason))
                    {
                        DataGridViewButtonCell linkButton = new DataGridViewButtonCell();
                        linkButton.Value = NOTLINKED_BUTTON_TEXT;
                        row.Cells.Add(linkButton);
                    }
                    else
                    {
                        DataGridViewImageCell warnCell = new DataGridViewImageCell();
                        System.Drawing.Icon warningicon = global::FRxConversionAssistant.Properties.Resources.warningicon1;
                        warnCell.Value = warningicon.ToBitmap();
                        warnCell.ImageLayout = DataGridViewImageCellLayout.Zoom;
                        warnCell.ToolTipText = notsupportedreason;
                        row.Cells.Add(warnCell);
                        AddWarning(row, warnCell.ToolTipText);
                    }
                }
                else
                {
                    // Rows without links get a grey blank cell and never take part in linking.
                    DataGridViewTextBoxCell notlinkrow = new DataGridViewTextBoxCell();
                    notlinkrow.Value = "";
                    row.Cells.Add(notlinkrow);
                    notlinkrow.ReadOnly = true;
                    notlinkrow.Style.BackColor = System.Drawing.Color.LightGray;
                }
                // The designer link cell is the last of the 13 cells, index 12.
                _designeraccountlinkcolindex = row.Cells.Count - 1; //account linking linkcol
                // Every later method finds the source row through this Tag.
                row.Tag = rowdetail;
                this.dgvwRowFormat.Rows.Add(row);
                if (settonotchecked)
                {
                    designerrelaterowscol.ReadOnly = true; 
                    chkbox.Value = false;
                }
            }

            //create extra row headers for additional links as designated by the report owner
            if (rowFormat.LINKS.Count > 1)//because the first link is already there you only get other then one
            {
                int currentcol = 9; // I, the column after H
                for (int i=1; i < rowFormat.LINKS.Count; i++)
                {
                    this.dgvwRowFormat.Columns.Add(new DataGridViewColumn()
                    {
                        CellTemplate = new DataGridViewTextBoxCell(),
                        HeaderText = GetColumnTitleFromColumnNumber(currentcol) + " - " + rowFormat.LINKS[i].TypeDescription
                    });
                    currentcol++;
                }
                // The header of the link text column takes the first link type's description
                // instead of its fixed title.
                this.dgvwRowFormat.Columns[_rowlinkcol].HeaderText = "H - " + rowFormat.LINKS[0].TypeDescription;
            }
        }

        private bool IsLinkSupported(string linktext, out string notsupportedreason)
        {
            bool issupported = true;
            notsupportedreason = "";
            if (!string.IsNullOrEmpty(linktext))
            {
                //link to work sheet is not supported so we need to let the user know visually that the mapping isn't right
                if (linktext.ToUpper().Trim().StartsWith("@WKS") || linktext.ToUpper().Trim().StartsWith("(@WKS"))
                {
                    issupported = false;
                    notsupportedreason = "This row format contains a ‘Link to Worksheet’ data source, only the ‘Link to GL’ rules within this data source column are supported for conversion.";
                }
            }
            else
            {
                issupported = true;
            }
            return issupported;
        }

        /// <summary>
        /// Spells an integer digit by digit in upper-case English words; these strings are the
        /// Designer IDs. Example: 105 becomes ONEZEROFIVE. A minus sign matches no case and is
        /// dropped, so -12 becomes ONETWO.
        /// </summary>
        private string GetNumberAsString(int number)
        {
            string integerasstring = number.ToString();
            string retval = "";
            foreach (char c in integerasstring)
            {
                switch (c.ToString())
                {
                    case "0":
                        retval = retval + "ZERO";
                        break;
                    case "1":
                        retval = retval + "ONE";
                        break;
                    case "2":
                        retval = retval + "TWO";
                        break;
                    case "3":
                        retval = retval + "THREE";
                        break;
                    case "4":
                        retval = retval + "FOUR";
                        break;
                    case "5":
                        retval = retval + "FIVE";
                        break;
                    case "6":
                        retval = retval + "SIX";
                        break;
                    case "7":
                        retval = retval + "SEVEN";
                        break;
                    case "8":
                        retval = retval + "EIGHT";
                        break;
                    case "9":
                        retval = retval + "NINE";
                        break;
                }
            }
            return retval;
        }

        /// <summary>
        /// Adjusts a description used as a Designer group name. Leading spaces are kept, text
        /// starting with SP in any case gets an apostrophe in front, and a result that then starts
        /// with an apostrophe gets one space before it. Examples: "Spare" becomes " 'Spare"; "
        /// Spare" becomes "  'Spare" with no extra space; "'Note" becomes " 'Note". Null or empty
        /// input is returned as it is.
        /// </summary>
        private string FixDescriptionForGenieUISpacerBug(string description)
        {
            string returnValue = description;
            if (!string.IsNullOrEmpty(returnValue))
            {
                int origlen = returnValue.Length;
                returnValue = returnValue.TrimStart();
                int afterlen = returnValue.Length;
                int spacecountdiff = origlen - afterlen;
                // An all-space description trims to empty and then gets its spaces back below, so
                // it comes out unchanged.
                if (string.IsNullOrEmpty(returnValue))
                {
                    returnValue = "";
                }

                //test if 'SP at beginning, if so prefix with "'"
                if (returnValue.ToUpper().StartsWith("SP"))
                {
                    returnValue = "'" + returnValue;
                }
                if (spacecountdiff > 0)
                {
                    returnValue = new string(' ', spacecountdiff) + returnValue;
                }
                if (returnValue.StartsWith("'"))
                    returnValue = " " + returnValue;
            }
            return returnValue;
        }

        /// <summary>
        /// Returns the rowgroupset of what you have in the control
        /// </summary>
        /// <returns></returns>
        public RowGroupSet GetGenieRowGroupSet()
        {
            // Commits a value that is still being typed, so an unfinished edit of a calc or norm
            // bal cell is included.
            if (dgvwRowFormat.IsCurrentCellInEditMode)
                dgvwRowFormat.EndEdit();

            // Data groups for linked rows are added first, then calculated groups for the other
            // rows. The order of rows in the report comes separately from GetGenieReportRows.
            RowGroupSet rowFormatSet = new RowGroupSet();
            foreach (DataGridViewRow row in dgvwRowFormat.Rows)
            {
                if (row.IsNewRow) break;
                DataGridViewCheckBoxCell chkCell = row.Cells[_selectorcolindex] as DataGridViewCheckBoxCell;
                // Only ticked rows become data groups.
                if (Convert.ToBoolean(chkCell.Value))
                {
                    RawRowFormatDetail rowdetail = row.Tag as RawRowFormatDetail;
                    if (rowdetail.LINKS.Count > 0) //regular link
                    {
                        //add with duplicate descriptions check and description added
                        int rowindex = _rowformat.ROWS.IndexOf(rowdetail);
                        string modifier = "";
                        // Each earlier row with the same description adds one trailing space, so
                        // names stay distinct. Example: the third row titled Total becomes Total
                        // followed by two spaces.
                        for (int i = 0; i < rowindex; i++)
                        {
                            if (rowdetail.Description == _rowformat.ROWS[i].Description)
                            {
                                modifier += " ";
                            }
                        }
                        DataGroup dg = new DataGroup();
                        // IDs are Row_Number spelled out digit by digit, for example 12 becomes
                        // "ONETWO". A Row_Number that is not numeric throws here.
                        dg.ID = GetNumberAsString(int.Parse(rowdetail.Row_Number));
                        dg.Name = rowdetail.Description + modifier;
                        dg.Name = FixDescriptionForGenieUISpacerBug(dg.Name);
                        // The sign is switched when the designer norm bal drop-down shows CR, so
                        // the user's choice overrides the source CR_Balance.
                        dg.SwitchSign = (Convert.ToString(row.Cells[_designernormbalcolindex].Value) == "CR") ? true : false;
                        rowFormatSet.AddDataGroup(dg);
                        

                    }
                }
            }

            // Second pass over every row without links, ticked or not.
            foreach (DataGridViewRow row in dgvwRowFormat.Rows)
            {
                if (row.IsNewRow) break;
                RawRowFormatDetail rowdetail = row.Tag as RawRowFormatDetail;
                if (rowdetail.LINKS.Count == 0) //we don't support notes so we only allow and create calculations for non-linked rows!
                {
                    // Blank, header-style, TOT and CAL rows get calculated groups; rows with other
                    // format codes get none.
                    if (rowdetail.Format_Code_CodeString == "" 
                            || rowdetail.Format_Code_CodeString == "DES" //broken headers
                            || rowdetail.Format_Code_CodeString == "LFT" //broken headers
                            || rowdetail.Format_Code_CodeString == "RGT" //broken headers
                            || rowdetail.Format_Code_CodeString == "CEN" //broken headers
                            || rowdetail.Format_Code_CodeString == "TOT" //total calc
                            || rowdetail.Format_Code_CodeString == "CAL") //calculation
                    {
                        DataGridViewCell desigCalcCol = row.Cells[_designerrelatedrowscalcindex];
                        if (desigCalcCol != null)
                        {
                            // a row with an empty designer calc, or a warning image in its place, gets a zero calculation
                            if (desigCalcCol is DataGridViewImageCell || desigCalcCol.Value == null || desigCalcCol.Value.ToString().Trim() == "")
                            {
                                // A row with neither a calculation nor a description gets no
                                // group; when ticked, GetGenieReportRows shows it as a spacer.
                                if (rowdetail.Description != null && rowdetail.Description != "")
                                {
                                    int rowindex = _rowformat.ROWS.IndexOf(rowdetail);
                                    string modifier = "";
                                    for (int i = 0; i < rowindex; i++)
                                    {
                                        if (rowdetail.Description == _rowformat.ROWS[i].Description)
                                        {
                                            modifier += " ";
                                        }
                                    }

                                    CalcGroup grp = new CalcGroup();
                                    grp.ID = GetNumberAsString(int.Parse(rowdetail.Row_Number));
                                    grp.Name = rowdetail.Description + modifier;
                                    grp.Name = FixDescriptionForGenieUISpacerBug(grp.Name);
                                    grp.SwitchSign = false;
                                    grp.Calculation = "0";
                                    grp.HandleDivByZero = true;
                                    // A % anywhere in the source Related_Rows gives the group a
                                    // percentage format that shows negatives in red brackets.
                                    if (rowdetail.Related_Rows.Contains("%"))
                                    {
                                        grp.CustomDefaultNumberFormat = "0.00%;[Red](0.00%)";
                                    }
                                    rowFormatSet.AddCalculatedGroup(grp);
                                }
                            }
                            else
                            {
                                // A designer calc that the user kept or typed is translated by
                                // GetCalculation. An unknown row label in it throws out of this
                                // method.
                                CalcGroup grp = new CalcGroup();
                                grp.ID = GetNumberAsString(int.Parse(rowdetail.Row_Number));
                                // Like the other groups, the name gets one space for each earlier
                                // row with the same description.
                                grp.Name = rowdetail.Description + new string(' ',
                                    _rowformat.ROWS.Take(_rowformat.ROWS.IndexOf(rowdetail)).Count(x => x.Description == rowdetail.Description));
                                grp.Name = FixDescriptionForGenieUISpacerBug(grp.Name);
                                // Calculated groups take their sign from the source CR_Balance,
                                // because rows without links have no norm bal drop-down.
                                grp.SwitchSign = rowdetail.CR_Balance != null && rowdetail.CR_Balance.ToUpper() == "TRUE";
                                grp.HandleDivByZero = true;
                                
                                //need to get the calculation for the designer column and put it in here!
                                grp.Calculation = GetCalculation(desigCalcCol.Value.ToString(), rowdetail.Format_Code_CodeString == "CAL");

                                if (rowdetail.Related_Rows.Contains("%"))
                                {
                                    grp.CustomDefaultNumberFormat = "0.00%;[Red](0.00%)";
                                }

                                rowFormatSet.AddCalculatedGroup(grp);
                            }
                        }
                    }
                }
            }
            return rowFormatSet;
        }

        /// <summary>
        /// Accepts only the ASCII digits 0 to 9.
        /// </summary>
        private bool IsDigit(char c)
        {
            bool returnVal = false;
            switch (c.ToString())
            {
                case "0":
                    returnVal = true;
                    break;
                case "1":
                    returnVal = true;
                    break;
                case "2":
                    returnVal = true;
                    break;
                case "3":
                    returnVal = true;
                    break;
                case "4":
                    returnVal = true;
                    break;
                case "5":
                    returnVal = true;
                    break;
                case "6":
                    returnVal = true;
                    break;
                case "7":
                    returnVal = true;
                    break;
                case "8":
                    returnVal = true;
                    break;
                case "9":
                    returnVal = true;
                    break;
            }
            return returnVal;
        }

        /// <summary>
        /// The operators that GetCalculation copies through unchanged and uses to split operands.
        /// </summary>
        private bool IsCalcChar(char c)
        {
            return (c == '+') || (c == '-') || (c == '/') || (c == '*') || (c == '(') || (c == ')');
        }

        /// <summary>
        /// Rewrites a row-format calculation into a Designer calculation. Operator characters + - *
        /// / ( ) are copied as they are; every run of other characters between them is treated as
        /// one operand and trimmed, and a run of spaces alone is dropped. Example: "10+20" with rows
        /// labelled 10 and 20 having Row_Number 3 and 7 becomes "THREE+SEVEN".
        /// </summary>
        private string GetCalculation(string FRxCalculation, bool isCALcalc)
        {
            string returnval = "";
            for (int i = 0; i < FRxCalculation.Length; i++)
            {
                if (!IsCalcChar(FRxCalculation[i]))
                {
                    //we save the string end result in this, be it text, numeric or both
                    string val = FRxCalculation[i].ToString();
                    string numeric = "";
                    // Collects the operand up to the next operator or the end of the string; the
                    // outer index moves along with it.
                    for (int i2 = i + 1; i2 < FRxCalculation.Length; i2++)
                    {
                        i = i2;
                        if (!IsCalcChar(FRxCalculation[i2]))
                        {
                            val = val + FRxCalculation[i2].ToString();
                        }
                        else
                        {
                            // Steps back so the outer loop's increment lands on the operator,
                            // which is then copied.
                            i--;
                            break;
                        }
                    }
                    val = val.Trim();
                    // spaces between two operators are no operand
                    if (val == "")
                        continue;

                    //keep going through rows searching for a correct match
                    foreach (RawRowFormatDetail rowformatdetail in _rowformat.ROWS)
                    {
                        // An operand may start with @, which is removed before comparing with
                        // Row_Label. The loop does not stop at a match, so when labels repeat, the
                        // last such row wins.
                        string rowtocheck = val;
                        if (rowtocheck.StartsWith("@"))
                        {
                            //this is for the Column(@2) and Row (@2) links
                            rowtocheck = rowtocheck.Substring(1);
                        }

                        if (rowformatdetail.Row_Label == rowtocheck)
                        {
                            numeric = rowformatdetail.Row_Number;
                        }
                    }

                    //Only rows calc fully supported
                    if (isCALcalc && !val.StartsWith("@"))
                    {
                        //no translation (will result in column names for resolution)
                        returnval = returnval + val;
                    }
                    else
                    {
                    // In a CAL row, an operand without @ is copied as written. Every other operand
                    // must match a row label, so a constant such as 100 throws when no row is
                    // labelled 100. Example: in a CAL row where row 5 has Row_Number 2, @5*B gives
                    // TWO*B.
                    int result = -1;
                    if (!int.TryParse(numeric, out result))
                    {
                        throw new Exception("Invalid row code [" + val + "] in " + FRxCalculation);
                    }
                        returnval = returnval + GetNumberAsString(result);
                    }
                }
                else
                    returnval = returnval + FRxCalculation[i].ToString();
            }
            return returnval;
        }

        /// <summary>
        /// Lists report rows in grid order as Designer order items. Ticked linked rows are listed
        /// by ID. Ticked unlinked rows are listed by ID when they have a calculation or a title,
        /// and as spacers otherwise. Rows with the formatting codes listed below get no entry.
        /// </summary>
        public List<ReportGroupOrderItem> GetGenieReportRows()
        {
            List<ReportGroupOrderItem> reportrowlist = new List<ReportGroupOrderItem>();
            GetGenieRowGroupSet(); //generate row group set before using reportgrouporderset

            foreach (DataGridViewRow row in dgvwRowFormat.Rows)
            {
                if (row.IsNewRow) break;
                DataGridViewCheckBoxCell chkCell = row.Cells[_selectorcolindex] as DataGridViewCheckBoxCell;
                // Unticked rows are left out of the order entirely.
                if (Convert.ToBoolean(chkCell.Value))
                {
                    RawRowFormatDetail rowdetail = row.Tag as RawRowFormatDetail;
                    if (rowdetail.LINKS.Count > 0) //regular link
                    {
                        ReportGroupOrderItem rgoi = new ReportGroupOrderItem();
                        rgoi.ID = GetNumberAsString(int.Parse(rowdetail.Row_Number));
                        rgoi.Type = ReportGroupOrderItem.ReportGroupType.normal;
                        reportrowlist.Add(rgoi);
                    }
                    else
                    {
                        //certain row types shouldn't come in as datagroups, handle them here
                        if (!(rowdetail.Format_Code_CodeString == "---"
                            || rowdetail.Format_Code_CodeString == "==="
                            || rowdetail.Format_Code_CodeString == "CBR"
                            || rowdetail.Format_Code_CodeString == "PB"
                            || rowdetail.Format_Code_CodeString == "PI"
                            || rowdetail.Format_Code_CodeString == "LNE"
                            || rowdetail.Format_Code_CodeString == "BXB"
                            || rowdetail.Format_Code_CodeString == "BXC"
                            || rowdetail.Format_Code_CodeString == "REM"
                            || rowdetail.Format_Code_CodeString == "SORT"
                            )
                            )
                        {
                            //only proceed if it's visible in the UI, do this check here to stop clutter in the root rowformatset
                            DataGridViewTextBoxCell desigCalcCol = row.Cells[_designerrelatedrowscalcindex] as DataGridViewTextBoxCell;
                            // A warning icon is not a text cell, so the cast gives null. Such a
                            // row falls through to the description test, where a titled row is
                            // still listed.
                            if (desigCalcCol != null && desigCalcCol.Value != null && desigCalcCol.Value.ToString() != "")
                            {
                                ReportGroupOrderItem rgoi = new ReportGroupOrderItem();
                                rgoi.ID = GetNumberAsString(int.Parse(rowdetail.Row_Number));
                                rgoi.Type = ReportGroupOrderItem.ReportGroupType.normal;
                                reportrowlist.Add(rgoi);
                            }
                            else
                            {
                                if (string.IsNullOrEmpty(rowdetail.Description) || (!string.IsNullOrEmpty(rowdetail.Description) && rowdetail.Description.Trim() == ""))
                                {
                                    ReportGroupOrderItem rgoi = new ReportGroupOrderItem();
                                    // A spacer carries no ID.
                                    rgoi.ID = "";
                                    rgoi.Type = ReportGroupOrderItem.ReportGroupType.spacer;
                                    reportrowlist.Add(rgoi);
                                }
                                else
                                {
                                    ReportGroupOrderItem rgoi = new ReportGroupOrderItem();
                                    rgoi.ID = GetNumberAsString(int.Parse(rowdetail.Row_Number));
                                    rgoi.Type = ReportGroupOrderItem.ReportGroupType.normal;
                                    reportrowlist.Add(rgoi);
                                }
                            }
                        }
                    }
                }
            }
            // Trailing spacers are dropped while spacers between rows are kept. Example: data,
            // spacer, spacer gives data alone.
            while (reportrowlist.Count > 0 && reportrowlist[reportrowlist.Count - 1].Type == ReportGroupOrderItem.ReportGroupType.spacer)
            {
                reportrowlist.RemoveAt(reportrowlist.Count - 1);
            }
            return reportrowlist;
        }

        /// <summary>
        /// Pairs each linked row's group name with the account codes linked to it, in ROWS order
        /// and regardless of the checkbox. It then adds FRXCONVERTER_UNUSED with every account left
        /// in the pool. Names use the same duplicate spacing and description adjustment as the data
        /// groups in GetGenieRowGroupSet, so the two match.
        /// </summary>
        public List<KeyValuePair<string, List<string>>> GetGenieMappings()
        {
            List<KeyValuePair<string, List<string>>> retlist = new List<KeyValuePair<string,List<string>>>();
            for (int i=0; i < _rowformat.ROWS.Count; i++)
            {
                RawRowFormatDetail rowdetail = _rowformat.ROWS[i];
                string modifier = "";
                for (int i2 = 0; i2 < i; i2++)
                {
                    if (rowdetail.Description == _rowformat.ROWS[i2].Description)
                    {
                        modifier += " ";
                    }
                }
                if (rowdetail.LINKS.Count > 0)
                    retlist.Add(new KeyValuePair<string,List<string>>(FixDescriptionForGenieUISpacerBug(rowdetail.Description + modifier), rowdetail.GenieAccountLINKS));
            }
            //"The Bug" Genie UI doesn't show the "Unassigned" mapping with anything, so we do this hack that writes it over the top 
            //of the unassigned mapping so it looks like it is at the bottom! 
            retlist.Add(new KeyValuePair<string, List<string>>("FRXCONVERTER_UNUSED", GetUnmappedAccountNumbers()));

            return retlist;
        }

        /// <summary>
        /// Codes of the accounts still in the unlinked pool, in pool order.
        /// </summary>
        private List<string> GetUnmappedAccountNumbers()
        {
            List<string> retlist = new List<string>();
            foreach (AccountInfo ai in _unlinkedaccountslist)
            {
                retlist.Add(ai.AccountNumberCompanyCode);
            }
            return retlist;
        }

        /// <summary>
        /// True when every character parses as a digit. An empty string counts as numeric, and any
        /// sign makes it false.
        /// </summary>
        private bool IsNumeric(string tocheck)
        {
            int test = 0;
            foreach (char c in tocheck)
            {
                if (!int.TryParse(c.ToString(),out test))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Links one row's accounts from its Link to GL text. Both Tags are cleared first, so a row
        /// with no text ends up with none. tempunlinkedaccounts collects matched accounts still in
        /// the shared pool, which this row claims. listofmatchingaccountsforallrows collects every
        /// account the rule matches and is used to find overlaps between rows.
        /// failedsubtractionemulation reports a negated link that found nothing to take away.
        /// </summary>
        private void AutoLinkRow(DataGridViewRow gridrow, out bool failedsubtractionemulation)
        {
            failedsubtractionemulation = false;
            gridrow.Cells[_designeraccountlinkcolindex].Tag = null;
            gridrow.Cells[_rowlinkcol].Tag = null;

            string frxrow = "";
            if (gridrow.Cells[_rowlinkcol].Value != null)
                frxrow = gridrow.Cells[_rowlinkcol].Value.ToString();
            if (string.IsNullOrEmpty(frxrow))
                return; //no autolink if there is nothing to link

            RawRowFormatDetail rowdetail = (RawRowFormatDetail)gridrow.Tag;

            LinkParser lp = new LinkParser();
            // LinkParser splits the text into typed links; account-type links, account-set links
            // and all other kinds are handled below.
            List<LinkBase> linklist = lp.GetLinks(frxrow);

            List<AccountInfo> tempunlinkedaccounts = new List<AccountInfo>();
            List<AccountInfo> listofmatchingaccountsforallrows = new List<AccountInfo>();

            foreach (LinkBase link in linklist)
            {
                List<LinkBase> alllinks = new List<LinkBase>();
                if (link is AccountTypeLink)
                {
                    AccountTypeLink actlink = link as AccountTypeLink;
                    alllinks.Add(actlink);
                }
                else if (link is AccountSetLink)
                {
                    // An account-set link is replaced by the items of every set with that name. /A
                    // items become account-type links, range items become range links and all
                    // others become full-or-part links, and each keeps its negation.
                    AccountSetLink aclink = link as AccountSetLink;
                    //resolve account set, so add the links to alllinks
                    foreach (RawAccountSet rawset in _accountSets)
                    {
                        if (rawset.Name == aclink.AccountSetName)
                        {
                            foreach (RawAccountSetItem rasi in rawset.Links)
                            {
                                if (rasi.Modifier == "/A")
                                {
                                    AccountTypeLink newlink = new AccountTypeLink();
                                    newlink.NegSign = rasi.NegSign == "True";
                                    newlink.AccountType = rasi.Link;
                                    alllinks.Add(newlink);
                                }
                                else if (rasi.Range == "True")
                                {
                                    RangeLink newlink = new RangeLink();
                                    newlink.RangeFrom = rasi.Link;
                                    newlink.RangeTo = rasi.ToLink;
                                    newlink.NegSign = rasi.NegSign == "True";
                                    alllinks.Add(newlink);
                                }
                                else
                                {
                                    FullOrPartLink newlink = new FullOrPartLink();
                                    newlink.NegSign = rasi.NegSign == "True";
                                    newlink.PartOrFullLinkText = rasi.Link;
                                    alllinks.Add(newlink);
                                }
                            }
                        }
                    }
                }
                else
                {
                    alllinks.Add(link);
                }

                // Each expanded link is tested against every account, not just the pool, so the
                // full match list can also show overlaps with rows linked earlier.
                foreach (LinkBase alllink in alllinks)
                {
                    foreach (AccountInfo acc in _allaccountslist)
                    {
                        // An account-type link matches on AccountType, and any link can also match
                        // on AccountNumber through IsMatch.
                        if ((alllink is AccountTypeLink && ((AccountTypeLink)alllink).AccountType == acc.AccountType) ||
                            alllink.IsMatch(acc.AccountNumber))
                        {
                            // A negated link can only take away an account that this row's earlier
                            // positive links already claimed; the account is then taken out of
                            // both lists. With nothing to take away, the row is flagged, and
                            // AutoLinkAccounts warns that the subtraction is ignored. A negated
                            // link placed before the positive link it should reduce therefore
                            // flags the row.
                            if (alllink.NegSign)
                            {
                                AccountInfo getaccToAlsoRemove = null;
                                foreach (AccountInfo accex in tempunlinkedaccounts)
                                {
                                    if (accex.AccountNumber == acc.AccountNumber && accex.CompanyCode == acc.CompanyCode)
                                    {
                                        getaccToAlsoRemove = accex;
                                        break;
                                    }
                                }
                                if (getaccToAlsoRemove != null)
                                {
                                    if (tempunlinkedaccounts.Find(x => x.AccountNumberCompanyCode == acc.AccountNumberCompanyCode) != null)
                                        tempunlinkedaccounts.Remove(getaccToAlsoRemove);
                                    listofmatchingaccountsforallrows.Remove(getaccToAlsoRemove);
                                }
                                else
                                {
                                    //can't subtract if row isn't already there. maybe come before this row?
                                    //limitation of Genie.
                                    failedsubtractionemulation = true;
                                }
                            }
                            else
                            {
                                // A positive match is claimed only if the pool still holds it, so
                                // the first row in grid order to match an account gets it. Every
                                // match still goes into the full list.
                                if (_unlinkedaccountslist.Find(x => x.AccountNumberCompanyCode == acc.AccountNumberCompanyCode) != null)
                                    tempunlinkedaccounts.Add(acc);
                                listofmatchingaccountsforallrows.Add(acc);
                            }
                        }
                    }
                }
            }
            #region //This code is here for the 'UNIT=' designer calc override, remove it to stop the functionality
            // When Related_Rows contains UNIT= (upper case) and the catalog has a tree, both lists
            // are narrowed to accounts on the tree node named after UNIT=.
            if (!string.IsNullOrEmpty(rowdetail.Related_Rows) && rowdetail.Related_Rows.Contains("UNIT=") && _catalog.TREE != null)
            {
                string unitrelatedrows = rowdetail.Related_Rows.Trim();
                // Example: a Related_Rows of UNIT=EAST looks for the tree detail node whose H_Code
                // is EAST, compared without regard to case.
                string unitHCode = unitrelatedrows.Replace("UNIT=", "");
                RawTreeDetail unitTree = null;
                foreach (RawTreeDetail unitcheck in _catalog.TREE.DETAILNODES)
                {
                    if (!string.IsNullOrEmpty(unitcheck.H_Code) && unitcheck.H_Code.ToUpper() == unitHCode.ToUpper())
                    {
                        unitTree = unitcheck;
                        break;
                    }
                }
                if (unitTree != null)
                {
                    List<AccountInfo> accounstToAdd = new List<AccountInfo>();
                    List<AccountInfo> accounstToAdd2 = new List<AccountInfo>();
                    // Filtering happens only when the node has an account mask or a specific
                    // company code. A node with neither, or with @ANY or @@ANY as its company
                    // code, leaves the lists as they were.
                    if (!string.IsNullOrEmpty(unitTree.Account_Mask) ||
                        (!string.IsNullOrEmpty(unitTree.Company_Code) &&
                        unitTree.Company_Code != "@@ANY" &&
                        unitTree.Company_Code != "@ANY")
                        )
                    {
                        List<ReportTreeEntity> nodestomatch = Mediator.GetNodesToUseForFilter(false, unitTree);
                        foreach (AccountInfo accMatchCheck in listofmatchingaccountsforallrows)
                        {
                            if (!string.IsNullOrEmpty(accMatchCheck.AccountNumber) &&
                                accMatchCheck.AccountNumber.Trim().Length > 0 &&
                                MatchesOneOfTreeNodes(nodestomatch, accMatchCheck))
                            {
                                //account is valid and on the tree!
                                if (tempunlinkedaccounts.Find(x => x.AccountNumberCompanyCode == accMatchCheck.AccountNumberCompanyCode) != null)
                                    accounstToAdd.Add(accMatchCheck);
                                accounstToAdd2.Add(accMatchCheck); //just so that the designer has an idea of count properly
                            }
                        }
                        // Both lists are replaced by their filtered versions; accounts dropped
                        // here stay in the pool.
                        tempunlinkedaccounts = accounstToAdd;
                        listofmatchingaccountsforallrows = accounstToAdd2;
                    }
                }
            }
            #endregion
            // The caption changes only when something was claimed; otherwise it keeps what
            // AutoLinkAccounts set.
            if (tempunlinkedaccounts.Count > 0)
                gridrow.Cells[_designeraccountlinkcolindex].Value = LINKED_BUTTON_TEXT; //say we're linked
            // Claimed accounts are recorded on the row and leave the pool, so later rows cannot
            // claim them.
            foreach (AccountInfo acc in tempunlinkedaccounts)
            {
                rowdetail.GenieAccountLINKS.Add(acc.AccountNumberCompanyCode);
                _unlinkedaccountslist.Remove(acc);
            }
            // The link dialog, GetProcessedRowFormat and the overlap check in AutoLinkAccounts all
            // read these Tags.
            gridrow.Cells[_designeraccountlinkcolindex].Tag = tempunlinkedaccounts; //set the specific  accounts for the specifc row
            gridrow.Cells[_rowlinkcol].Tag = listofmatchingaccountsforallrows;
        }

        private bool MatchesOneOfTreeNodes(List<ReportTreeEntity> nodestomatch, AccountInfo account)
        {
            bool returnval = false;
            foreach (ReportTreeEntity nodetomatch in nodestomatch)
            {
                if (nodetomatch.MatchRule != null)
                {
                    bool matches = false;
                    if (nodetomatch.MatchRule.IsMatch(account.AccountNumber))
                    {
                        matches = true;
                    }
                    if (matches && !string.IsNullOrEmpty(nodetomatch.CompanyCode) && nodetomatch.CompanyCode != "@ANY" && nodetomatch.CompanyCode != "@@ANY" &&
                        nodetomatch.CompanyCode.ToUpper() != account.CompanyCode.ToUpper())
                    {
                        matches = false;
                    }
                    if (matches)
                    {
                        returnval = true;
                        break;
                    }

                }
            }
            return returnval;
        }

        /// <summary>
        /// Re-links every row from scratch. It clears all automatic and manual links, refills the
        /// pool from the full list, then runs AutoLinkRow on each linked row in grid order, so
        /// earlier rows win shared accounts. Afterwards it adds warnings for ignored subtractions
        /// and for accounts matched by more than one row.
        /// </summary>
        public void AutoLinkAccounts()
        {
            foreach (DataGridViewRow row in dgvwRowFormat.Rows)
            {
                // Rows that show a warning icon instead of a link button are left alone.
                if (!(row.Cells[_designeraccountlinkcolindex] is DataGridViewImageCell))
                {
                    RawRowFormatDetail rowdetail = row.Tag as RawRowFormatDetail;
                    if (rowdetail != null && rowdetail.LINKS.Count > 0)
                    {
                        rowdetail.GenieAccountLINKS.Clear();
                        row.Cells[_designeraccountlinkcolindex].Value = NOTLINKED_BUTTON_TEXT;
                    }
                }
            }

            // A fresh list, so removing claimed accounts leaves the full list intact.
            _unlinkedaccountslist = new List<AccountInfo>();
            _unlinkedaccountslist.AddRange(this._allaccountslist);

            List<RawRowFormatDetail> subtractionemulationlist = new List<RawRowFormatDetail>();

            // The progress form is shown for the linking loop and is always closed in finally,
            // even when linking throws.
            frmProgress frm = new frmProgress();

            int rowcount = dgvwRowFormat.Rows.Count;
            int rowsiterated = 0;
            frm.Text = "Autolinking accounts...";
            frm.SetProgress(0, "");
            frm.Show();
            try
            {
                foreach (DataGridViewRow row in dgvwRowFormat.Rows)
                {
                    if (row.Cells[_designeraccountlinkcolindex] is DataGridViewImageCell) //skip rows that we know aren't linkable
                    {
                        rowsiterated++;
                        // Progress is the share of rows visited, in whole percent: the 3rd of 12
                        // rows gives 25.
                        frm.SetProgress((int)(((double)rowsiterated / (double)rowcount) * 100), "");
                        continue;
                    }
                    RawRowFormatDetail rowdetail = row.Tag as RawRowFormatDetail;
                    if (rowdetail != null && rowdetail.LINKS.Count > 0)
                    {
                        bool failedsubtractionemulation = false;
                        AutoLinkRow(row, out failedsubtractionemulation);
                        if (failedsubtractionemulation)
                            subtractionemulationlist.Add(rowdetail);
                    }
                    rowsiterated++;
                    frm.SetProgress((int)(((double)rowsiterated / (double)rowcount) * 100), "");

                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                frm.Hide();
                frm.Close();
            }

            // Warnings are added only after every row is linked, because the overlap check
            // compares each row's full match list with those of all other rows.
            for (int x = 0; x < dgvwRowFormat.Rows.Count; x++) //do not direct iterate because we need the indexes!
            {
                DataGridViewRow thisrow = dgvwRowFormat.Rows[x];
                if (thisrow.Tag != null)
                {
                    RawRowFormatDetail rowdetail = (RawRowFormatDetail)thisrow.Tag;
                    // Rows are matched to the flagged list by Row_Number.
                    if (subtractionemulationlist.Find(rowtocheck => rowtocheck.Row_Number == rowdetail.Row_Number) != null)
                    {
                        AddWarning(thisrow, "Subtraction within Link to GL rule within this row not supported, subtraction will be ignored during conversion.");
                    }
                }

                if (
                    thisrow.Cells[_rowlinkcol].Tag != null)
                {
                    List<AccountInfo> acctolinktocheck = (List<AccountInfo>)thisrow.Cells[_rowlinkcol].Tag;
                    // A pair of overlapping rows is warned from both sides, once for each other
                    // row that shares an account, and each message names the other row's label.
                    for (int count = 0; count < dgvwRowFormat.Rows.Count; count++ )
                    {
                        if (x != count)
                        {
                            DataGridViewRow incheck = dgvwRowFormat.Rows[count];
                            if (incheck.Cells[_rowlinkcol].Tag != null)
                            {
                                bool found = false;
                                List<AccountInfo> acctolinkincheck = (List<AccountInfo>)incheck.Cells[_rowlinkcol].Tag;
                                foreach (AccountInfo acctocheck in acctolinktocheck)
                                {
                                    foreach (AccountInfo accincheck in acctolinkincheck)
                                    {
                                        if (acctocheck.AccountNumberCompanyCode == accincheck.AccountNumberCompanyCode)
                                        {
                                            found = true;
                                            break;
                                        }
                                    }
                                    if (found)
                                        break;
                                }
                                if (found)
                                {
                                    RawRowFormatDetail duplicaterowdetail = (RawRowFormatDetail)incheck.Tag;
                                    string rowlabel = duplicaterowdetail.Row_Label;
                                    AddWarning(thisrow, "Duplicate account links not supported, only first appearance of account within this row format has been linked. Account(s) within this row’s Link to GL rule also appear with the following rows: " + rowlabel);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Snapshots the user's choices for each grid row so they can be saved: tick state, claimed
        /// accounts, all matched accounts, the designer calc text and the norm bal choice, keyed by
        /// Row_Number. LoadProcessedRowFormat reads the same fields back.
        /// </summary>
        public ProcessedRowFormat GetProcessedRowFormat()
        {
            if (dgvwRowFormat.IsCurrentCellInEditMode)
                dgvwRowFormat.EndEdit();

            ProcessedRowFormat prf = new ProcessedRowFormat();
            prf.RowFormatID = _rowformat.ID;
            prf.RowFormatName = _rowformat.Name;

            foreach (DataGridViewRow row in this.dgvwRowFormat.Rows)
            {
                if (row.IsNewRow) break;
                RawRowFormatDetail rowdetail = row.Tag as RawRowFormatDetail;
                DataGridViewCheckBoxCell chkCell = row.Cells[_selectorcolindex] as DataGridViewCheckBoxCell;
                List<AccountInfo> accountlinks = new List<AccountInfo>();
                List<AccountInfo> accountlinksshort = new List<AccountInfo>();
                // Rows never linked keep empty lists.
                if (row.Cells[_designeraccountlinkcolindex].Tag != null)
                    accountlinks = row.Cells[_designeraccountlinkcolindex].Tag as List<AccountInfo>;
                if (row.Cells[_rowlinkcol].Tag != null)
                    accountlinksshort = row.Cells[_rowlinkcol].Tag as List<AccountInfo>;

                ProcessedRowFormatItem prfit = new ProcessedRowFormatItem()
                {
                    ConvertRow = Convert.ToBoolean(chkCell.Value),
                    LinkedAccounts = accountlinks, //DataGridViewButtonCell
                    ProperLinkedAccounts = accountlinksshort, //DataGridViewTextBoxCell
                    RelatedRows = row.Cells[_designerrelatedrowscalcindex].Value == null ? "" : row.Cells[_designerrelatedrowscalcindex].Value.ToString(),
                    RowNumber = rowdetail.Row_Number
                };

                // Empty for rows without the drop-down, otherwise blank or CR.
                prfit.SwitchSign = "";
                if (row.Cells[_designernormbalcolindex] is DataGridViewComboBoxCell && (row.Cells[_designernormbalcolindex] as DataGridViewComboBoxCell).Value != null)
                    prfit.SwitchSign = (row.Cells[_designernormbalcolindex] as DataGridViewComboBoxCell).Value.ToString();
                
                prf.ProcessedRows.Add(prfit);

            }
            return prf;
        }

        /// <summary>
        /// Applies a saved snapshot to the grid loaded by SetRowFormat. Each saved item goes to
        /// every grid row with the same Row_Number, and items with no such row are ignored. Call it
        /// after SetAccountsList, because the restored accounts are taken out of the current pool.
        /// </summary>
        public void LoadProcessedRowFormat(ProcessedRowFormat prf)
        {
            for (int i = 0; i < prf.ProcessedRows.Count; i++)
            {
                ProcessedRowFormatItem prfit = prf.ProcessedRows[i];
                foreach (DataGridViewRow row in dgvwRowFormat.Rows)
                {
                    if (row.IsNewRow) break;
                    RawRowFormatDetail rowdetail = row.Tag as RawRowFormatDetail;
                    if (rowdetail.Row_Number != prfit.RowNumber) continue;
                    DataGridViewCheckBoxCell chkCell = row.Cells[_selectorcolindex] as DataGridViewCheckBoxCell;
                    {
                        chkCell.Value = prfit.ConvertRow;
                        if (row.Cells[_designernormbalcolindex] is DataGridViewComboBoxCell)
                        {
                            (row.Cells[_designernormbalcolindex] as DataGridViewComboBoxCell).Value = prfit.SwitchSign;
                        }
                        // A calc cell that was replaced by a warning icon is not a text cell and
                        // keeps its icon.
                        if (prfit.RelatedRows != null && row.Cells[_designerrelatedrowscalcindex] is DataGridViewTextBoxCell)
                        {
                            (row.Cells[_designerrelatedrowscalcindex] as DataGridViewTextBoxCell).Value = prfit.RelatedRows;
                        }
                        // Only linked rows restore accounts: both Tags, the row's
                        // GenieAccountLINKS and the button caption.
                        if (rowdetail.LINKS.Count > 0)
                        {
                            row.Cells[_designeraccountlinkcolindex].Tag = prfit.LinkedAccounts;
                            row.Cells[_rowlinkcol].Tag = prfit.ProperLinkedAccounts;
                            rowdetail.GenieAccountLINKS.Clear();
                            foreach (AccountInfo acc in prfit.LinkedAccounts)
                            {
                                rowdetail.GenieAccountLINKS.Add(acc.AccountNumberCompanyCode);
                            }
                            // Rows linked to a worksheet keep their warning image in this cell.
                            bool haslinkbutton = !(row.Cells[_designeraccountlinkcolindex] is DataGridViewImageCell);
                            if (prfit.LinkedAccounts.Count == 0)
                            {
                                if (haslinkbutton)
                                    row.Cells[_designeraccountlinkcolindex].Value = NOTLINKED_BUTTON_TEXT;
                            }
                            else
                            {
                                if (haslinkbutton)
                                    row.Cells[_designeraccountlinkcolindex].Value = LINKED_BUTTON_TEXT;

                                //getting complex here so more comment - could be smarter in not having to remove this and then add
                                foreach (AccountInfo acc in prfit.LinkedAccounts)
                                {
                                    // Each restored account is taken out of the pool by its
                                    // AccountNumberCompanyCode, so other rows and the dialog no
                                    // longer offer it; accounts not found in the pool are skipped.
                                    AccountInfo accremove = null;
                                    foreach (AccountInfo accunlinked in _unlinkedaccountslist)
                                    {
                                        if (accunlinked.AccountNumberCompanyCode == acc.AccountNumberCompanyCode)
                                        {
                                            accremove = accunlinked;
                                            break;
                                        }
                                    }
                                    if (accremove != null)
                                        _unlinkedaccountslist.Remove(accremove);
                                }
                            }
                        }
                    }
                }
            }
        }
    }
}
