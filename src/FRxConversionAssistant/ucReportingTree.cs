using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using System.Xml.Serialization;
using System.Drawing.Design;
using Evdavia.NET.ReportTreeInterfaces;

namespace FRxConversionAssistant
{
    public class ucReportingTree : UserControl
    {
        #region Private Member Variables

        /// <summary>
        /// Value defined by A/E that depicts "ANY" value for companies.
        /// </summary>
        const string COMPANY_ANY = "@ANY";

        /// <summary>
        /// Designer components container.
        /// </summary>
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// The FRx Designer Tree object with result set from ActiveX designer.
        /// </summary>
        private Sage.FRxDataObjects.RawTree _tree = null;

        /// <summary>
        /// A/E Custom Type To Hold Info About The Reporting Tree & Accounts.
        /// </summary>
        private Evdavia.XLBI.ReportTreeInfo _reporttreeinfo = null;

        /// <summary>
        /// During Populating Of TreeEntities On GUI, This Boolean Will Be TRUE
        /// </summary>
        private bool _loading = false;

        /// <summary>
        /// Flag to know if the treenode in the treeview is selected based on 
        /// a selected row in the desiger tree filter column.  We implicity want
        /// the node highlighted in the treeview when a row is selected in the 
        /// grid.  This member variable is to tell us when the selectnode event
        /// is being handled and we want to chage the behavior of treenode 
        /// highlighting.
        /// </summary>
        private bool _selectingnodeviagridview = false;

        /// <summary>
        /// This is the column index in the DataGridView that contains
        /// the GP Genie rule for the specific node (row) in the TreeView.
        /// </summary>
        private int _genierulecolindex;

        /// <summary>
        /// List of all accounts for the GL source system from the eportal.
        /// </summary>
        private List<AccountInfo> _allaccountslist;

        /// <summary>
        /// Flag indicating when the mask contains a "-" and we are
        /// checking the preview dgv to see if the mask applies (matches account).
        /// Sometimes we want hyphens to be inserted into the mask's position so
        /// it matches properly (i.e. after the second position) and sometimes 
        /// we want the entire acct # to be checked, as in GP9 where you could
        /// have a hyphen at the start of the second component.
        /// </summary>
        public bool _ignoreHyphensInRowMask = false;

        #endregion

        #region Dispose Implementation 

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                // The designer container owns the components it created and disposes them with the
                // control.
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion Dispose Implementation

        #region Constructor

