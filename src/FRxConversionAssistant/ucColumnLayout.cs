/*
 * Shows a report column layout in two linked grids, one for column-heading text and one listing
 * each column setting, with one grid column per layout detail, and lets the user map each GL or
 * CALC detail to a designer column or a calculation. SetColumnLayout clears old mappings and
 * rebuilds both grids, while SetGenieColumns and SetAssistantSettings supply data that loading,
 * clicks and reloads read later. Each mapping is written to a button cell and to the
 * RawColumnDetail in that grid column's Tag. The Get methods turn those fields into export lists,
 * and both grids mirror widths and scrolling.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using Sage.FRxDataObjects;
using Sage.FRxConversionAssistant.SupportingObjects;

using Evdavia.XLBI;

namespace FRxConversionAssistant
{
    public class ucColumnLayout : System.Windows.Forms.UserControl
    {
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Detail grid: grid column 0 holds the row titles, and grid column k (k ≥ 1) holds the
        /// k-th RawColumnDetail, which is also stored in that column's Tag.
        /// </summary>
        private DataGridView dgvwColumnLayout;
        private DataGridViewTextBoxColumn Column1;
        private DataGridViewTextBoxColumn Column2;
        private DataGridViewTextBoxColumn Column3;
        private DataGridViewTextBoxColumn Column4;
        /// <summary>
        /// Header grid: row 0 is the designer column heading and rows 1 to 20 hold heading text by
        /// FRx row number. Its columns line up one for one with the detail grid's columns, so
        /// widths and scrolling can be mirrored by index.
        /// </summary>
        private DataGridView dgvwHeader;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn1;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn2;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn3;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn4;

        /// <summary>
        /// Caption of an unmapped designer-column button; it is written back whenever that cell is
        /// reset.
        /// </summary>
        private const string INITIAL_GENIE_COLUMNPICKER_BUTTON_TEXT = "[Choose Column]";
        private const string INITIAL_GENIE_CALCULATOR_BUTTON_TEXT = "[Enter Formula]";

        /// <summary>
        /// Set by SetColumnLayout and read by most public methods, so SetColumnLayout has to run
        /// before them.
        /// </summary>
        private RawColumnLayout _columnLayout;
        /// <summary>
        /// Passed to the picker and calculator dialogs on each click. Reapplying a saved layout
        /// does not use it; that path uses the settings' MeasureColumns instead.
        /// </summary>
        private ConversionAssistantGenieColumn[] _genieColumns;
        private ConversionAssistantSettings _settings;

        /// <summary>
        /// Row references kept by AddRow so AddDetailColumn and the mapping methods can write a
        /// cell by grid column index without searching for the row. They are replaced each time the
        /// grids are rebuilt; _colheadingrow belongs to the header grid and the rest to the detail
        /// grid.
        /// </summary>
        private DataGridViewRow _colheadingrow;
        private DataGridViewRow _typerow;
        private DataGridViewRow _bookcoderow;
        private DataGridViewRow _fiscalyearrow;
        private DataGridViewRow _periodcoderow;
        private DataGridViewRow _currentperytdrow;
        private DataGridViewRow _calcformularow;
        private DataGridViewRow _designercolumnrow;
        private DataGridViewRow _designercalculationrow;
        private DataGridViewRow _colwidthrow;
        private DataGridViewRow _extraspacesrow;
        private DataGridViewRow _formatmaskrow;
        private DataGridViewRow _printcontrolrow;
        private DataGridViewRow _colrestrictionsrow;
        private DataGridViewRow _reportingunitrow;
        private DataGridViewRow _currencycoderow;
        private DataGridViewRow _currencydisplayrow;
        private DataGridViewRow _currencyraterow;
        private DataGridViewRow _accountfilterrow;
        private DataGridViewRow _startdaterow;
        private DataGridViewRow _enddaterow;
        private DataGridViewRow _justificationrow;
        private DataGridViewRow _olapdescrow;
        private DataGridViewRow _converterwarningrow;

        /// <summary>
        /// Disposes the designer-created components before the base control cleans up its child
        /// controls.
        /// </summary>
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
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle10 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle8 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle9 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle11 = new System.Windows.Forms.DataGridViewCellStyle();
            this.dgvwColumnLayout = new System.Windows.Forms.DataGridView();
            this.Column1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column2 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column3 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column4 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dgvwHeader = new System.Windows.Forms.DataGridView();
            this.dataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dataGridViewTextBoxColumn2 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dataGridViewTextBoxColumn3 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dataGridViewTextBoxColumn4 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(this.dgvwColumnLayout)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvwHeader)).BeginInit();
            this.SuspendLayout();
            // 
            // dgvwColumnLayout
            // 
            this.dgvwColumnLayout.AllowUserToAddRows = false;
            this.dgvwColumnLayout.AllowUserToDeleteRows = false;
            this.dgvwColumnLayout.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvwColumnLayout.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvwColumnLayout.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Column1,
            this.Column2,
            this.Column3,
            this.Column4});
            this.dgvwColumnLayout.Location = new System.Drawing.Point(0, 113);
            this.dgvwColumnLayout.Name = "dgvwColumnLayout";
            this.dgvwColumnLayout.Size = new System.Drawing.Size(844, 265);
            this.dgvwColumnLayout.TabIndex = 1;
            // 
            // Column1
            // 
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Column1.DefaultCellStyle = dataGridViewCellStyle4;
            this.Column1.HeaderText = "A";
            this.Column1.Name = "Column1";
            // 
            // Column2
            // 
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Column2.DefaultCellStyle = dataGridViewCellStyle5;
            this.Column2.HeaderText = "B";
            this.Column2.Name = "Column2";
            // 
            // Column3
            // 
            dataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Column3.DefaultCellStyle = dataGridViewCellStyle6;
            this.Column3.HeaderText = "C";
            this.Column3.Name = "Column3";
            // 
            // Column4
            // 
            dataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.Column4.DefaultCellStyle = dataGridViewCellStyle10;
            this.Column4.HeaderText = "D";
            this.Column4.Name = "Column4";
            // 
            // dgvwHeader
            // 
            this.dgvwHeader.AllowUserToAddRows = false;
            this.dgvwHeader.AllowUserToDeleteRows = false;
            this.dgvwHeader.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvwHeader.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvwHeader.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.dataGridViewTextBoxColumn1,
            this.dataGridViewTextBoxColumn2,
            this.dataGridViewTextBoxColumn3,
            this.dataGridViewTextBoxColumn4});
            this.dgvwHeader.Location = new System.Drawing.Point(0, 3);
            this.dgvwHeader.MultiSelect = false;
            this.dgvwHeader.Name = "dgvwHeader";
            this.dgvwHeader.Size = new System.Drawing.Size(844, 127);
            this.dgvwHeader.TabIndex = 2;
            // 
            // dataGridViewTextBoxColumn1
            // 
            dataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.dataGridViewTextBoxColumn1.DefaultCellStyle = dataGridViewCellStyle7;
            this.dataGridViewTextBoxColumn1.HeaderText = "A";
            this.dataGridViewTextBoxColumn1.Name = "dataGridViewTextBoxColumn1";
            // 
            // dataGridViewTextBoxColumn2
            // 
            dataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.dataGridViewTextBoxColumn2.DefaultCellStyle = dataGridViewCellStyle8;
            this.dataGridViewTextBoxColumn2.HeaderText = "B";
            this.dataGridViewTextBoxColumn2.Name = "dataGridViewTextBoxColumn2";
            // 
            // dataGridViewTextBoxColumn3
            // 
            dataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.dataGridViewTextBoxColumn3.DefaultCellStyle = dataGridViewCellStyle9;
            this.dataGridViewTextBoxColumn3.HeaderText = "C";
            this.dataGridViewTextBoxColumn3.Name = "dataGridViewTextBoxColumn3";
            // 
            // dataGridViewTextBoxColumn4
            // 
            dataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.dataGridViewTextBoxColumn4.DefaultCellStyle = dataGridViewCellStyle11;
            this.dataGridViewTextBoxColumn4.HeaderText = "D";
            this.dataGridViewTextBoxColumn4.Name = "dataGridViewTextBoxColumn4";
            // 
            // ucColumnLayout
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.dgvwColumnLayout);
            this.Controls.Add(this.dgvwHeader);
            this.Name = "ucColumnLayout";
            this.Size = new System.Drawing.Size(845, 376);
            ((System.ComponentModel.ISupportInitialize)(this.dgvwColumnLayout)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvwHeader)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion
        /// <summary>
        /// Handlers are attached once here. Later, SetColumnLayout rebuilds only the grids' rows
        /// and columns, so these handlers stay in place across every reload.
        /// </summary>
        public ucColumnLayout()
        {
            // This call is required by the Windows Form Designer.
            InitializeComponent();
            dgvwColumnLayout.CellClick += new DataGridViewCellEventHandler(dgvwColumnLayout_CellClick);
            dgvwColumnLayout.KeyDown += new KeyEventHandler(dgvwColumnLayout_KeyDown);
            dgvwColumnLayout.CellMouseClick += new DataGridViewCellMouseEventHandler(dgvwColumnLayout_CellMouseClick);
            modHelper.ShowCellToolTips(dgvwColumnLayout);
            dgvwColumnLayout.Scroll += new ScrollEventHandler(dgvwColumnLayout_Scroll);
            dgvwHeader.Scroll += new ScrollEventHandler(dgvwHeader_Scroll);
            // Width and scroll handlers are registered on both grids, so a change made in either
            // one is copied to the other by column index.
            dgvwColumnLayout.ColumnWidthChanged += new DataGridViewColumnEventHandler(dgvwColumnLayout_ColumnWidthChanged);
            dgvwHeader.ColumnWidthChanged += new DataGridViewColumnEventHandler(dgvwHeader_ColumnWidthChanged);
        }

        /// <summary>
        /// Returns true once any detail has a non-empty GenieColumn. Both SetGenieColumn and
        /// SetGenieCalculation set that field, so a detail mapped only to a calculation counts too.
        /// With no details it returns false.
        /// </summary>
        public bool HasColumns()
        {
            foreach (RawColumnDetail rcd in _columnLayout.COLUMNS)
            {
                if (!String.IsNullOrEmpty(rcd.GenieColumn))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Rebuilds both grids from the stored layout. Because this goes through SetColumnLayout,
        /// it also clears every detail's mapping fields.
        /// </summary>
        private void ReloadColumnLayout()
        {
            SetColumnLayout(_columnLayout);
        }

        /// <summary>
        /// Right-clicking selects only the clicked cell. This matters because
        /// ClearSelectedFormulaOrColumn acts on SelectedCells[0], so it then works on the cell
        /// under the pointer rather than on an earlier selection.
        /// </summary>
        private void dgvwColumnLayout_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            try
            {
                if (e.Button == MouseButtons.Right)
                {
                    dgvwColumnLayout.ClearSelection();

                    // Clicks on column or row headers have negative indices; the selection is
                    // still cleared, but no menu opens.
                    if (e.RowIndex < 0 || e.ColumnIndex < 0)
                    {
                        return;
                    }
                    dgvwColumnLayout.Rows[e.RowIndex].Cells[e.ColumnIndex].Selected = true;

                    if (dgvwColumnLayout.SelectedCells.Count > 0 && dgvwColumnLayout.SelectedCells[0] is DataGridViewButtonCell)
                    {
                        DataGridViewButtonCell cell = dgvwColumnLayout.SelectedCells[0] as DataGridViewButtonCell;
                        // The Clear menu appears only over the two mapping rows, which are the
                        // only rows given button cells.
                        if ((cell.OwningRow == _designercolumnrow) || (cell.OwningRow == _designercalculationrow))
                        {
                            // do the right mouse click menu
                            ContextMenu cm = new ContextMenu();
                            cm.MenuItems.Add(new MenuItem("Clear"));
                            cm.MenuItems[0].Click += new EventHandler(popmenu_Click);
                            // Cursor.Position is in screen coordinates, so it is converted to grid
                            // coordinates to place the menu.
                            cm.Show(dgvwColumnLayout, dgvwColumnLayout.PointToClient(Cursor.Position));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure while building or showing the menu is reported to the user instead
                // of escaping the event handler.
                MessageBox.Show(ex.Message, "FRx Conversion Assistant Utility");
            }

        }

        /// <summary>
        /// Menu item handler; it relies on the right-click having left the clicked cell as the only
        /// selection.
        /// </summary>
        void popmenu_Click(object sender, EventArgs e)
        {
            ClearSelectedFormulaOrColumn();
        }

        /// <summary>
        /// Backspace and Delete unmap the selected designer cell the same way the Clear menu does;
        /// on other cells nothing happens.
        /// </summary>
        void dgvwColumnLayout_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Back || e.KeyCode == Keys.Delete)
            {
                ClearSelectedFormulaOrColumn();
            }
        }

        /// <summary>
        /// Resets the selected mapping button to its default caption and empties GenieColumn,
        /// GenieCalculation and GenieColumnOrCalcColumnID on the detail in the column Tag. Only the
        /// first selected cell is checked, and nothing happens unless it is a button cell. The
        /// paired cell in the other mapping row is not touched, because setting either mapping has
        /// already reset it to its default.
        /// </summary>
        private void ClearSelectedFormulaOrColumn()
        {
            if (dgvwColumnLayout.SelectedCells.Count > 0 && dgvwColumnLayout.SelectedCells[0] is DataGridViewButtonCell)
            {
                DataGridViewButtonCell cell = dgvwColumnLayout.SelectedCells[0] as DataGridViewButtonCell;
                RawColumnDetail rcd = cell.OwningColumn.Tag as RawColumnDetail;
                if (cell.OwningRow == _designercolumnrow)
                {
                    // A null Tag here means no picker column is chosen.
                    cell.Tag = null;
                    cell.Value = INITIAL_GENIE_COLUMNPICKER_BUTTON_TEXT;
                    rcd.GenieColumn = "";
                    rcd.GenieCalculation = "";
                    rcd.GenieColumnOrCalcColumnID = "";
                }
                if (cell.OwningRow == _designercalculationrow)
                {
                    cell.Value = INITIAL_GENIE_CALCULATOR_BUTTON_TEXT;
                    // The calculation Tag holds the calculator's text. An empty string makes the
                    // calculator open blank next time, which is the same result a null Tag would
                    // give.
                    cell.Tag = "";
                    rcd.GenieColumn = "";
                    rcd.GenieCalculation = "";
                    rcd.GenieColumnOrCalcColumnID = "";
                }
            }
        }

        /// <summary>
        /// Copies a width change from the header grid to the detail column at the same index. The
        /// count check skips indices the other grid does not have, since the two grids are rebuilt
        /// one after the other.
        /// </summary>
        void dgvwHeader_ColumnWidthChanged(object sender, DataGridViewColumnEventArgs e)
        {
            if (dgvwColumnLayout.Columns.Count > e.Column.Index)
                dgvwColumnLayout.Columns[e.Column.Index].Width = e.Column.Width;
        }

        /// <summary>
        /// Same as dgvwHeader_ColumnWidthChanged in the other direction, so resizing either grid
        /// keeps the columns aligned.
        /// </summary>
        void dgvwColumnLayout_ColumnWidthChanged(object sender, DataGridViewColumnEventArgs e)
        {
            if (dgvwHeader.Columns.Count > e.Column.Index)
                dgvwHeader.Columns[e.Column.Index].Width = e.Column.Width;
        }

        /// <summary>
        /// Copies the header grid's horizontal position to the detail grid: first the first
        /// displayed column, then the pixel offset. The index checks skip the copy when either grid
        /// has no scrolling column to show and reports a negative index.
        /// </summary>
        void dgvwHeader_Scroll(object sender, ScrollEventArgs e)
        {
            if (dgvwHeader.FirstDisplayedScrollingColumnIndex >= 0 &&
                dgvwColumnLayout.FirstDisplayedScrollingColumnIndex >= 0)
                dgvwColumnLayout.FirstDisplayedScrollingColumnIndex = dgvwHeader.FirstDisplayedScrollingColumnIndex;
            if (dgvwHeader.HorizontalScrollingOffset >= 0)
                dgvwColumnLayout.HorizontalScrollingOffset = dgvwHeader.HorizontalScrollingOffset;
        }

        /// <summary>
        /// Mirror of dgvwHeader_Scroll, so scrolling either grid keeps the columns lined up.
        /// </summary>
        void dgvwColumnLayout_Scroll(object sender, ScrollEventArgs e)
        {
            if (dgvwColumnLayout.FirstDisplayedScrollingColumnIndex >= 0 &&
                dgvwHeader.FirstDisplayedScrollingColumnIndex >= 0)
                dgvwHeader.FirstDisplayedScrollingColumnIndex = dgvwColumnLayout.FirstDisplayedScrollingColumnIndex;
            if (dgvwColumnLayout.HorizontalScrollingOffset >= 0)
                dgvwHeader.HorizontalScrollingOffset = dgvwColumnLayout.HorizontalScrollingOffset;
        }

        /// <summary>
        /// Rows or columns that don't parse, or that fall outside the grid, are skipped rather than
        /// failing the load. A header with row number n is written to grid row n, which is titled
        /// n. Column number c goes to grid column c, because grid column 0 is the title column.
        /// </summary>
        private void LoadHeaders()
        {
            int rownumparsed = 0;
            int colnumparsed = 0;
            // its assumed the headers are in the correct order
            foreach (RawColumnHeader cd in _columnLayout.COLUMNHEADERS)
            {
                // Row 0 is the designer heading row, so a header with Row_Number "0" would land
                // there. AddDetailColumn later overwrites that row for every detail column.
                if (int.TryParse(cd.Row_Number, out rownumparsed) && int.TryParse(cd.Column_Number, out colnumparsed) &&
                rownumparsed < dgvwHeader.Rows.Count && colnumparsed < dgvwHeader.Columns.Count)
                    dgvwHeader.Rows[rownumparsed].Cells[colnumparsed].Value = cd.Description == null ? "" : cd.Description;
            }
        }

        /// <summary>
        /// Maps a detail to a picked measure column. The button shows the column's AssistantName
        /// and its Tag keeps the picked object. The detail's GenieColumn and
        /// GenieColumnOrCalcColumnID both become GenieColumnID, and GenieCalculation is emptied,
        /// dropping any calculation. It expects the column Tag to be a RawColumnDetail and its
        /// designer-column cell to be a button cell; AddDetailColumn sets these up only for GL and
        /// CALC details.
        /// </summary>
        private void SetGenieColumn(DataGridViewColumn gridcolumn, ConversionAssistantGenieColumn convcolumn)
        {
            RawColumnDetail rcd = gridcolumn.Tag as RawColumnDetail;
            DataGridViewButtonCell cell = _designercolumnrow.Cells[gridcolumn.Index] as DataGridViewButtonCell;
            cell.Tag = convcolumn;
            cell.Value = convcolumn.AssistantName;
            rcd.GenieColumn = convcolumn.GenieColumnID;
            rcd.GenieCalculation = "";
            rcd.GenieColumnOrCalcColumnID = rcd.GenieColumn;
            // reset calculation back to default - these 2 cells are linked
            DataGridViewButtonCell cell2 = _designercalculationrow.Cells[gridcolumn.Index] as DataGridViewButtonCell;
            cell2.Value = INITIAL_GENIE_CALCULATOR_BUTTON_TEXT;
            cell2.Tag = "";
        }

        /// <summary>
        /// Maps a detail column to a formula. guicalculation is the text shown and edited in the
        /// calculator, and geniecalculation is what gets exported. GenieColumn becomes the
        /// spreadsheet-style title of the old column number, for example 28 gives "AB". The ID is
        /// built from the detail's position plus 1000, so the first detail gives "ONEZEROZEROZERO".
        /// Column_Number must parse as an integer, or this throws.
        /// </summary>
        private void SetGenieCalculation(DataGridViewColumn gridcolumn, string guicalculation, string geniecalculation)
        {
            RawColumnDetail rcd = gridcolumn.Tag as RawColumnDetail;
            DataGridViewButtonCell cell = _designercalculationrow.Cells[gridcolumn.Index] as DataGridViewButtonCell;
            cell.Value = guicalculation;
            cell.Tag = guicalculation;
            rcd.GenieColumn = GetColumnTitleFromColumnNumber(int.Parse(rcd.Column_Number));
            rcd.GenieCalculation = geniecalculation;
            // IndexOf gives the detail's position in the layout list, so the ID follows list
            // order. Here GenieColumn becomes the original column's letter title rather than a
            // measure column ID, and GetGenieCalculatedColumns exports it as the Description.
            rcd.GenieColumnOrCalcColumnID = GetNumberAsString(_columnLayout.COLUMNS.IndexOf(rcd) + 1000);
            // reset column name back to default - these 2 cells are linked
            DataGridViewButtonCell cell2 = _designercolumnrow.Cells[gridcolumn.Index] as DataGridViewButtonCell;
            // Only the caption of the column picker cell is reset; its Tag is left as it was.
            cell2.Value = INITIAL_GENIE_COLUMNPICKER_BUTTON_TEXT;
        }

        /// <summary>
        /// Left-clicking a mapping button opens a modal dialog. The result is applied only on OK,
        /// and the dialog is disposed either way, since a form shown with ShowDialog is not
        /// disposed when it closes. The dialogs get the list from SetGenieColumns, so that must be
        /// set before the first click.
        /// </summary>
        private void dgvwColumnLayout_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            DataGridView thisgrid = sender as DataGridView;
            if (e.RowIndex >= 0 && e.ColumnIndex >= 0 && thisgrid[e.ColumnIndex, e.RowIndex] is DataGridViewButtonCell)
            {
                // The column index is captured before the dialog runs and is used to find the grid
                // column again on OK.
                int selectedindex = e.ColumnIndex;
                DataGridViewButtonCell cell = thisgrid[e.ColumnIndex, e.RowIndex] as DataGridViewButtonCell;
                RawColumnDetail rcd = cell.OwningColumn.Tag as RawColumnDetail;
                if (cell.OwningRow == _designercolumnrow)
                {
                    // show popup form
                    frmGenieColumnPicker genieColumnPicker = new frmGenieColumnPicker();
                    genieColumnPicker.SetColumns(_genieColumns);
                    genieColumnPicker.ShowDialog();
                    if (genieColumnPicker.DialogResult == DialogResult.OK)
                    {
                        SetGenieColumn(thisgrid.Columns[selectedindex], genieColumnPicker.SelectedColumn);
                    }
                    genieColumnPicker.Dispose();
                }
                if (cell.OwningRow == _designercalculationrow)
                {
                    // show popup form
                    frmGenieCalculator genieCalculator = new frmGenieCalculator();
                    genieCalculator.SetColumns(_genieColumns);
                    // The calculator starts from the text kept in the cell Tag, so reopening it
                    // lets the user edit the existing formula; a null Tag is passed as empty.
                    genieCalculator.SetCalculation(cell.Tag == null ? "" : cell.Tag.ToString());
                    genieCalculator.ShowDialog();
                    if (genieCalculator.DialogResult == DialogResult.OK)
                    {
                        SetGenieCalculation(thisgrid.Columns[selectedindex], genieCalculator.Calculation, genieCalculator.GenieCalculation);
                    }
                    genieCalculator.Dispose();
                }
            }
        }

        /// <summary>
        /// Converts a 1-based column number to a spreadsheet-style title. One pass splits the
        /// number by 26 into quotient q and remainder r. The quotient gives the leading letters,
        /// using recursion when q is above 26, and r adds the last letter. When r is 0 the title
        /// ends in Z and the leading part comes from q - 1. For example, 1 gives "A", 26 gives "Z",
        /// 28 gives "AB", 52 gives "AZ" and 702 gives "ZZ". Zero or negative input gives an empty
        /// string.
        /// </summary>
        private string GetColumnTitleFromColumnNumber(int columnNumber)
        {
            // Numbers above 16384 throw instead of producing a title.
            if (columnNumber > 16384)
            {
                throw new Exception("Can't handle this many columns : " + (columnNumber));
            }
            string columnTitle = "";
            // here we calculate column name like A, AB or AAA
            // 3 iteration is to show that this calculation can occur for any digit according to column number
            int rem = columnNumber;
            int dividerememainder = 0;
            while (rem != 0)
            {
                // Exactly 26 is handled before the division. Otherwise 26 / 26 would give quotient
                // 1 and remainder 0, and the remainder-0 path would produce the character before A
                // followed by Z.
                if (rem == 26)
                {
                    if (columnNumber == 26)
                    {
                        columnTitle += "Z";
                        break;
                    }
                    columnTitle += "A";
                    break;
                }
                dividerememainder = rem % 26;
                long rem2 = 0;
                // rem now holds the quotient. rem2 receives the remainder, which dividerememainder
                // already holds.
                rem = (int)Math.DivRem(rem, 26, out rem2);
                if (rem > 0)
                {
                    if (rem > 26)
                    {
                        if (dividerememainder == 0)
                        {
                            // A remainder of 0 means the last letter is Z, and one is borrowed
                            // from the quotient. For example, 702 = 27 * 26 recurses on 26 to get
                            // "Z", then appends "Z", giving "ZZ".
                            columnTitle = columnTitle + GetColumnTitleFromColumnNumber(rem - 1) + "Z";
                        }
                        else
                        {
                            // A quotient above 26 with a nonzero remainder takes its title from
                            // recursion, appends the remainder letter and ends the loop. For
                            // example, 703 = 27 * 26 + 1 gives "AA" + "A" = "AAA".
                            columnTitle += GetColumnTitleFromColumnNumber(rem);
                            columnTitle += Convert.ToChar(Convert.ToInt32("A"[0]) + dividerememainder - 1).ToString();
                            rem = 0;
                            break;
                        }
                    }
                    else
                    {
                        if (dividerememainder == 0)
                        { 
                              // With a quotient of at most 26 and remainder 0, the leading letter
                              // is the (q-1)-th letter followed by Z. For example, 52 = 2 * 26
                              // gives "A" + "Z".
                              columnTitle = columnTitle + System.Convert.ToChar(System.Convert.ToInt32("A"[0]) + rem - 2).ToString() + "Z"; 
                        }
                        else
                        {
                             // For example, 28 = 1 * 26 + 2 gives "A" here and "B" just below.
                             columnTitle += Convert.ToChar(Convert.ToInt32("A"[0]) + rem - 1).ToString();
                        }
                    }
                }
                if (dividerememainder > 0)
                {
                    columnTitle += Convert.ToChar(Convert.ToInt32("A"[0]) + dividerememainder - 1).ToString();
                }
                // dividerememainder comes from % 26, so it is below 26; rem is therefore set to 0,
                // ending the loop after this pass.
                if (dividerememainder > 26)
                {
                    rem = dividerememainder % 26;
                }
                else
                {
                    rem = 0;
                }
            }
            return columnTitle;
        }

        private void AddRow(DataGridView dgvw, string rowTitle, ref DataGridViewRow rowvariabletoset)
        {
            AddRow(dgvw, rowTitle, ref rowvariabletoset, false);
        }

        /// <summary>
        /// Builds a row whose first cell holds rowTitle with the column-header background, adds it
        /// to dgvw, and hands the live row back through the ref parameter so a field can keep it.
        /// Only the title cell is created here; the grid supplies cells for the columns added
        /// later. When editable is false, the whole row is read-only, title included.
        /// </summary>
        private void AddRow(DataGridView dgvw, string rowTitle, ref DataGridViewRow rowvariabletoset, bool editable)
        {
            DataGridViewRow row = new DataGridViewRow();
            DataGridViewTextBoxCell textcell = new DataGridViewTextBoxCell();
            textcell.Style.BackColor = dgvw.ColumnHeadersDefaultCellStyle.BackColor;
            textcell.Value = rowTitle;
            row.Cells.Add(textcell);
            dgvw.Rows.Add(row);
            row.ReadOnly = !editable;
            rowvariabletoset = row;
        }

        /// <summary>
        /// Adds one grid column for a detail and fills every detail-grid row for it, plus that
        /// column's cell in the header grid's designer heading row. The header text comes from the
        /// detail's own Column_Number, which must parse as an integer, whereas the header grid
        /// titles its columns by position. Settings that the export ignores are collected as
        /// warnings and shown as a tooltip on an icon in the first row.
        /// </summary>
        private void AddDetailColumn(RawColumnDetail column)
        {
            DataGridViewColumn gridcolumn = new DataGridViewColumn();
            gridcolumn.CellTemplate = new DataGridViewTextBoxCell();
            gridcolumn.HeaderText = GetColumnTitleFromColumnNumber(int.Parse(column.Column_Number));
            gridcolumn.Width = 100;
            gridcolumn.Tag = column;
            dgvwColumnLayout.Columns.Add(gridcolumn);
            // The new column's index. Since the title column is at 0, the n-th detail gets index
            // n, which is also its index in the header grid.
            int thiscolindex = dgvwColumnLayout.Columns.Count - 1;
            string warnings = "";

            string dchdesc = "";
            string dch1desc = "";
            string dch2desc = "";
            string dch3desc = "";
            string dch4desc = "";
            // row number is ONE BASED
            foreach (RawColumnHeader ch in _columnLayout.COLUMNHEADERS)
            {
                // Heading text is matched to this detail by grid position, not by the detail's
                // Column_Number.
                if (ch.Column_Number == thiscolindex.ToString())
                {
                    // FRx uses ONE-based numbers in column header design
                    if (ch.Row_Number == "1")
                        dch1desc = ch.Description;
                    if (ch.Row_Number == "2")
                        dch2desc = ch.Description;
                    if (ch.Row_Number == "3")
                        dch3desc = ch.Description;
                    if (ch.Row_Number == "4")
                        dch4desc = ch.Description;
                }
            }
            // Rows 3 and 4 take precedence: if either has text, the heading is row 3 and row 4
            // joined by a space; otherwise it is rows 1 and 2. For example, row 1 "Current" and
            // row 2 "Month" with rows 3 and 4 empty gives "Current Month", while only row 4 "YTD"
            // gives " YTD".
            if (!string.IsNullOrEmpty(dch3desc) || !string.IsNullOrEmpty(dch4desc))
            {
                dchdesc = dch3desc + " " + dch4desc;
            }
            else
            {
                dchdesc = dch1desc + " " + dch2desc;
            }
            // Writes into the header grid's green heading row, overwriting whatever LoadHeaders
            // put in row 0.
            _colheadingrow.Cells[thiscolindex].Value = dchdesc;
            _typerow.Cells[thiscolindex].Value = column.col_type;
            _bookcoderow.Cells[thiscolindex].Value = column.book_code;
            _fiscalyearrow.Cells[thiscolindex].Value = column.Year_Code;
            _periodcoderow.Cells[thiscolindex].Value = column.Period_Code;
            _currentperytdrow.Cells[thiscolindex].Value = column.bucket_code;
            _calcformularow.Cells[thiscolindex].Value = column.Formula;
            _designercolumnrow.Cells[thiscolindex].Value = "";
            _designercalculationrow.Cells[thiscolindex].Value = "";
            // A stored "0" width, spacing or justification is shown as blank.
            _colwidthrow.Cells[thiscolindex].Value = column.Column_Width == "0" ? "" : column.Column_Width;
            _extraspacesrow.Cells[thiscolindex].Value = column.Extra_Spaces_Before == "0" ? "" : column.Extra_Spaces_Before;
            _formatmaskrow.Cells[thiscolindex].Value = column.Format_Mask;
            _printcontrolrow.Cells[thiscolindex].Value = column.Print_Control;
            // Non-printing columns show NP in place of their print control value.
            if (column.Non_Printing == "True")
                _printcontrolrow.Cells[thiscolindex].Value = "NP";
            _colrestrictionsrow.Cells[thiscolindex].Value = column.Column_Restrictions;
            // Any book code other than ACTUAL, compared case-insensitively, triggers a warning
            // that includes the product name from settings. SetAssistantSettings must therefore be
            // called before the layout is loaded.
            if (!string.IsNullOrEmpty(column.book_code) && column.book_code.ToUpper() != "ACTUAL")
            {
                warnings += "\r\nSpecific budget book codes are ignored as a budget code is selected as a report parameter " + 
                    "within " + _settings.SageIntelligenceProductName + " at run-time.";
            }
            if (!string.IsNullOrEmpty(column.Column_Restrictions) && column.Column_Restrictions.Trim() != "")
            {
                warnings += "\r\nColumn restrictions not supported in Report Designer columns and will be ignored";
            }
            _reportingunitrow.Cells[thiscolindex].Value = column.Reporting_Unit;
            if (!string.IsNullOrEmpty(column.Reporting_Unit) && column.Reporting_Unit.Trim() != "")
            {
                warnings += "\r\nReporting unit not supported in Report Designer columns and will be ignored";
            }
            _currencycoderow.Cells[thiscolindex].Value = column.fasb52_curr_code;
            _currencydisplayrow.Cells[thiscolindex].Value = "";
            _currencyraterow.Cells[thiscolindex].Value = column.fasb52_rate_type;
            _accountfilterrow.Cells[thiscolindex].Value = column.Account_Filter;
            if (!string.IsNullOrEmpty(column.Account_Filter) && column.Account_Filter.Trim() != "")
            {
                warnings += "\r\nAccount filter not supported in Report Designer columns and will be ignored";
            }
            _startdaterow.Cells[thiscolindex].Value = column.Start_Date;
            _enddaterow.Cells[thiscolindex].Value = column.End_Date;
            if ((!string.IsNullOrEmpty(column.Start_Date) && column.Start_Date.Trim() != "") ||
                (!string.IsNullOrEmpty(column.End_Date) && column.End_Date.Trim() != ""))
            {
                warnings += "\r\nStart and End date ranges not supported in Report Designer columns and will be ignored";
            }
            _justificationrow.Cells[thiscolindex].Value = column.Justification == "0" ? "" : 
                column.Justification;
            _olapdescrow.Cells[thiscolindex].Value = "";
            // Only GL and CALC details get clickable mapping buttons, and both start with their
            // default captions. All other types keep read-only text cells, so clicks and Delete on
            // them do nothing.
            if (column.col_type == "GL" || column.col_type == "CALC")
            {
                modHelper.SetCell(_designercolumnrow, thiscolindex, new DataGridViewButtonCell());
                _designercolumnrow.Cells[thiscolindex].Value = INITIAL_GENIE_COLUMNPICKER_BUTTON_TEXT;
                DataGridViewButtonCell dgbc = _designercolumnrow.Cells[thiscolindex] as DataGridViewButtonCell;
                dgbc.FlatStyle = FlatStyle.Flat;
                modHelper.SetCell(_designercalculationrow, thiscolindex, new DataGridViewButtonCell());
                _designercalculationrow.Cells[thiscolindex].Value = INITIAL_GENIE_CALCULATOR_BUTTON_TEXT;
                DataGridViewButtonCell dgbc2 = _designercalculationrow.Cells[thiscolindex] as DataGridViewButtonCell;
                dgbc2.FlatStyle = FlatStyle.Flat;
            }
            else
            {
                _designercolumnrow.Cells[thiscolindex].ReadOnly = true;
                _designercalculationrow.Cells[thiscolindex].ReadOnly = true;
            }
            // Empty, FILL, ACCT and DESC types pass silently, like GL and CALC; any other type
            // gets a warning. This comparison is case-sensitive.
            if (column.col_type != "GL" && column.col_type != "" && column.col_type != "CALC" &&
                column.col_type != "FILL" && column.col_type != "ACCT" && column.col_type != "DESC")
            {
                warnings += "\r\nColumn Type: " + column.col_type + " is not supported in Report Designer columns and will be ignored";
            }
            // Each warning was prefixed with a line break, so the first one is trimmed and the
            // rest stay on separate tooltip lines.
            if (warnings != "")
            {
                DataGridViewImageCell imgcell = new DataGridViewImageCell();
                System.Drawing.Icon warningIcon = FRxConversionAssistant.Properties.Resources.warningicon1;
                imgcell.Value = warningIcon.ToBitmap();
                imgcell.ImageLayout = DataGridViewImageCellLayout.Zoom;
                if (warnings.StartsWith("\r\n"))
                    warnings = warnings.Substring(2);
                imgcell.ToolTipText = warnings;
                modHelper.SetCell(_converterwarningrow, thiscolindex, imgcell);
            }
        }

        /// <summary>
        /// Rebuilds both grids from scratch. Rows are created before the detail columns because
        /// AddDetailColumn writes through the row fields, and LoadHeaders runs once the header grid
        /// has all its columns. Header columns are counted from the _columnLayout field while
        /// details come from the parameter, so both must be the same layout, which SetColumnLayout
        /// ensures.
        /// </summary>
        private void LoadColumnLayout(RawColumnLayout columnLayout)
        {
            // setup header columns
            dgvwHeader.Columns.Clear();
            DataGridViewColumn gridcolumn = new DataGridViewColumn();
            gridcolumn.HeaderText = "Column Headers";
            gridcolumn.HeaderCell.Style.Font = new System.Drawing.Font(dgvwHeader.DefaultCellStyle.Font,
                FontStyle.Bold);
            gridcolumn.Frozen = true;
            gridcolumn.Resizable = DataGridViewTriState.False;
            gridcolumn.CellTemplate = new DataGridViewTextBoxCell();
            gridcolumn.Width = 150;
            dgvwHeader.Columns.Add(gridcolumn);
            //
            dgvwHeader.Rows.Clear();
            AddRow(dgvwHeader, "Designer Column Heading", ref _colheadingrow, true);
            _colheadingrow.Cells[0].Style.Font = new System.Drawing.Font(dgvwColumnLayout.DefaultCellStyle.Font,
                FontStyle.Bold | FontStyle.Italic);
            _colheadingrow.DefaultCellStyle.BackColor = Color.LightGreen;
            _colheadingrow.DefaultCellStyle.Font = new System.Drawing.Font(dgvwColumnLayout.DefaultCellStyle.Font, FontStyle.Italic);
            // Rows titled 1 to 20 sit at grid rows 1 to 20, matching FRx header row numbers
            // directly.
            for (int headerRow = 1; headerRow <= 20; headerRow++)
            {
                DataGridViewRow thisrow = null;
                AddRow(dgvwHeader, headerRow.ToString(), ref thisrow, true);
            }
            //add column for each frx column detail
            for (int i = 1; i <= _columnLayout.COLUMNS.Count; i++)
            {
                DataGridViewColumn dgvwc = new DataGridViewColumn();
                dgvwc.CellTemplate = new DataGridViewTextBoxCell();
                // Header grid columns are titled by position (A, B, ...) and are not tagged with a
                // detail.
                dgvwc.HeaderText = GetColumnTitleFromColumnNumber(i);
                dgvwc.Width = 100;
                dgvwHeader.Columns.Add(dgvwc);
            }
            LoadHeaders();

            // setup column detail
            dgvwColumnLayout.Columns.Clear();
            DataGridViewColumn gridcolumnDet = new DataGridViewColumn();
            gridcolumnDet.HeaderText = "Column Detail";
            gridcolumnDet.HeaderCell.Style.Font = new System.Drawing.Font(dgvwColumnLayout.DefaultCellStyle.Font,
                FontStyle.Bold);
            gridcolumnDet.Frozen = true;
            gridcolumnDet.Resizable = DataGridViewTriState.False;
            gridcolumnDet.CellTemplate = new DataGridViewTextBoxCell();
            gridcolumnDet.Width = 150;
            dgvwColumnLayout.Columns.Add(gridcolumnDet);
            //
            dgvwColumnLayout.Rows.Clear();
            // The warning row is the first detail row; AddDetailColumn puts an icon cell there
            // when a detail has warnings.
            AddRow(dgvwColumnLayout, "Converter Warning", ref _converterwarningrow);
            _converterwarningrow.Cells[0].Style.Font = new System.Drawing.Font(dgvwColumnLayout.DefaultCellStyle.Font, FontStyle.Bold | FontStyle.Italic);
            _converterwarningrow.Cells[0].Style.ForeColor = Color.DarkRed; 
            AddRow(dgvwColumnLayout, "Type (GL, calc, etc)", ref _typerow);
            AddRow(dgvwColumnLayout, "Book Code/Attribute Category", ref _bookcoderow);
            AddRow(dgvwColumnLayout, "Fiscal Year", ref _fiscalyearrow);
            AddRow(dgvwColumnLayout, "Period Code", ref _periodcoderow);
            AddRow(dgvwColumnLayout, "Current Per/YTD", ref _currentperytdrow);
            AddRow(dgvwColumnLayout, "Calc Formula", ref _calcformularow);
            // Only the two designer rows are editable and green; their cells become buttons for GL
            // and CALC details.
            AddRow(dgvwColumnLayout, "      Designer Column", ref _designercolumnrow, true);
            _designercolumnrow.DefaultCellStyle.BackColor = Color.LightGreen;
            _designercolumnrow.Cells[0].Style.Font = new System.Drawing.Font(dgvwColumnLayout.DefaultCellStyle.Font,
                FontStyle.Bold | FontStyle.Italic);
            AddRow(dgvwColumnLayout, "OR Designer Calculation", ref _designercalculationrow, true);
            _designercalculationrow.DefaultCellStyle.BackColor = Color.LightGreen;
            _designercalculationrow.Cells[0].Style.Font = new System.Drawing.Font(dgvwColumnLayout.DefaultCellStyle.Font,
                FontStyle.Bold | FontStyle.Italic);
            AddRow(dgvwColumnLayout, "Column Width", ref _colwidthrow);
            AddRow(dgvwColumnLayout, "Extra Spaces Before Col", ref _extraspacesrow);
            AddRow(dgvwColumnLayout, "Special Format Mask", ref _formatmaskrow);
            AddRow(dgvwColumnLayout, "Print Control", ref _printcontrolrow);
            AddRow(dgvwColumnLayout, "Column Restrictions", ref _colrestrictionsrow);
            AddRow(dgvwColumnLayout, "Reporting Unit", ref _reportingunitrow);
            AddRow(dgvwColumnLayout, "Currency Code", ref _currencycoderow);
            AddRow(dgvwColumnLayout, "Currency Display", ref _currencydisplayrow);
            AddRow(dgvwColumnLayout, "Currency Rate Subtype ID", ref _currencyraterow);
            AddRow(dgvwColumnLayout, "Account Filter", ref _accountfilterrow);
            AddRow(dgvwColumnLayout, "Start Date", ref _startdaterow);
            AddRow(dgvwColumnLayout, "End Date", ref _enddaterow);
            AddRow(dgvwColumnLayout, "Justification", ref _justificationrow);
            AddRow(dgvwColumnLayout, "OLAP Descriptions", ref _olapdescrow);
            foreach (RawColumnDetail column in columnLayout.COLUMNS)
            {
                AddDetailColumn(column);
            }
        }

        /// <summary>
        /// Stores the layout, empties all three mapping fields on every detail, then rebuilds the
        /// grids, so any earlier mappings on these objects are lost. SetAssistantSettings and
        /// SetGenieColumns should be called first, because loading and clicking read them.
        /// </summary>
        public void SetColumnLayout(RawColumnLayout columnLayout)
        {
            _columnLayout = columnLayout;
            foreach (RawColumnDetail rcd in columnLayout.COLUMNS)
            {
                rcd.GenieColumn = "";
                rcd.GenieCalculation = "";
                rcd.GenieColumnOrCalcColumnID = "";
            }
            LoadColumnLayout(columnLayout);
        }

        public void SetGenieColumns(ConversionAssistantGenieColumn[] genieColumns)
        {
            _genieColumns = genieColumns;
        }

        public void SetAssistantSettings(ConversionAssistantSettings settings)
        {
            _settings = settings;
        }

        /// <summary>
        /// Spells each decimal digit as an uppercase English word and joins them; for example, 1003
        /// gives "ONEZEROZEROTHREE". Characters other than digits, such as a minus sign, add
        /// nothing.
        /// </summary>
        private string GetNumberAsString(int number)
        {
            string unformatted = number.ToString();
            string formatted = "";
            foreach (char ch in unformatted)
            {
                switch (ch.ToString())
                {
                    case "0" :
                        formatted += "ZERO";
                        break;
                    case "1" :
                        formatted += "ONE";
                        break;
                    case "2" :
                        formatted += "TWO";
                        break;
                    case "3" :
                        formatted += "THREE";
                        break;
                    case "4" :
                        formatted += "FOUR";
                        break;
                    case "5" :
                        formatted += "FIVE";
                        break;
                    case "6" :
                        formatted += "SIX";
                        break;
                    case "7" :
                        formatted += "SEVEN";
                        break;
                    case "8" :
                        formatted += "EIGHT";
                        break;
                    case "9" :
                        formatted += "NINE";
                        break;
                }
            }
            return formatted;
        }

        /// <summary>
        /// Replaces spaces and each listed punctuation character with an underscore, then adds a
        /// leading underscore if the result starts with a digit. For example, "3 Month (Avg)"
        /// becomes "_3_Month__Avg_". Null or empty input is returned unchanged.
        /// </summary>
        public string StripIllegalChars(string input)
        {
            if (String.IsNullOrEmpty(input))
                return input;
            string retVal = input;
            retVal = retVal.Replace(" ", "_");
            retVal = retVal.Replace("(", "_");
            retVal = retVal.Replace(")", "_");
            retVal = retVal.Replace("{", "_");
            retVal = retVal.Replace("}", "_");
            retVal = retVal.Replace("-", "_");
            retVal = retVal.Replace("<", "_");
            retVal = retVal.Replace(">", "_");
            retVal = retVal.Replace("%", "_");
            retVal = retVal.Replace("`", "_");
            retVal = retVal.Replace("!", "_");
            retVal = retVal.Replace("@", "_");
            retVal = retVal.Replace("$", "_");
            retVal = retVal.Replace("^", "_");
            retVal = retVal.Replace("&", "_");
            retVal = retVal.Replace("+", "_");
            retVal = retVal.Replace("=", "_");
            retVal = retVal.Replace("|", "_");
            retVal = retVal.Replace("'", "_");
            retVal = retVal.Replace("\"", "_");
            retVal = retVal.Replace(",", "_");
            retVal = retVal.Replace(".", "_");
            retVal = retVal.Replace(";", "_");
            retVal = retVal.Replace("/", "_");
            retVal = retVal.Replace("\\", "_");
            retVal = retVal.Replace("*", "_");
            retVal = retVal.Replace(":", "_");
            retVal = retVal.Replace("[", "_");
            retVal = retVal.Replace("]", "_");
            retVal = retVal.Replace("?", "_");
            if (char.IsDigit(retVal[0])) // prefix leading numeric
                return "_" + retVal;
            return retVal;
        }

        /// <summary>
        /// Builds one calculated column for each detail mapped to a calculation; details mapped to
        /// a plain column are skipped. Name is the spelled-number ID from SetGenieCalculation and
        /// Description is the original column letter. Display names fall back to that letter when
        /// the detail's heading is blank.
        /// </summary>
        public List<CalcColumn> GetGenieCalculatedColumns()
        {
            List<CalcColumn> retVal = new List<CalcColumn>();
            foreach (RawColumnDetail rcd in _columnLayout.COLUMNS)
            {
                if (!string.IsNullOrEmpty(rcd.GenieColumnOrCalcColumnID) && !string.IsNullOrEmpty(rcd.GenieCalculation))
                {
                    CalcColumn item1 = new ColumnSet().GetNewCalcColumn();
                    // Column_Number is used as the header grid column index. This reads the
                    // heading AddDetailColumn wrote only when Column_Number equals the detail's
                    // position in the list.
                    string colheadingval = _colheadingrow.Cells[int.Parse(rcd.Column_Number)].Value.ToString();
                    // A whitespace-only heading is treated as blank so the fallbacks below apply.
                    if (colheadingval != null && colheadingval.Trim() == "")
                        colheadingval = "";
                    item1.Name = rcd.GenieColumnOrCalcColumnID;
                    item1.Description = rcd.GenieColumn;
                    if (string.IsNullOrEmpty(rcd.GenieCalculation))
                        item1.Calculation = rcd.GenieColumn;
                    else
                        item1.Calculation = rcd.GenieCalculation;
                    item1.DesignDisplayName = string.IsNullOrEmpty(colheadingval) ? GetColumnTitleFromColumnNumber(int.Parse(rcd.Column_Number)) 
                        : colheadingval;
                    item1.DesignDisplayNameCalc = string.IsNullOrEmpty(colheadingval) ? GetColumnTitleFromColumnNumber(int.Parse(rcd.Column_Number)) 
                        : colheadingval;
                    // Without a heading, the alias is a single quote character.
                    item1.AliasName = string.IsNullOrEmpty(colheadingval) ? "'" : colheadingval;
                    item1.HandleDivByZero = true;
                    // Spaces are removed from the exported formula.
                    if (!string.IsNullOrEmpty(item1.Calculation))
                        item1.Calculation = item1.Calculation.Replace(" ", "");
                    retVal.Add(item1);
                }
            }
            return retVal;
        }

        /// <summary>
        /// Returns two normal columns, account number then account description, taken from
        /// settings; it reads no layout data.
        /// </summary>
        public List<ReportColumn> GetGenieLeftColumns()
        {
            List<ReportColumn> retVal = new List<ReportColumn>();
            ReportColumn col1 = new ReportColumn();
            col1.Name = _settings.AccountNumberColumn.GenieColumnID;
            col1.Type = ReportColumn.ReportColumnType.normal;
            retVal.Add(col1);
            col1 = new ReportColumn();
            col1.Name = _settings.AccountDescriptionColumn.GenieColumnID;
            col1.Type = ReportColumn.ReportColumnType.normal;
            retVal.Add(col1);
            return retVal;
        }

        /// <summary>
        /// Builds the measure column list in layout order. Details before the first GL, CALC, FILL
        /// or empty type are skipped. After that, each empty or FILL detail adds a spacer, and each
        /// mapped GL or CALC detail adds a column named by its ID and shown as GenieColumn. For
        /// example, types ACCT, DESC, GL (mapped), FILL and CALC (unmapped) give the GL column
        /// followed by one spacer.
        /// </summary>
        public List<ReportColumn> GetGenieMeasureColumns()
        {
            List<ReportColumn> retVal = new List<ReportColumn>();
            bool atleastoneGL = false; // if there are no valid columns whatsoever, no sense in adding any columns, not even dev blank
            foreach (RawColumnDetail rcd in _columnLayout.COLUMNS)
            {
                if (rcd.col_type != null)
                {
                    if (rcd.col_type.ToUpper() == "GL" || rcd.col_type.ToUpper() == "CALC" ||
                            rcd.col_type.ToUpper() == "FILL" || rcd.col_type.ToUpper() == "")
                    {
                        atleastoneGL = true;
                    }
                }
                if (atleastoneGL)
                {
                    // This spacer test is case-sensitive, unlike the type check above, so "fill"
                    // sets the flag but adds no spacer.
                    if (rcd.col_type == "" || rcd.col_type == "FILL")
                    {
                        ReportColumn col1 = new ReportColumn();
                        col1.Type = ReportColumn.ReportColumnType.spacer;
                        col1.Name = "";
                        retVal.Add(col1);
                    }
                    if (rcd.col_type != null)
                    {
                        if (rcd.col_type.ToUpper() == "GL" || rcd.col_type.ToUpper() == "CALC")
                        {
                            if (!string.IsNullOrEmpty(rcd.GenieColumn))
                            {
                                ReportColumn col1 = new ReportColumn();
                                col1.Name = rcd.GenieColumnOrCalcColumnID;
                                col1.DisplayName = rcd.GenieColumn;
                                retVal.Add(col1);
                            }
                        }
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Captures the current mappings for saving. It adds one item per GL or CALC detail mapped
        /// to a plain column (column name only) or to a calculation (export text plus the
        /// calculator text from the button cell). Unmapped details, and details before the first
        /// GL, CALC, FILL or empty type, add nothing. Each item carries Column_Number so
        /// LoadProcessedColumnLayout can match it.
        /// </summary>
        public ProcessedColumnLayout GetProcessedColumnLayout()
        {
            bool atleastoneGL = false; // if there are no valid columns whatsoever, no sense in adding any columns
            ProcessedColumnLayout retVal = new ProcessedColumnLayout();
            retVal.ColumnLayoutID = _columnLayout.ID;
            retVal.ColumnLayoutName = _columnLayout.Name;
            foreach (RawColumnDetail rcd in _columnLayout.COLUMNS)
            {
                if (rcd.col_type != null)
                {
                    if (rcd.col_type.ToUpper() == "GL" || rcd.col_type.ToUpper() == "CALC" ||
                            rcd.col_type.ToUpper() == "FILL" || rcd.col_type.ToUpper() == "")
                    {
                        atleastoneGL = true;
                    }
                }
                if (atleastoneGL && rcd.col_type != null)
                {
                    if (rcd.col_type.ToUpper() == "GL" || rcd.col_type.ToUpper() == "CALC")
                    {
                        // SetGenieCalculation also fills GenieColumn, so an empty GenieCalculation
                        // is what marks a plain column mapping.
                        if (!string.IsNullOrEmpty(rcd.GenieColumn) && string.IsNullOrEmpty(rcd.GenieCalculation))
                        {
                            retVal.ProcessedColumns.Add(new ProcessedColumnLayoutItem()
                                { ColumnNumber = rcd.Column_Number, GenieColumnName = rcd.GenieColumn });
                        }
                        else if (!string.IsNullOrEmpty(rcd.GenieCalculation))
                        {
                            // The calculator text is kept only in the grid, so this finds the grid
                            // column whose detail has the same Column_Number; the first match
                            // wins.
                            foreach (DataGridViewColumn thiscol in dgvwColumnLayout.Columns)
                            {
                                if (thiscol.Tag is RawColumnDetail && (thiscol.Tag as RawColumnDetail).Column_Number == rcd.Column_Number)
                                {
                                    DataGridViewButtonCell cell = _designercalculationrow.Cells[thiscol.Index] as DataGridViewButtonCell;
                                    retVal.ProcessedColumns.Add(new ProcessedColumnLayoutItem()
                                        { ColumnNumber = rcd.Column_Number, GenieCalculation = rcd.GenieCalculation, 
                                            GUICalculation = cell.Value.ToString() });
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Reapplies saved mappings after a full reload, matching each detail-grid column to items
        /// by Column_Number. A column name is looked up by GenieColumnID in the settings'
        /// MeasureColumns and skipped if absent. A calculation is reapplied with both texts, and
        /// its ID is recomputed from the detail's current position. If several items share a
        /// number, later ones overwrite earlier ones.
        /// </summary>
        public void LoadProcessedColumnLayout(ProcessedColumnLayout pcl)
        {
            // The rebuild clears the grid cells and the mapping fields on each RawColumnDetail.
            ReloadColumnLayout();
            foreach (DataGridViewColumn thiscol in dgvwColumnLayout.Columns)
            {
                if (thiscol.Tag is RawColumnDetail)
                {
                    RawColumnDetail rcd = thiscol.Tag as RawColumnDetail;
                    foreach (ProcessedColumnLayoutItem pcli in pcl.ProcessedColumns)
                    {
                        if (rcd.Column_Number == pcli.ColumnNumber)
                        {
                            if (!string.IsNullOrEmpty(pcli.GenieColumnName))
                            {
                                foreach (ConversionAssistantGenieColumn convcolumn in _settings.MeasureColumns)
                                {
                                    if (convcolumn.GenieColumnID == pcli.GenieColumnName)
                                    {
                                        SetGenieColumn(thiscol, convcolumn);
                                        break;
                                    }
                                }
                            }
                            else if (!string.IsNullOrEmpty(pcli.GenieCalculation))
                            {
                                SetGenieCalculation(thiscol, pcli.GUICalculation, pcli.GenieCalculation);
                            }
                        }
                    }
                }
            }
        }
    }
}
