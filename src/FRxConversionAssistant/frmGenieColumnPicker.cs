using System;
using System.Windows.Forms;
using Sage.FRxConversionAssistant.SupportingObjects;

namespace FRxConversionAssistant
{
    /// <summary>
    /// Picks one workbook column. OK is possible only with a column selected.
    /// </summary>
    public class frmGenieColumnPicker : Form
    {
        private ConversionAssistantGenieColumn[] _columns = new ConversionAssistantGenieColumn[0];
        private ListBox lstColumns;
        private Button btnOK;
        private Button btnCancel;

        public frmGenieColumnPicker()
        {
            InitializeComponent();
            this.lstColumns.SelectedIndexChanged += new EventHandler(lstColumns_SelectedIndexChanged);
            this.lstColumns.DoubleClick += new EventHandler(lstColumns_DoubleClick);
        }

        private void InitializeComponent()
        {
            this.lstColumns = new ListBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            this.lstColumns.Name = "lstColumns";
            this.btnOK.Name = "btnOK";
            this.btnCancel.Name = "btnCancel";
            this.Name = "frmGenieColumnPicker";
            this.lstColumns.SetBounds(12, 12, 260, 280);
            this.btnOK.SetBounds(116, 302, 75, 23);
            this.btnOK.Text = "OK";
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.Enabled = false;
            this.btnCancel.SetBounds(197, 302, 75, 23);
            this.btnCancel.Text = "Cancel";
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(284, 337);
            this.Controls.AddRange(new Control[] { this.lstColumns, this.btnOK, this.btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Select a Column";
            this.ResumeLayout(false);
        }

        public void SetColumns(ConversionAssistantGenieColumn[] columns)
        {
            _columns = ListColumns(lstColumns, columns);
        }

        /// <summary>
        /// Lists the columns' assistant names; returns the columns, none for null.
        /// </summary>
        internal static ConversionAssistantGenieColumn[] ListColumns(ListBox list, ConversionAssistantGenieColumn[] columns)
        {
            columns = columns ?? new ConversionAssistantGenieColumn[0];
            list.Items.Clear();
            foreach (ConversionAssistantGenieColumn column in columns)
            {
                list.Items.Add(column.AssistantName);
            }
            return columns;
        }

        public ConversionAssistantGenieColumn SelectedColumn
        {
            get { return lstColumns.SelectedIndex < 0 ? null : _columns[lstColumns.SelectedIndex]; }
        }

        private void lstColumns_SelectedIndexChanged(object sender, EventArgs e)
        {
            btnOK.Enabled = lstColumns.SelectedIndex >= 0;
        }

        private void lstColumns_DoubleClick(object sender, EventArgs e)
        {
            if (btnOK.Enabled)
                btnOK.PerformClick();
        }
    }
}