        public ucReportingTree()
        {
            InitializeComponent();
            // Selection is wired in both directions. A grid row selects its tree node, and a tree
            // node selects its grid row. The _selectingnodeviagridview flag tells AfterSelect
            // which direction started the change.
            dgvwReportingTree.SelectionChanged += new EventHandler(dgvwReportingTree_SelectionChanged);
            // Handle changing color of nodes being selected
            tvwReportingTree.BeforeSelect += this.tvwReportingTree_BeforeSelect;
            tvwReportingTree.AfterSelect += this.tvwReportingTree_AfterSelect;

            dgvwReportingTree.MultiSelect = false;
            // Rules are always read through this index, so it must be set after
            // InitializeComponent has added the five grid columns. With that layout it resolves to
            // 4, the "Designer Tree Account Filter" column.
            _genierulecolindex = dgvwReportingTree.Columns.Count - 1;
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Handle when they select a node in the tree to highlight 
        /// the row in the dataGridView.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tvwReportingTree_AfterSelect(object sender, TreeViewEventArgs e)
        {
            if (this._selectingnodeviagridview)
            {
                e.Node.BackColor = Color.LightBlue;
            }
            else
            {
                // The grid row whose Tag is the selected node is found by scanning all rows.
                foreach (DataGridViewRow row in this.dgvwReportingTree.Rows)
                {
                    if (row.Tag == e.Node)
                    {
                        // MultiSelect is off, so the earlier selection is cleared before the
                        // matching row is selected.
                        this.dgvwReportingTree.ClearSelection();
                        row.Selected = true;
                    }
                }
            }

            // Load the data for the preview grid
            if (!this._loading)
            {
                // With nothing selected in the grid, there is no row to preview and the preview
                // grid is left unchanged.
                if ((dgvwReportingTree.SelectedCells.Count == 0) && (dgvwReportingTree.SelectedRows.Count == 0))
                {
                    return;
                }

                DataGridViewRow selectedRow = null;

                // Whole-row selection takes priority. Otherwise the owning row of the first
                // selected cell is used.
                if (dgvwReportingTree.SelectedRows.Count > 0)
                {
                    selectedRow = dgvwReportingTree.SelectedRows[0];
                }
                else
                {
                    selectedRow = dgvwReportingTree.SelectedCells[0].OwningRow;
                }

                this.PreviewData(selectedRow);
            }
        }

        /// <summary>
        /// This function queries the treeview and graph and puts together
        /// a list of all reporting tree entities that comprise the node
        /// user selected.  If there is no rollup, then this list should
        /// contain just the one node for the tree node selected.
        /// If there is rollup making, all entities under the node in the 
        /// reporting tree are returned in the list so they can then be 
        /// matched to the account(s).
        /// </summary>
        /// <param name="startingFrom"></param>
        /// <param name="level"></param>
        /// <returns></returns>
        private List<ReportTreeEntity> GetAllReportingTreeEntities(ReportTreeEntity startingFrom, int level)
        {
            // The result lists the starting entity first, then each child's subtree in order: a
            // pre-order list of the whole rollup.
            List<ReportTreeEntity> nodes = new List<ReportTreeEntity>();

            nodes.Add(startingFrom);
            if (startingFrom.Children != null)
            {
                foreach (ReportTreeEntity child in startingFrom.Children)
                {
                    nodes.AddRange(this.GetAllReportingTreeEntities(child, level + 2));
                }
            }
            return nodes;
        }

        /// <summary>
        /// Returns all Nodes in the ReportTree that Need to be considered valid
        /// when testing if an account matches The Filter Rule
        /// </summary>
        public List<ReportTreeEntity> GetNodesToUseForFilter(bool norollup, Sage.FRxDataObjects.RawTreeDetail frxtreenode)
        {
            //List to Hold The The ReportTree Nodes
            ReportTreeEntity startingFrom = this.GetGenieTreeRoot();
            // With norollup, only the matched unit is returned. Otherwise the unit and all of its
            // descendants are returned.
            List<ReportTreeEntity> genietreenodes = new List<ReportTreeEntity>();
            List<KeyValuePair<int, TreeNode>> frxlistft = GetTreeNodesAsList(0, null);
            List<KeyValuePair<int, ReportTreeEntity>> genielistft = GetGenieTreeNodesAsList(0, startingFrom);
            //Insert The Root Node Into Genie List
            genielistft.Insert(0, new KeyValuePair<int, ReportTreeEntity>(0, startingFrom));

            int indexofnode = -1;
            foreach (KeyValuePair<int, TreeNode> kvp in frxlistft)
            {
                TreeNode node = kvp.Value;
                Sage.FRxDataObjects.RawTreeDetail aetreenodetag = null;

                //Is Null When Company Rows
                if (node.Tag != null)
                {
                    //Tree Grid Can Contain Company List
                    if (node.Tag is Sage.FRxDataObjects.RawTreeDetail)
                    {
                        aetreenodetag = node.Tag as Sage.FRxDataObjects.RawTreeDetail;
                    }

                    if (aetreenodetag.Unit_Number == frxtreenode.Unit_Number)
                    {
                        // The genie list has the synthetic root inserted at position 0, so a tree
                        // node at position k in the GUI list matches entry k + 1. This only holds
                        // while both lists are built by the same node-then-children walk over
                        // identically shaped trees.
                        indexofnode = frxlistft.IndexOf(kvp) + 1; //+1 Because OF Unshown Root Node in GUI
                        break;
                    }
                }
            }

            ReportTreeEntity genieentity = genielistft[indexofnode].Value;
            if (norollup)
            {
                genietreenodes.Add(genieentity);
            }
            else
            {
                genietreenodes = this.GetAllReportingTreeEntities(genieentity, 0);
            }
            return genietreenodes;
        }

        /// <summary>
        /// Preview the data for this Reporting Tree Eentity rule.  We
        /// need all nodes for the selected row from all sub nodes that 
        /// have hcode values up to the selected row
        /// </summary>
        /// <param name="row"></param>
        private void PreviewData(DataGridViewRow row)
        {
            // Preview the data for this Reporting Tree Eentity rule.  We
            // need all nodes for the selected row from all sub nodes that 
            // have hcode values up to the selected row
            if (row == null)
            {
                return;
            }

            // Rollup is applied, so the preview covers the selected unit and all of its
            // descendants.
            bool norollup = false;

            // Remove Previous Columns
            this.dgvwPreview.Rows.Clear();
            // The preview columns are rebuilt from the ReportTreeInfo on every call, so
            // SetReportTreeInfo must be called before any node is selected.
            this.dgvwPreview.Columns.Clear();
            // Create Columns
            this.dgvwPreview.Columns.Add(this._reporttreeinfo.ColumnToSimpleFilterForValue, "Company");
            this.dgvwPreview.Columns.Add(this._reporttreeinfo.ColumnToApplyMatchRuleTo, "Account Number");
            this.dgvwPreview.Columns.Add(this._reporttreeinfo.ColumnToDescribeAccount, "Account Description");
                        
            // Get AE Filter Entity
            ReportTreeEntity executeableFilter = new ReportTreeEntity();
            // A row's Tag is its TreeNode, and that node's Tag is the RawTreeDetail it was created
            // from.
            Sage.FRxDataObjects.RawTreeDetail aetreenodetag = (Sage.FRxDataObjects.RawTreeDetail)(row.Tag as TreeNode).Tag;
            executeableFilter.BusinessRule = (string)row.Cells[this._genierulecolindex].Value;
            executeableFilter.CompanyCode = (string)row.Cells[0].Value;
            executeableFilter.SimpleFilterValue = executeableFilter.CompanyCode;
            ReportTreeEntity startingFrom = this.GetGenieTreeRoot();

            //List to Hold The The TreeEntities
            List<ReportTreeEntity> nodes = new List<ReportTreeEntity>();
            TreeNode startNode = this.tvwReportingTree.Nodes[0];
            List<KeyValuePair<int, TreeNode>> frxlistft = GetTreeNodesAsList(0, null);
            List<KeyValuePair<int, ReportTreeEntity>> genielistft = GetGenieTreeNodesAsList(0, startingFrom);
            //Insert The Root Node Into Genie List
            genielistft.Insert(0, new KeyValuePair<int, ReportTreeEntity>(0, startingFrom));

            int indexofnode = -1;
            foreach (KeyValuePair<int, TreeNode> kvp in frxlistft)
            {
                if (kvp.Value == this.tvwReportingTree.SelectedNode)
                {
                    // This uses the same +1 offset as GetNodesToUseForFilter. The selected node
                    // must be in the GUI list, because an index of -1 would make the lookup on the
                    // next statement fail.
                    indexofnode = frxlistft.IndexOf(kvp) + 1; //+1 Because OF Unshown Root Node in GUI
                }
            }
            
            ReportTreeEntity genieentity = genielistft[indexofnode].Value;
            if (norollup)
            {
                nodes.Add(genieentity);
            }
            else
            {
                nodes = this.GetAllReportingTreeEntities(genieentity, 0);
            }

            // Discover Accounts - Pretty Simple Now
            List<AccountInfo> tmpAccounts = new List<AccountInfo>();
            // Every account from SetAccountsList is tested against every entity in the rollup, so
            // the work grows with accounts times nodes.
            foreach (AccountInfo acct in this._allaccountslist)
            {
                foreach (ReportTreeEntity node in nodes)
                {
                    if (node.MatchRule != null)
                    {
                        // Use This Override Match Rule Method For Accounts Collection
                        string storeorgbusinessrule = node.BusinessRule;
                        // MatchRule is evaluated against BusinessRule, so hyphens are stripped
                        // only for the duration of this one test. For example, "100-??" is matched
                        // as "100??".
                        if (this._ignoreHyphensInRowMask)
                        {
                            node.BusinessRule = storeorgbusinessrule.Replace("-", "");
                        }

                        bool IsMatch = node.MatchRule.IsMatch(acct.AccountNumber);

                        // The original rule is restored straight after the test. The entity is
                        // shared by every account in the outer loop, and a stripped rule would
                        // otherwise build up across iterations.
                        if (this._ignoreHyphensInRowMask)
                        {
                            node.BusinessRule = storeorgbusinessrule;
                        }

                        // Check The Company Code If It is There

                        if (IsMatch && !string.IsNullOrEmpty(node.CompanyCode))
                        {
                            // COMPANY_ANY, or an empty company code, accepts an account from any
                            // company. Any other code must equal the account's company, ignoring
                            // case, so "abc" matches "ABC".
                            if (node.CompanyCode != COMPANY_ANY)
                            {
                                // Needs To Be Equal Because It's Hard&Fast
                                if (node.CompanyCode.ToUpper() != acct.CompanyCode.ToUpper())
                                {
                                    IsMatch = false;
                                }
                            }
                        }

                        if (IsMatch)
                        {
                            tmpAccounts.Add(acct);
                            // Stopping at the first matching node adds each account at most once,
                            // even when several nodes in the rollup match it.
                            break;
                        }
                    }
                }
            }

            // Populate The Grid
            foreach (AccountInfo acct in tmpAccounts)
            {
                DataGridViewRow newrow = new DataGridViewRow();
                DataGridViewTextBoxCell textbox;

                textbox = new DataGridViewTextBoxCell();
                textbox.Value = acct.CompanyCode;
                newrow.Cells.Add(textbox);
                textbox = new DataGridViewTextBoxCell();
                textbox.Value = acct.AccountNumber;
                newrow.Cells.Add(textbox);
                textbox = new DataGridViewTextBoxCell();
                textbox.Value = acct.AccountDescription;
                newrow.Cells.Add(textbox);

                this.dgvwPreview.Rows.Add(newrow);
            }
        }

        /// <summary>
        /// Handle changing the color of the tree nodes.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tvwReportingTree_BeforeSelect(object sender, TreeViewCancelEventArgs e)
        {
            // Decolor any previous node selection
            if (this.tvwReportingTree.SelectedNode != null)
            {
                // The previously selected node goes back to white before the new selection is
                // coloured in AfterSelect.
                this.tvwReportingTree.SelectedNode.BackColor = Color.White;
            }
        }

        /// <summary>
        /// Highlights the tree node when selected from the grid.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void dgvwReportingTree_SelectionChanged(object sender, EventArgs e)
        {
            // Grid selection changes are ignored while LoadTree is filling the grid.
            if (this._loading)
            {
                return;
            }
            if (this.dgvwReportingTree.SelectedCells.Count > 0)
            {
                // The flag is raised only while SelectedNode is assigned. AfterSelect then just
                // colours the node instead of selecting the grid row again, which stops the two
                // selection handlers from feeding each other.
                this._selectingnodeviagridview = true;
                TreeNode node = this.dgvwReportingTree.SelectedCells[0].OwningRow.Tag as TreeNode;
                this.tvwReportingTree.SelectedNode = node;
                this._selectingnodeviagridview = false;
            }
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Sets the info about the reporting tree and accounts used
        /// to build the preview grid columns.
        /// </summary>
        /// <param name="reportTreeInfo">Reporting tree and account info</param>
        public void SetReportTreeInfo(Evdavia.XLBI.ReportTreeInfo reportTreeInfo)
        {
            _reporttreeinfo = reportTreeInfo;
        }

        /// <summary>
        /// Function to set RawTree
        /// </summary>
        /// <param name="tree">The FRxTree object</param>
        public void SetTree(Sage.FRxDataObjects.RawTree tree)
        {
            _tree = tree;
            // While _loading is true, SelectionChanged and the preview in AfterSelect do nothing,
            // so adding rows during LoadTree never triggers previews.
            _loading = true;
            this.LoadTree();
            _loading = false;
        }

        /// <summary>
        /// Sets the accounts list down from the eportal for the GL source system.
        /// </summary>
        /// <param name="accountsList">Source system accounts list.</param>
        public void SetAccountsList(List<AccountInfo> accountsList)
        {
            this._allaccountslist = accountsList;
        }

        #endregion

        #region Private methods
        /// <summary>
        /// Checks weather the given Level is added to Node
        /// </summary>
        /// <param name="level">Level</param>
        /// <param name="hierarchy">H_Code Values</param>
        /// <returns>TreeNode</returns>
        private TreeNode GetLevelNodeIfExists(int level, string[] hierarchy)
        {
            // Last Element Of H-Code Should Match The Last Node
            string finalimmediateparentnode = hierarchy[hierarchy.Length - 1];
            TreeNode lasthighestnode = null;

            // Get only Nodes (w/o creating cannot find any Levels)
            List<KeyValuePair<int, TreeNode>> frxlistft = GetTreeNodesAsList(1, null);
            foreach (KeyValuePair<int, TreeNode> kvp in frxlistft)
            {
                int t_level = kvp.Key;
                TreeNode t_node = kvp.Value;
                // A node matches only when both its depth and its text equal the last hierarchy
                // segment. Its ancestors are then checked below.
                if (t_level == level && t_node.Text == finalimmediateparentnode)
                {
                    // Get All The Way Up
                    bool fullymatching = true;
                    int h = hierarchy.Length - 2;
                    // The candidate's ancestors are compared against the hierarchy from the
                    // second-to-last segment backwards. The walk ends when either the segments or
                    // the parents run out, so a shorter ancestor chain still counts as matching.
                    for (TreeNode n = t_node.Parent; h >= 0 && n != null; h--, n = n.Parent)
                    {
                        if(n.Text != hierarchy[h])
                        {
                            fullymatching = false;
                            break;
                        }
                    }
                    
                    if (fullymatching)
                    {
                        lasthighestnode = t_node;
                        break;
                    }
                }
            }

            return lasthighestnode;
        }

        /// <summary>
        /// Reporting Tree's Mask Components as left right text.
        /// </summary>
        private List<KeyValuePair<int, ReportTreeEntity>> GetGenieTreeNodesAsList(int level, ReportTreeEntity startNode)
        {
            List<KeyValuePair<int, ReportTreeEntity>> nodelist = new List<KeyValuePair<int, ReportTreeEntity>>();
            
            // If Index Position At 0, Give Them The GENIE TreeEntityCollection
            TreeEntityCollection nodes = startNode.Children;

            // Load The TreeEntities And Draw The Nodes
            foreach (ReportTreeEntity child in nodes)
            {
                nodelist.Add(new KeyValuePair<int, ReportTreeEntity>(level, child));
                nodelist.AddRange(this.GetGenieTreeNodesAsList(level + 1, child));
            }

            return nodelist;
        }

        /// <summary>
        /// Reporting Tree's Mask Components as left right text.
        /// </summary>
        private List<KeyValuePair<int, TreeNode>> GetTreeNodesAsList(int level, TreeNode startNode)
        {
            List<KeyValuePair<int, TreeNode>> nodelist = new List<KeyValuePair<int, TreeNode>>();

            // If Index Position At 0, Give Them The GUI TreeEntityCollection
            TreeNodeCollection nodes = null;
            if (startNode == null)
            {
                nodes = this.tvwReportingTree.Nodes;
            }
            else
            {
                nodes = startNode.Nodes;
            }

            foreach (TreeNode child in nodes)
            {
                nodelist.Add(new KeyValuePair<int, TreeNode>(level, child));
                nodelist.AddRange(this.GetTreeNodesAsList(level + 1, child));
            }

            return nodelist;
        }

        /// <summary>
        /// Ensures there are no spaces ect.
        /// </summary>
        /// <param name="hcode"></param>
        /// <returns></returns>
        private bool IsValidHCode(string hcode)
        {
            bool IsValidHCode = true;

            // A null or empty code is invalid. So is any code with an empty or blank segment:
            // "A^^B" and "A^ ^B" fail, while "A^B" passes.
            if (string.IsNullOrEmpty(hcode)) { IsValidHCode = false; return IsValidHCode; }

            bool anyfailures = false;
            string[] split = hcode.Split(new string[] { "^" }, StringSplitOptions.None);
            foreach (string level in split)
            {
                if (string.IsNullOrEmpty(level)) { anyfailures = true; }
                else if (level.Trim() == "") { anyfailures = true; }
            }
            // Reverse The Logic Here - ex. If there were No Failures, it's TRUE
            IsValidHCode = !anyfailures;

            return IsValidHCode;
        }

        /// <summary>
        /// Reads the RawTree and loads all the records in to the grid
        /// Splits the H_Code to Create Parent Nodes properly
        /// </summary>
        private void LoadTree()
        {
            // Both the grid and the tree are cleared first, so calling SetTree with null leaves
            // the control empty.
            this.dgvwReportingTree.Rows.Clear();
            this.tvwReportingTree.Nodes.Clear();
            // Do Nothign If No Tree
            if (this._tree == null)
            {
                return;
            }

            // Parse Each Node
            foreach (Sage.FRxDataObjects.RawTreeDetail treedetail in _tree.DETAILNODES)
            {
                // Details with no H_Code, or one that fails IsValidHCode, never appear in the tree
                // or the grid.
                if(string.IsNullOrEmpty(treedetail.H_Code)) {continue; }
                if (!this.IsValidHCode(treedetail.H_Code)) { continue; }

                // Each H_Code is split on "^". Each prefix is then checked in turn: "A^B^C" looks
                // for "A" at level 1, "A^B" at level 2 and "A^B^C" at level 3.
                string[] splited = treedetail.H_Code.Split(new string[] { "^" }, StringSplitOptions.None);

                // Parse Each Hierarchical If Any With H_Code
                for (int i = 0; i < splited.Length; i++)
                {
                    int currentLevel = i + 1;

                    // Parse Deeper Using Previous Relative Levels
                    List<string> previousRelativeNodes = new List<string>();
                    for (int j = 0; j <= i; j++)
                    {
                        previousRelativeNodes.Add(splited[j]);
                    }

                    // Check For Level Node If Exists
                    TreeNode getlevelnode = this.GetLevelNodeIfExists(currentLevel, previousRelativeNodes.ToArray());
                    // A node is created only for a prefix not already in the tree. Its text and
                    // tag always come from the current detail, even when the missing prefix is an
                    // intermediate level.
                    if (getlevelnode == null)
                    {
                        TreeNode node = new TreeNode();
                        node.Text = treedetail.Unit_Code;
                        node.Tag = treedetail;

                        // If Level One H Code Then Just Add It
                        if (currentLevel == 1)
                        {
                            this.tvwReportingTree.Nodes.Add(node);
                        }
                        else // Add Node To Respective To Level Hcode Node
                        {
                            // If Exist Node With Previous Level, Then We're Gold
                            List<string> relativeToPreviousLevel = new List<string>();
                            // The parent path is always every segment but the last of the full
                            // H_Code, whatever level is being processed. If that parent is not
                            // found, the new node is not added anywhere.
                            for (int j = 0; j < splited.Length - 1; j++)
                            {
                                relativeToPreviousLevel.Add(splited[j]);
                            }
                            TreeNode parent = this.GetLevelNodeIfExists(currentLevel - 1, relativeToPreviousLevel.ToArray());
                            if (parent != null)
                            {
                                parent.Nodes.Add(node);
                            }
                        }
                    }
                }
            }

            // Populate GridView From TreeNodes
            List<KeyValuePair<int, TreeNode>> list = GetTreeNodesAsList(1, null);
            foreach (KeyValuePair<int, TreeNode> kvp in list)
            {
                TreeNode node = kvp.Value;
                Sage.FRxDataObjects.RawTreeDetail frxtreenode = node.Tag as Sage.FRxDataObjects.RawTreeDetail;

                DataGridViewRow newrow = new DataGridViewRow();
                newrow.Cells.Add(new DataGridViewTextBoxCell());
                newrow.Cells[0].ReadOnly = true;
                // Null fields from the source are shown as empty strings, and all values are
                // trimmed.
                newrow.Cells[0].Value = frxtreenode.Company_Code != null ? frxtreenode.Company_Code.Trim() : "";

                newrow.Cells.Add(new DataGridViewTextBoxCell());
                newrow.Cells[1].ReadOnly = true;
                newrow.Cells[1].Value = frxtreenode.Unit_Code != null ? frxtreenode.Unit_Code.Trim() : "";

                newrow.Cells.Add(new DataGridViewTextBoxCell());
                newrow.Cells[2].ReadOnly = true;
                newrow.Cells[2].Value = frxtreenode.Description != null ? frxtreenode.Description.Trim() : "";

                newrow.Cells.Add(new DataGridViewTextBoxCell());
                newrow.Cells[3].ReadOnly = true;
                newrow.Cells[3].Value = frxtreenode.Account_Mask != null ? frxtreenode.Account_Mask.Trim() : "";

                // We want the filter as GP, so put it in it's text mode by replacing wild card
                newrow.Cells.Add(new DataGridViewTextBoxCell());
                modHelper.SetCell(newrow, 4, new DataGridViewTextBoxCell());
                // Every "&" in the mask becomes "?", giving the filter in its single-character
                // wildcard text form. For example, "1&&-000" becomes "1??-000". A null mask gives
                // an empty filter.
                newrow.Cells[4].Value = frxtreenode.Account_Mask != null ? frxtreenode.Account_Mask.Trim().Replace("&", "?") : "";

                // Always keep the nodes as the treenode tag for the row
                newrow.Tag = node;
                this.dgvwReportingTree.Rows.Add(newrow);
            }
            // The tree is fully expanded so every row in the grid has a visible node.
            this.tvwReportingTree.ExpandAll();
        }


        /// <summary>
        /// Returns the correct row from the treeview nodes.
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        private DataGridViewRow GetRowForTreeNode(TreeNode node)
        {
            // Null input or a node without a tagged row gives null.
            if (node == null)
            {
                return null;
            }

            foreach (DataGridViewRow row in dgvwReportingTree.Rows)
            {
                if (row.Tag == node)
                {
                    return row;
                }
            }

            return null;
        }


        /// <summary>
        /// Returns the Company/Unit Code from the tree as the 
        /// root ReportTreeEntity object with all other reporting
        /// tree nodes under it populated as graphed as tree roots.
        /// </summary>
        /// <returns></returns>
        public ReportTreeEntity GetGenieTreeRoot()
        {
            // An empty tree yields null, so callers must have loaded a tree before building
            // filters.
            if (this.tvwReportingTree.Nodes.Count == 0)
            {
                return null;
            }

            ReportTreeEntity root = new ReportTreeEntity();
            // The synthetic root takes its name and ID from the RawTree, so SetTree must have
            // supplied a tree. Only the first top-level node and its descendants are converted.
            root.Name = this._tree.Name;
            root.ID = this._tree.Name;
            root.Children = new TreeEntityCollection();

            // The one root node from ae
            TreeNode node = this.tvwReportingTree.Nodes[0];
            Sage.FRxDataObjects.RawTreeDetail frxtreenode = node.Tag as Sage.FRxDataObjects.RawTreeDetail;
           
            ReportTreeEntity newParent = new ReportTreeEntity();
            DataGridViewRow noderow = this.GetRowForTreeNode(node);
            // The business rule comes from the grid row, not the RawTree detail, so the filter
            // shown in the grid is what takes part in matching.
            newParent.BusinessRule = (string)noderow.Cells[this._genierulecolindex].Value;
            newParent.CompanyCode = frxtreenode.Company_Code;
            newParent.SimpleFilterValue = newParent.CompanyCode;
            newParent.Name = frxtreenode.Unit_Code;
            // A fresh GUID is generated on every call, so entity IDs differ each time the genie
            // tree is rebuilt and must not be stored across calls.
            newParent.ID = Guid.NewGuid().ToString();
            newParent.Children = new TreeEntityCollection();

            this.BuildNodeChildNodes(node, newParent);
            root.AddChild(newParent);

            return root;
        }

        /// <summary>
        /// Recursive function to iterate through all child treenodes and covert to ReportTreeEntity objects
        /// </summary>
        /// <param name="guiparentnode"></param>
        /// <param name="genieparentnode"></param>
        private void BuildNodeChildNodes(TreeNode guiparentnode, ReportTreeEntity genieparentnode)
        {
            foreach (TreeNode node in guiparentnode.Nodes)
            {
                // Every tree node needs a grid row tagged with it, or reading the rule fails.
                // LoadTree ensures this by adding a row for each node.
                DataGridViewRow noderow = this.GetRowForTreeNode(node);
                Sage.FRxDataObjects.RawTreeDetail frxtreenode = node.Tag as Sage.FRxDataObjects.RawTreeDetail;

                ReportTreeEntity newParent = new ReportTreeEntity();
                newParent.BusinessRule = (string)noderow.Cells[this._genierulecolindex].Value;
                newParent.CompanyCode = frxtreenode.Company_Code;
                newParent.SimpleFilterValue = newParent.CompanyCode;
                newParent.Name = frxtreenode.Unit_Code;
                newParent.ID = Guid.NewGuid().ToString();
                // Each child records its parent both by ID and by reference, and is added before
                // recursing, so the output is built top-down.
                newParent.ParentID = genieparentnode.ID;
                newParent.Parent = genieparentnode;
                newParent.Children = new TreeEntityCollection();

                genieparentnode.Children.Add(newParent);

                this.BuildNodeChildNodes(node, newParent);
            }
        }

        #endregion

        #region UI Creation Code

        private System.Windows.Forms.DataGridView dgvwReportingTree;
        private System.Windows.Forms.TreeView tvwReportingTree;
        private System.Windows.Forms.DataGridView dgvwPreview;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.DataGridViewTextBoxColumn dataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn dataGridViewTextBoxColumn2;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column1;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column2;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column3;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column4;
        private System.Windows.Forms.DataGridViewTextBoxColumn Column5;

        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            this.dgvwReportingTree = new System.Windows.Forms.DataGridView();
            this.tvwReportingTree = new System.Windows.Forms.TreeView();
            this.dgvwPreview = new System.Windows.Forms.DataGridView();
            this.dataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.dataGridViewTextBoxColumn2 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.label1 = new System.Windows.Forms.Label();
            this.Column1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column2 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column3 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column4 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column5 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(this.dgvwReportingTree)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvwPreview)).BeginInit();
            this.SuspendLayout();
            // 
            // dgvwReportingTree
            // 
            this.dgvwReportingTree.AllowUserToAddRows = false;
            this.dgvwReportingTree.AllowUserToDeleteRows = false;
            this.dgvwReportingTree.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvwReportingTree.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvwReportingTree.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Column1,
            this.Column2,
            this.Column3,
            this.Column4,
            this.Column5});
            this.dgvwReportingTree.Location = new System.Drawing.Point(241, 4);
            this.dgvwReportingTree.MultiSelect = false;
            this.dgvwReportingTree.Name = "dgvwReportingTree";
            this.dgvwReportingTree.Size = new System.Drawing.Size(603, 275);
            this.dgvwReportingTree.TabIndex = 2;
            // 
            // tvwReportingTree
            // 
            this.tvwReportingTree.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.tvwReportingTree.Location = new System.Drawing.Point(4, 4);
            this.tvwReportingTree.Name = "tvwReportingTree";
            this.tvwReportingTree.Size = new System.Drawing.Size(231, 480);
            this.tvwReportingTree.TabIndex = 3;
            // 
            // dgvwPreview
            // 
            this.dgvwPreview.AllowUserToAddRows = false;
            this.dgvwPreview.AllowUserToDeleteRows = false;
            this.dgvwPreview.AllowUserToResizeRows = false;
            this.dgvwPreview.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvwPreview.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvwPreview.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.dataGridViewTextBoxColumn1,
            this.dataGridViewTextBoxColumn2});
            this.dgvwPreview.Location = new System.Drawing.Point(240, 301);
            this.dgvwPreview.MultiSelect = false;
            this.dgvwPreview.Name = "dgvwPreview";
            this.dgvwPreview.Size = new System.Drawing.Size(603, 182);
            this.dgvwPreview.TabIndex = 4;
            // 
            // dataGridViewTextBoxColumn1
            // 
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            this.dataGridViewTextBoxColumn1.DefaultCellStyle = dataGridViewCellStyle1;
            this.dataGridViewTextBoxColumn1.HeaderText = "Account";
            this.dataGridViewTextBoxColumn1.Name = "dataGridViewTextBoxColumn1";
            this.dataGridViewTextBoxColumn1.Width = 150;
            // 
            // dataGridViewTextBoxColumn2
            // 
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            this.dataGridViewTextBoxColumn2.DefaultCellStyle = dataGridViewCellStyle2;
            this.dataGridViewTextBoxColumn2.HeaderText = "Description";
            this.dataGridViewTextBoxColumn2.Name = "dataGridViewTextBoxColumn2";
            this.dataGridViewTextBoxColumn2.Width = 250;
            // 
            // label1
            // 
            this.label1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(239, 286);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(88, 13);
            this.label1.TabIndex = 5;
            this.label1.Text = "Account Preview";
            // 
            // Column1
            // 
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            this.Column1.DefaultCellStyle = dataGridViewCellStyle3;
            this.Column1.HeaderText = "B - Company";
            this.Column1.Name = "Column1";
            this.Column1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column1.Width = 80;
            // 
            // Column2
            // 
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            this.Column2.DefaultCellStyle = dataGridViewCellStyle4;
            this.Column2.HeaderText = "C - Unit Code";
            this.Column2.Name = "Column2";
            this.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column2.Width = 120;
            // 
            // Column3
            // 
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            this.Column3.DefaultCellStyle = dataGridViewCellStyle5;
            this.Column3.HeaderText = "D - Title/Description";
            this.Column3.Name = "Column3";
            this.Column3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.Column3.Width = 160;
            // 
            // Column4
            // 
            dataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            this.Column4.DefaultCellStyle = dataGridViewCellStyle6;
            this.Column4.HeaderText = "G - Account Mask";
            this.Column4.Name = "Column4";
            this.Column4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // Column5
            // 
            dataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle7.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.Column5.DefaultCellStyle = dataGridViewCellStyle7;
            this.Column5.HeaderText = "G - Designer Tree Account Filter";
            this.Column5.Name = "Column5";
            this.Column5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // ucReportingTree
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.label1);
            this.Controls.Add(this.dgvwPreview);
            this.Controls.Add(this.tvwReportingTree);
            this.Controls.Add(this.dgvwReportingTree);
            this.Name = "ucReportingTree";
            this.Size = new System.Drawing.Size(845, 487);
            ((System.ComponentModel.ISupportInitialize)(this.dgvwReportingTree)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvwPreview)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
       
        #endregion
    }
}
