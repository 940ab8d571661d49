using System;
using System.Globalization;
using System.Linq;

namespace Evdavia.NET.Metadata
{
    /// <summary>
    /// A data source's connection (connection_info) with its type's format (connection_type), which names
    /// the database: Access, SQL Server, MySQL, Oracle, PostgreSQL, SQLite and so on. The database decides
    /// how the SQL built for it writes names, dates and booleans.
    /// </summary>
    public class Connection : MetadataBase
    {
        internal override string DBTableName
        {
            get { return "connection_info"; }
        }

        private string _tenantCode;

        internal Connection(string svdConnectionString, string tenantCode, int connectionID)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            SetData("select connection_info.*, connection_type.format from connection_info inner join connection_type on connection_type.id = connection_info.connection_type_id where connection_info.id = @p0", connectionID);
        }

        #region Properties

        [MetaDataField("id", typeof(Int32), false, true)]
        public int ID { get; set; }

        [MetaDataField("format", typeof(String))]
        public string Format { get; set; }

        #endregion

        private bool IsAccess
        {
            get { return Format.ToUpperInvariant() == "ACCESS"; }
        }

        public string GetStringValueDelimited(string value)
        {
            return "'" + value.Replace("'", "''") + "'";
        }

        /// <summary>The value as a literal of the ADO data type: numbers as they are, text quoted.</summary>
        public string GetValueSQLStatementPrepared(string value, int adoDataType)
        {
            switch (adoDataType)
            {
                case 8: case 72: case 129: case 130: case 200: case 201: case 202: case 203:
                    return GetStringValueDelimited(value);
                case 7: case 133: case 134: case 135:
                    string date = DateTime.Parse(value, CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
                    return IsAccess ? "#" + date + "#" : "'" + date + "'";
                case 11:
                    bool truth;
                    if (!bool.TryParse(value, out truth))
                    {
                        truth = value.Trim() != "0";
                    }
                    return truth ? (IsAccess ? "-1" : "1") : "0";
                default:
                    return value;
            }
        }

        public string GetTableNameDelimited(string name)
        {
            return GetNameDelimited(name);
        }

        public string GetFieldNameDelimited(string name)
        {
            return GetNameDelimited(name);
        }

        /// <summary>Quotes each part of a dotted name that is not quoted yet.</summary>
        private string GetNameDelimited(string name)
        {
            string open = "[", close = "]";
            switch (Format.ToUpperInvariant())
            {
                case "MYSQL":
                    open = close = "`";
                    break;
                case "ORACLE":
                case "POSTGRESQL":
                    open = close = "\"";
                    break;
            }
            return string.Join(".", name.Split('.').Select(part => part.StartsWith(open) ? part : open + part + close));
        }
    }
}
