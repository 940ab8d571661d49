using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Sage.FRxDataObjects;

namespace FRxConversionAssistant
{
    /// <summary>
    /// Moves accounts between the unlinked pool and one row. It works on copies of the lists it
    /// is given, so Cancel leaves the caller's lists as they were.
    /// </summary>
    public class frmAccountLinker : Form
    {
        private List<AccountInfo> _availableaccounts = new List<AccountInfo>();
        private List<AccountInfo> _linkedaccounts = new List<AccountInfo>();
        private ListBox lstAvailable;
        private ListBox lstLinked;
        private Button btnLink;
        private Button btnUnlink;
        private Button btnOK;
        private Button btnCancel;
        private Label lblLinkText;

        public frmAccountLinker()
        {
            InitializeComponent();
            this.btnLink.Click += new EventHandler(btnLink_Click);
            this.btnUnlink.Click += new EventHandler(btnUnlink_Click);
        }

        private void InitializeComponent()
        {
            this.lstAvailable = new ListBox();
            this.lstLinked = new ListBox();
            this.btnLink = new Button();
            this.btnUnlink = new Button();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.lblLinkText = new Label();
            this.SuspendLayout();
            this.lstAvailable.Name = "lstAvailable";
            this.lstLinked.Name = "lstLinked";
            this.btnLink.Name = "btnLink";
            this.btnUnlink.Name = "btnUnlink";
            this.btnOK.Name = "btnOK";
            this.btnCancel.Name = "btnCancel";
            this.lblLinkText.Name = "lblLinkText";
            this.Name = "frmAccountLinker";
            this.lblLinkText.SetBounds(12, 9, 560, 20);
            this.lstAvailable.SetBounds(12, 32, 250, 300);
            this.lstAvailable.SelectionMode = SelectionMode.MultiExtended;
            this.lstLinked.SetBounds(322, 32, 250, 300);
            this.lstLinked.SelectionMode = SelectionMode.MultiExtended;
            this.btnLink.SetBounds(270, 140, 44, 23);
            this.btnLink.Text = ">";
            this.btnUnlink.SetBounds(270, 170, 44, 23);
            this.btnUnlink.Text = "<";
            this.btnOK.SetBounds(416, 342, 75, 23);
            this.btnOK.Text = "OK";
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnCancel.SetBounds(497, 342, 75, 23);
            this.btnCancel.Text = "Cancel";
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(584, 377);
            this.Controls.AddRange(new Control[] { this.lblLinkText, this.lstAvailable, this.lstLinked, this.btnLink, this.btnUnlink, this.btnOK, this.btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.ResumeLayout(false);
        }

        public List<AccountInfo> AvailableAccounts
        {
            get { return _availableaccounts; }
        }

        public List<AccountInfo> LinkedAccounts
        {
            get { return _linkedaccounts; }
        }

        public void SetAccounts(List<AccountInfo> available, List<AccountInfo> linked)
        {
            _availableaccounts = new List<AccountInfo>(available);
            _linkedaccounts = new List<AccountInfo>(linked);
            ShowAccounts();
        }

        /// <summary>
        /// The caption names the row; the row's link text is shown above the lists.
        /// </summary>
        public void SetRow(RawRowFormatDetail row, string linkText)
        {
            this.Text = "Link accounts to row " + row.Row_Number + " " + row.Description;
            this.lblLinkText.Text = linkText;
        }

        private void btnLink_Click(object sender, EventArgs e)
        {
            MoveSelected(lstAvailable, _availableaccounts, _linkedaccounts);
        }

        private void btnUnlink_Click(object sender, EventArgs e)
        {
            MoveSelected(lstLinked, _linkedaccounts, _availableaccounts);
        }

        private void MoveSelected(ListBox from, List<AccountInfo> fromaccounts, List<AccountInfo> toaccounts)
        {
            List<AccountInfo> selected = new List<AccountInfo>();
            foreach (int index in from.SelectedIndices)
            {
                selected.Add(fromaccounts[index]);
            }
            foreach (AccountInfo account in selected)
            {
                fromaccounts.Remove(account);
                toaccounts.Add(account);
            }
            ShowAccounts();
        }

        private void ShowAccounts()
        {
            FillList(lstAvailable, _availableaccounts);
            FillList(lstLinked, _linkedaccounts);
        }

        private void FillList(ListBox list, List<AccountInfo> accounts)
        {
            list.BeginUpdate();
            list.Items.Clear();
            foreach (AccountInfo account in accounts)
            {
                list.Items.Add(account.AccountNumber + " " + account.CompanyCode + " " + account.AccountDescription);
            }
            list.EndUpdate();
        }
    }
}
