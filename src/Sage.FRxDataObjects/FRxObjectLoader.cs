/*
 * Reads report definitions from an Access database file into in-memory raw objects: catalogs with
 * their row formats, column layouts and trees, plus page headers, account sets and the company
 * codes the catalogs use. The constructor loads the control record at once. LoadFRxObjects then
 * loads page headers, loads each catalog in the catalog list, and finally loads account sets,
 * raising LoadProgress as it goes. Tables come either from an FRxConverter or from direct OLE DB
 * queries, and every row becomes an object through one reflection routine that copies column
 * values into string properties of the same name. A row format, column layout or tree shared by
 * several catalogs is stored once in the loader's lists, keyed by ID.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using System.Reflection;

using FRxConverter;

namespace Sage.FRxDataObjects
{
    public class FRxObjectLoader
    {
        /// <summary>
        /// Database file path, used both by each FRxConverter created here and by the OLE DB
        /// connection string.
        /// </summary>
        private string _mdbPath;

        /// <summary>
        /// Raised through RaiseLoadProgress with a status text and a percentage from 0 to 100.
        /// </summary>
        public event LoadProgressEventHandler LoadProgress;

        public delegate void LoadProgressEventHandler(object sender, FRxObjectLoaderEventArgs e);

        /// <summary>
        /// Replaced in the constructor, and becomes null if the Control table has no rows.
        /// </summary>
        private RawControl _control = new RawControl();
        /// <summary>
        /// LoadCatalog appends a catalog only after all its checks pass. Nothing clears this list,
        /// so a second LoadFRxObjects call appends the catalogs again.
        /// </summary>
        private List<RawCatalog> _catalogs = new List<RawCatalog>();
        /// <summary>
        /// Row formats, column layouts and trees are added only when no entry with the same ID is
        /// present.
        /// </summary>
        private List<RawRowFormat> _rowformats = new List<RawRowFormat>();
        private List<RawColumnLayout> _columnlayouts = new List<RawColumnLayout>();
        private List<RawTree> _trees = new List<RawTree>();
        private List<RawAccountSet> _accountsets = new List<RawAccountSet>();
        /// <summary>
        /// GetPageHeaders replaces this list, and LoadCatalog reads it, so it must be filled before
        /// any catalog loads.
        /// </summary>
        private List<RawPageHeader> _pageheaders = new List<RawPageHeader>();
        /// <summary>
        /// Holds no two codes that differ only in case, and never holds an empty code.
        /// </summary>
        private List<string> _companycodes = new List<string>();

        /// <summary>
        /// These properties hand out the live lists, so changes made by callers alter the loader's
        /// own state.
        /// </summary>
        public RawControl Control { get { return _control; } }
        public List<RawCatalog> Catalogs { get { return _catalogs; } }
        public List<RawRowFormat> RowFormats { get { return _rowformats; } }
        public List<RawColumnLayout> ColumnLayouts { get { return _columnlayouts; } }
        public List<RawTree> Trees { get { return _trees; } }
        public List<RawAccountSet> AccountSets { get { return _accountsets; } }
        public List<RawPageHeader> PageHeaders { get { return _pageheaders; } }
        public List<string> CompanyCodes { get { return _companycodes; } }

        private void RaiseLoadProgress(string status, int percent)
        {
            // With no subscribers, progress is dropped without error.
            if (LoadProgress != null)
            {
                LoadProgress(
                    this,
                    new FRxObjectLoaderEventArgs(status, percent));
            }
        }

        public FRxObjectLoader(string mdbPath)
        {
            _mdbPath = mdbPath;

            FRxConverter.FRxConverter c = new FRxConverter.FRxConverter(_mdbPath);
            DataSet ds = c.GetControlData();
            
            // Loaded eagerly, so Control is ready as soon as the loader is constructed, before
            // LoadFRxObjects runs.
            _control = LoadSingle<RawControl>(ds, "Control");
        }

        /// <summary>
        /// Turns each row of the table into a new instance of the given type, keeping the row
        /// order. Only columns that match a public property by exact, case-sensitive name are
        /// copied.
        /// </summary>
        private List<object> LoadFRxDataObjectOrObjectsFromDataTable(Type objectTypeToLoad, DataTable frxObjectData)
        {
            List<object> objects = new List<object>();
            
            foreach (DataRow row in frxObjectData.Rows)
            {
                // Create new instance of object
                object o = Assembly.GetExecutingAssembly().CreateInstance(objectTypeToLoad.FullName);

                // Find all columns in new instance of object which match the column name of the 
                // data table and populate the value
                foreach (DataColumn c in frxObjectData.Columns)
                {
                    // DBNull columns are skipped, so the property keeps whatever the constructor
                    // gave it.
                    if (row[c.ColumnName] != DBNull.Value)
                    {
                        PropertyInfo propertyToSet = objectTypeToLoad.GetProperty(c.ColumnName);

                        if (propertyToSet != null)
                        {
                            // The value is always passed as a string, so only string-typed
                            // properties can take it; reflection throws ArgumentException for a
                            // property of another type.
                            objectTypeToLoad.GetProperty(c.ColumnName).SetValue(o, row[c.ColumnName].ToString(), null);
                        }
                    }
                }

                objects.Add(o);
            }

            return objects;
        }

        /// <summary>
        /// Returns the object built from the first row, or default(T), which is null for a class,
        /// when the table is empty. Any further rows are ignored.
        /// </summary>
        private T LoadSingle<T>(DataSet catalogds, string tableName)
        {
            List<object> objects = LoadFRxDataObjectOrObjectsFromDataTable(typeof(T), catalogds.Tables[tableName]);
            if (objects.Count > 0)
            {
                return (T)(objects[0]);
            }

            return default(T);
        }

        private List<T> LoadList<T>(DataSet catalogds, string tableName)
        {
            List<T> list = new List<T>();

            List<object> objects = LoadFRxDataObjectOrObjectsFromDataTable(typeof(T), catalogds.Tables[tableName]);

            foreach (object o in objects)
            {
                list.Add((T)o);
            }

            return list;
        }

        /// <summary>
        /// Linear scan with exact, case-sensitive string comparison. The column layout and tree
        /// checks below work the same way.
        /// </summary>
        private bool DoesRowFormatExist(string rowformatID)
        {
            foreach (RawRowFormat rowformat in _rowformats)
            {
                if (rowformat.ID == rowformatID)
                {
                    return true;
                }
            }

            return false;
        }

        private bool DoesColumnLayoutExist(string columnlayoutID)
        {
            foreach (RawColumnLayout columnlayout in _columnlayouts)
            {
                if (columnlayout.ID == columnlayoutID)
                {
                    return true;
                }
            }

            return false;
        }

        private bool DoesTreeExist(string treeID)
        {
            foreach (RawTree tree in _trees)
            {
                if (tree.ID == treeID)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Compares ignoring case, so "abc" matches a stored "ABC". A null or empty value on either
        /// side never matches.
        /// </summary>
        private bool DoesCompanyCodeExist(string companyCode)
        {
            foreach (string existingCompanyCode in _companycodes)
            {
                if (!string.IsNullOrEmpty(existingCompanyCode) &&
                    !string.IsNullOrEmpty(companyCode) &&
                    companyCode.ToUpper() == existingCompanyCode.ToUpper()  )
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Used as a sort key. "12" gives 12, while null, "" and "x7" all give 0, because TryParse
        /// sets its output to 0 on failure. Non-numeric values therefore sort first.
        /// </summary>
        private int StringToNum(string numasstring)
        {
            if (string.IsNullOrEmpty(numasstring))
            {
                return 0;
            }

            int num = 0;
            int.TryParse(numasstring, out num);
            return num;
        }

        /// <summary>
        /// Builds a Jet 4.0 OLE DB connection string for the same file, with a Jet database
        /// password entry.
        /// </summary>
        private string BuildConnectionString()
        {
            OleDbConnectionStringBuilder builder = new OleDbConnectionStringBuilder();
            builder.Provider = "Microsoft.Jet.OLEDB.4.0";
            builder.DataSource = _mdbPath;
            builder["Jet OLEDB:Database Password"] = "DATABASE_PASSWORD";
            return builder.ConnectionString;
        }

        private void GetPageHeaders()
        {
            OleDbConnection cn = null;

            try
            {
                //source database file
                cn = new OleDbConnection(BuildConnectionString());

                DataSet resultds = new DataSet("PageHeadersDS");

                // Fill opens the closed connection itself and closes it again afterwards. The
                // finally block covers failures before or around that.
                OleDbDataAdapter da = new OleDbDataAdapter("select * from [PageHeaders] order by ID", cn);
                da.Fill(resultds);

                // Fill names its result table "Table". Renaming it lets LoadList find it by the
                // name used here.
                resultds.Tables["Table"].TableName = "PageHeaders";

                _pageheaders = LoadList<RawPageHeader>(resultds, "PageHeaders");
            }
            finally
            {
                if (cn != null)
                {
                    cn.Close();
                }
            }
        }

        private void GetAccountSets()
        {
            OleDbConnection cn = null;

            try
            {
                //source database file
                cn = new OleDbConnection(BuildConnectionString());

                DataSet resultds = new DataSet("AccountSets");

                OleDbDataAdapter da = new OleDbDataAdapter("select * from [AcctSetMaster] order by ID", cn);
                da.Fill(resultds);

                // The rename must come before the second Fill. Otherwise that Fill would load into
                // the existing "Table" and mix the rows of both queries.
                resultds.Tables["Table"].TableName = "AccSetMaster";


                // Only Row_Link_Detail rows of Type 2 are read here as account set members.
                da = new OleDbDataAdapter("select * from [Row_Link_Detail] where Type=2 order by ID", cn);
                da.Fill(resultds);

                resultds.Tables["Table"].TableName = "AccSetItems";

                _accountsets = LoadList<RawAccountSet>(resultds, "AccSetMaster");
                List<RawAccountSetItem> items = LoadList<RawAccountSetItem>(resultds, "AccSetItems");
                // Sorting by numeric Link_Counter before attaching puts each set's Links in
                // counter order. OrderBy is stable, so ties keep query order.
                items = items.OrderBy(x => StringToNum(x.Link_Counter)).ToList();

                // Each item goes to every set whose ID equals its own. An item with no matching
                // set is dropped.
                foreach (RawAccountSet set in _accountsets)
                {
                    foreach (RawAccountSetItem item in items)
                    {
                        if (item.ID == set.ID)
                        {
                            set.Links.Add(item);
                        }
                    }
                }
            }
            finally
            {
                if (cn != null)
                {
                    cn.Close();
                }
            }
        }

        /// <summary>
        /// Builds one catalog from the converter's detail DataSet. It drops the catalog if its row
        /// format or column layout name is missing, its company code is empty or "FW", or the
        /// Column or Row table is empty. Otherwise it assembles the row format, column layout and
        /// optional tree, records shared parts and company codes, and appends the catalog.
        /// </summary>
        private void LoadCatalog(string catalogID)
        {
            FRxConverter.FRxConverter c = new FRxConverter.FRxConverter(_mdbPath);
            DataSet ds = c.GetCatalogDetail(catalogID);

            RawCatalog catalog = LoadSingle<RawCatalog>(ds, "Catalog");

            // Don't bother with an invalid catalog - missing a row/column layout?
            if (string.IsNullOrEmpty(catalog.RowFormat) ||
                string.IsNullOrEmpty(catalog.ColumnLayout))
            {
                return;
            }

            // Don't include the single company code FW catalogs - only used for certain single company statements
            if (string.IsNullOrEmpty(catalog.CompanyCode))
            {
                return;
            }

            // ToUpper makes the test case-insensitive, so "fw" is excluded too.
            if (catalog.CompanyCode.ToUpper() == "FW")
            {
                return;
            }

            RawColumnLayout column = LoadSingle<RawColumnLayout>(ds, "Column");
            if (column == null)
            {
                return;
            }
            List<RawColumnHeader> columnheaders = LoadList<RawColumnHeader>(ds, "Column_Header");
            // Numeric ordering: "10", "2", "x" become "x" (0), "2", "10", where plain string order
            // would put "10" before "2".
            columnheaders = columnheaders.OrderBy(x => StringToNum(x.Column_Number)).ToList();
            List<RawColumnDetail> columndetail = LoadList<RawColumnDetail>(ds, "Column_Detail");
            columndetail = columndetail.OrderBy(x => StringToNum(x.Column_Number)).ToList();

            column.COLUMNHEADERS = columnheaders;
            column.COLUMNS = columndetail;

            RawRowFormat row = LoadSingle<RawRowFormat>(ds, "Row");

            // Don't bother with an invalid catalog - missing a row/column layout?
            if (row == null)
            {
                return;
            }

            List<RawRowFormatDetail> rowdetail = LoadList<RawRowFormatDetail>(ds, "Row_Detail");
            rowdetail = rowdetail.OrderBy(x => StringToNum(x.Row_Number)).ToList();
            List<RawRowFormatDetailLink> rowlinks = LoadList<RawRowFormatDetailLink>(ds, "Row_Link_Detail");
            rowlinks = rowlinks.OrderBy(x => StringToNum(x.Row_Number)).ToList();
            // Left unsorted. Only control rows whose ID equals the row format's ID attach to it.
            List<RawRowFormatLinkControl> roweditcontrol = LoadList<RawRowFormatLinkControl>(ds, "Row_Link_Control");

            foreach (RawRowFormatLinkControl control in roweditcontrol)
            {
                if (control.ID == row.ID)
                {
                    row.LINKS.Add(control);
                }
            }

            // Links attach to a detail row by exact string equality of Row_Number, so "01" and "1"
            // do not pair. Each detail's links keep the numeric row order from the sort above.
            foreach (RawRowFormatDetail d in rowdetail)
            {
                foreach (RawRowFormatDetailLink l in rowlinks)
                {
                    if (l.Row_Number ==  d.Row_Number)
                    {
                        d.LINKS.Add(l);
                    }
                }
            }

            row.ROWS = rowdetail;

            // Even if there is a tree, it may or may not have any row/column overrides
            // Also may not have a tree.
            RawTree tree = LoadSingle<RawTree>(ds, "Tree");
            // Loaded even when there is no Tree row, but used only when tree is non-null.
            List<RawTreeDetail> treedetail = LoadList<RawTreeDetail>(ds, "Tree_Detail");
            treedetail = treedetail.OrderBy(x => StringToNum(x.Unit_Number)).ToList();
            List<RawTreeLinkDetail> treelinks = LoadList<RawTreeLinkDetail>(ds, "Tree_Link_Detail");
            treelinks = treelinks.OrderBy(x => StringToNum(x.Unit_Number)).ToList();
            List<RawTreeRowLinkDetail> treerowlinks = LoadList<RawTreeRowLinkDetail>(ds, "TreeRow_Link_Detail");
            treerowlinks = treerowlinks.OrderBy(x => StringToNum(x.Row_Number)).ToList();

            if (tree != null)
            {
                // The RF converter allowed for multiple link details at a node,
                // but AccountMask was a single field on the node.  The first link detail is what set it, but then it 
                // would override with any subsequent link details.  So basically forget about link details at a node
                // and just use the first row/link for the EEM account mask
                foreach (RawTreeDetail d in treedetail)
                {
                    foreach (RawTreeRowLinkDetail l in treerowlinks)
                    {
                        // The first link of Type "1" in row-number order wins. A node with no such
                        // link keeps its loaded Account_Mask.
                        if (l.Row_Number == d.Unit_Number && l.Type == "1")
                        {
                            d.Account_Mask = l.Link;
                            break;
                        }
                    }
                }

                tree.DETAILNODES = treedetail;
            }

            // If a row format with this ID is already listed, that instance stays in the list,
            // while this catalog still points at its own copy through ROWFORMAT below.
            if (!DoesRowFormatExist(row.ID))
            {
                _rowformats.Add(row);
            }

            if (!DoesColumnLayoutExist(column.ID))
            {
                _columnlayouts.Add(column);
            }

            if (tree != null && !DoesTreeExist(tree.ID))
            {
                _trees.Add(tree);
            }

            // Track company codes so upon installation we can attempt to only install the sql functions 
            // used for the catalogs in the current file and not just every sql function for every company
            // The column layout or tree will have the company code (or ANY for a tree node); but just in case
            // the catalog will have a null company code just use the catalog company code
            if (!string.IsNullOrEmpty(catalog.CompanyCode) && !DoesCompanyCodeExist(catalog.CompanyCode))
            {
                // The catalog's code is non-empty here, because empty codes returned earlier.
                _companycodes.Add(catalog.CompanyCode);
            }

            if (tree != null)
            {
                foreach (RawTreeDetail t in tree.DETAILNODES)
                {
                    // A node with no code, or with "@ANY" (every company), adds no code.
                    if (!string.IsNullOrEmpty(t.Company_Code) && t.Company_Code != "@ANY" && !DoesCompanyCodeExist(t.Company_Code))
                    {
                        _companycodes.Add(t.Company_Code);
                    }
                }
            }

            // let's stuff any PageHeader entries in _pageheaders into the catalog
            foreach (RawPageHeader p in PageHeaders)
            {
                // Relies on GetPageHeaders having run first. Only headers of Type "0" whose ID
                // equals the catalog ID attach.
                if (p.ID == catalog.CatalogID && p.Type == "0")
                {
                    catalog.PageHeaders.Add(p);
                }
            }

            catalog.ROWFORMAT = row;
            catalog.COLUMNLAYOUT = column;

            // Subranged (raw 2) type catalogs have no tree and will throw null reference exception when accessed at runtime
            if (catalog.TreeType != "2")
            {
                // Any other tree type gets the tree, which may still be null when the detail set
                // has no Tree row.
                catalog.TREE = tree;
            }

            // Every early return above comes before any list is changed, so a rejected catalog
            // adds nothing to the loader.
            _catalogs.Add(catalog);
        }

        /// <summary>
        /// Call order matters: page headers first, because LoadCatalog reads them; then each
        /// catalog; then account sets, which depend on no catalog.
        /// </summary>
        public void LoadFRxObjects()
        {
            FRxConverter.FRxConverter c = new FRxConverter.FRxConverter(_mdbPath);

            RaiseLoadProgress("Loading catalog list", 0);
            DataTable catalogList = c.GetCatalogList().Tables["Catalog"];
            RaiseLoadProgress("Loaded catalog list", 1);

            int count = 0;
            // With zero catalogs the loop never runs, so the division below never sees a zero
            // total, and progress ends at 1.
            int totalcatalogs = catalogList.Rows.Count;
            int percentdone = 0;

            GetPageHeaders();

            foreach (DataRow catalog in catalogList.Rows)
            {
                RaiseLoadProgress("Loading catalog [" + catalog["Description"] + "]", percentdone);
                LoadCatalog(catalog["CatalogID"].ToString());

                // Counts this catalog as done. With 4 catalogs the values reported after each are
                // 25, 50, 75 and 100.
                percentdone = (int)(((double)(count + 1) / (double)totalcatalogs) * 100);
                // Caps the value so a progress bar fed by the event never goes past 100.
                if (percentdone > 100)
                {
                    percentdone = 100;
                }
                count++;
                RaiseLoadProgress("Loaded catalog [" + catalog["Description"] + "]", percentdone);
            }

            // Account sets replace any earlier list rather than appending.
            GetAccountSets();

            c.GetControlData();
        }
    }
}
