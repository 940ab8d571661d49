using System;
using System.Windows.Forms;
using Sage.FRxConversionAssistant.SupportingObjects;

namespace FRxConversionAssistant
{
    /// <summary>
    /// Edits a calculation written with the columns' assistant names. A double-clicked column
    /// name is inserted at the cursor. OK is possible only with a calculation.
    /// </summary>
    public class frmGenieCalculator : Form
    {
        private ConversionAssistantGenieColumn[] _columns = new ConversionAssistantGenieColumn[0];
        private TextBox txtCalculation;
        private ListBox lstColumns;
        private Button btnOK;
        private Button btnCancel;

        public frmGenieCalculator()
        {
            InitializeComponent();
            this.txtCalculation.TextChanged += new EventHandler(txtCalculation_TextChanged);
            this.lstColumns.DoubleClick += new EventHandler(lstColumns_DoubleClick);
        }

        private void InitializeComponent()
        {
            this.txtCalculation = new TextBox();
            this.lstColumns = new ListBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            this.txtCalculation.Name = "txtCalculation";
            this.lstColumns.Name = "lstColumns";
            this.btnOK.Name = "btnOK";
            this.btnCancel.Name = "btnCancel";
            this.Name = "frmGenieCalculator";
            this.txtCalculation.SetBounds(12, 12, 360, 20);
            this.lstColumns.SetBounds(12, 40, 360, 240);
            this.btnOK.SetBounds(216, 290, 75, 23);
            this.btnOK.Text = "OK";
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.Enabled = false;
            this.btnCancel.SetBounds(297, 290, 75, 23);
            this.btnCancel.Text = "Cancel";
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(384, 325);
            this.Controls.AddRange(new Control[] { this.txtCalculation, this.lstColumns, this.btnOK, this.btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Column Calculation";
            this.ResumeLayout(false);
        }

        public void SetColumns(ConversionAssistantGenieColumn[] columns)
        {
            _columns = frmGenieColumnPicker.ListColumns(lstColumns, columns);
        }

        public void SetCalculation(string calculation)
        {
            txtCalculation.Text = calculation;
        }

        public string Calculation
        {
            get { return txtCalculation.Text.Trim(); }
        }

        public string GenieCalculation
        {
            get { return modHelper.GetGenieCalculationFromAssistantCalculation(this.Calculation, _columns); }
        }

        private void txtCalculation_TextChanged(object sender, EventArgs e)
        {
            btnOK.Enabled = this.Calculation.Length > 0;
        }

        private void lstColumns_DoubleClick(object sender, EventArgs e)
        {
            if (lstColumns.SelectedIndex >= 0)
                txtCalculation.SelectedText = _columns[lstColumns.SelectedIndex].AssistantName;
        }
    }
}
