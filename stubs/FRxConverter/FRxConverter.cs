// Stand-in for the outside FRxConverter component, which hands the specs of an FRx database to the
// loader as DataSets. It reads the tables of frx_schema.sql from the SQLite file that replaces the
// database, through the OleDb stand-in. A catalog's RowFormat, ColumnLayout and ReportingTree name
// the Row, Column and Tree of its spec set; their ID keys the detail tables.
using System.Data;
using System.Data.OleDb;

namespace FRxConverter
{
    public class FRxConverter
    {
        private const string ColumnIDs = "(select k.ID from [Column] k inner join Catalog c on k.Name = c.ColumnLayout and k.SpecSet = c.Spec_Set where c.CatalogID = @catalogID)";
        private const string RowIDs = "(select r.ID from [Row] r inner join Catalog c on r.Name = c.RowFormat and r.Spec_Set = c.Spec_Set where c.CatalogID = @catalogID)";
        private const string TreeIDs = "(select t.ID from Tree t inner join Catalog c on t.Name = c.ReportingTree and t.Spec_Set = c.Spec_Set where c.CatalogID = @catalogID)";

        private readonly string _mdbPath;

        public FRxConverter(string mdbPath)
        {
            _mdbPath = mdbPath;
        }

        public DataSet GetControlData()
        {
            return Read(null, "Control", "select * from Control");
        }

        public DataSet GetCatalogList()
        {
            return Read(null, "Catalog", "select * from Catalog order by CatalogID");
        }

        /// <summary>The catalog and the records it names; every table is there, even when empty.</summary>
        public DataSet GetCatalogDetail(string catalogID)
        {
            return Read(catalogID,
                "Catalog", "select * from Catalog where CatalogID = @catalogID",
                "Column", "select * from [Column] where ID in " + ColumnIDs,
                "Column_Header", "select * from Column_Header where ID in " + ColumnIDs,
                "Column_Detail", "select * from Column_Detail where ID in " + ColumnIDs,
                "Row", "select * from [Row] where ID in " + RowIDs,
                "Row_Detail", "select * from Row_Detail where ID in " + RowIDs,
                // Type 2 lines are account set items, whose ID is an account set's.
                "Row_Link_Detail", "select * from Row_Link_Detail where Type <> 2 and ID in " + RowIDs + " order by Row_Number, Link_Counter",
                "Row_Link_Control", "select * from Row_Link_Control where ID in " + RowIDs,
                "Tree", "select * from Tree where ID in " + TreeIDs,
                "Tree_Detail", "select * from Tree_Detail where ID in " + TreeIDs,
                "Tree_Link_Detail", "select * from Tree_Link_Detail where ID in " + TreeIDs,
                "TreeRow_Link_Detail", "select * from TreeRow_Link_Detail where ID in " + TreeIDs + " order by Row_Number, Link_Counter");
        }

        /// <summary>Fills one table per name and query pair; @catalogID is bound to the given catalog.</summary>
        private DataSet Read(string catalogID, params string[] namesAndQueries)
        {
            var builder = new OleDbConnectionStringBuilder();
            builder.DataSource = _mdbPath;
            var cn = new OleDbConnection(builder.ConnectionString);
            var ds = new DataSet();
            try
            {
                for (int i = 0; i < namesAndQueries.Length; i += 2)
                {
                    var command = new OleDbCommand(namesAndQueries[i + 1], cn);
                    command.Parameters.AddWithValue("@catalogID", catalogID);
                    new OleDbDataAdapter(command).Fill(ds);
                    ds.Tables["Table"].TableName = namesAndQueries[i];
                }
            }
            finally
            {
                cn.Close();
            }
            return ds;
        }
    }
}
