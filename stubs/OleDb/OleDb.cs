// Stand-in for the Jet OLE DB provider (System.Data.OleDb), which cannot run here. It holds only the
// members that the project calls and reads a SQLite file, with the tables of the Access database,
// through Microsoft.Data.Sqlite. "Data Source" is the file's path; other keys, such as the Jet
// database password, are ignored. Declared column types come back as Jet gave them: INTEGER as
// Int32, Yes/No (BIT) as Boolean, NULL as DBNull.
using System.Data.Common;
using Microsoft.Data.Sqlite;

namespace System.Data.OleDb
{
    public class OleDbConnectionStringBuilder : DbConnectionStringBuilder
    {
        public string Provider
        {
            get { return this["Provider"] as string; }
            set { this["Provider"] = value; }
        }

        public string DataSource
        {
            get { return this["Data Source"] as string; }
            set { this["Data Source"] = value; }
        }
    }

    public class OleDbConnection : IDisposable
    {
        internal readonly SqliteConnection Connection;

        public OleDbConnection(string connectionString)
        {
            var jet = new OleDbConnectionStringBuilder { ConnectionString = connectionString };
            var sqlite = new SqliteConnectionStringBuilder { DataSource = jet.DataSource, Mode = SqliteOpenMode.ReadWrite };
            Connection = new SqliteConnection(sqlite.ToString());
        }

        public void Open() { Connection.Open(); }

        public void Close() { Connection.Close(); }

        public void Dispose() { Connection.Dispose(); }
    }

    public class OleDbCommand
    {
        private readonly SqliteCommand _command;
        private readonly OleDbConnection _connection;

        public OleDbCommand(string commandText, OleDbConnection connection)
        {
            _connection = connection;
            _command = new SqliteCommand(commandText, connection.Connection);
        }

        public SqliteParameterCollection Parameters { get { return _command.Parameters; } }

        /// <summary>First value of the first row, or null; runs statements that return no rows too.</summary>
        public object ExecuteScalar()
        {
            var table = new DataTable();
            Fill(table);
            return table.Rows.Count > 0 ? table.Rows[0][0] : null;
        }

        /// <summary>Appends the rows to the table, adding the columns it lacks; opens and closes a closed connection.</summary>
        internal int Fill(DataTable table)
        {
            bool wasClosed = _connection.Connection.State == ConnectionState.Closed;
            if (wasClosed) _connection.Open();
            try
            {
                using (SqliteDataReader reader = _command.ExecuteReader())
                {
                    var columns = new DataColumn[reader.FieldCount];
                    for (int i = 0; i < columns.Length; i++)
                    {
                        columns[i] = table.Columns[reader.GetName(i)]
                            ?? table.Columns.Add(reader.GetName(i), JetType(reader.GetDataTypeName(i)));
                    }

                    int count = 0;
                    for (; reader.Read(); count++)
                    {
                        DataRow row = table.NewRow();
                        for (int i = 0; i < columns.Length; i++)
                        {
                            row[columns[i]] = reader.GetValue(i);
                        }
                        table.Rows.Add(row);
                    }
                    return count;
                }
            }
            finally
            {
                if (wasClosed) _connection.Close();
            }
        }

        /// <summary>The type Jet gives a column of this declared (or, for expressions, stored) type.</summary>
        private static Type JetType(string declaredType)
        {
            switch (declaredType.ToUpperInvariant())
            {
                case "INT": case "INTEGER": case "LONG": case "SMALLINT": case "COUNTER":
                    return typeof(int);
                case "BIT": case "BOOLEAN": case "YESNO":
                    return typeof(bool);
                case "REAL": case "DOUBLE": case "FLOAT":
                    return typeof(double);
                case "CURRENCY": case "DECIMAL": case "NUMERIC":
                    return typeof(decimal);
                case "DATE": case "DATETIME":
                    return typeof(DateTime);
                case "BLOB":
                    return typeof(byte[]);
                default:
                    return typeof(string);
            }
        }
    }

    public class OleDbDataAdapter
    {
        private readonly OleDbCommand _selectCommand;

        public OleDbDataAdapter(OleDbCommand selectCommand)
        {
            _selectCommand = selectCommand;
        }

        public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection)
            : this(new OleDbCommand(selectCommandText, selectConnection))
        {
        }

        /// <summary>Fills the table named "Table", which it creates even when no row comes back.</summary>
        public int Fill(DataSet dataSet)
        {
            return _selectCommand.Fill(dataSet.Tables["Table"] ?? dataSet.Tables.Add("Table"));
        }

        public int Fill(DataTable dataTable)
        {
            return _selectCommand.Fill(dataTable);
        }
    }
}
