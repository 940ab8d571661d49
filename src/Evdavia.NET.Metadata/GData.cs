using System.Data;
using System.Data.OleDb;

namespace Evdavia.NET.Metadata
{
    /// <summary>
    /// Runs SQL on the metadata (SVD) database through OLE DB, on a connection opened for each call.
    /// Values given after the SQL are bound, in order, to its parameters @p0, @p1 and so on.
    /// </summary>
    public class GData
    {
        private readonly string _svdConnectionString;

        public GData(string svdConnectionString)
        {
            _svdConnectionString = svdConnectionString;
        }

        public DataTable GetDataTable(string sql, params object[] values)
        {
            var table = new DataTable();
            using (var cn = new OleDbConnection(_svdConnectionString))
            {
                new OleDbDataAdapter(Command(sql, cn, values)).Fill(table);
            }
            return table;
        }

        /// <summary>The first value of the first row, or null; also runs statements that return no rows.</summary>
        public object GetDataValue(string sql, params object[] values)
        {
            using (var cn = new OleDbConnection(_svdConnectionString))
            {
                cn.Open();
                return Command(sql, cn, values).ExecuteScalar();
            }
        }

        private static OleDbCommand Command(string sql, OleDbConnection cn, object[] values)
        {
            var command = new OleDbCommand(sql, cn);
            for (int i = 0; i < values.Length; i++)
            {
                command.Parameters.AddWithValue("@p" + i, values[i]);
            }
            return command;
        }
    }
}
