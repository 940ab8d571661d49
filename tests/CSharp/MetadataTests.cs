/*
 * Seeds a database with report metadata and an Orders table, then checks the folders, reports and
 * containers SVDMetadata reads, the SQL that SQLStatement builds from a report's entity rows,
 * writes made through Update, and how Connection quotes values and names per format. The generated
 * statement is also run through GData against the same file, so it is checked both as text and by
 * the rows it returns.
 */
using System.Linq;
using Evdavia.NET.Metadata;
using Xunit;

namespace Tests
{
    public class MetadataTests
    {
        // Report 1 reads table Orders; report 2 a graphical join; report 3 is a union. Folder 5 holds
        // reports 1 and 2 and a member of another type whose id is report 3's.
        private const string Reports = @"
insert into connection_type values (1, 'SQLite');
insert into connection_info (id, connection_type_id) values (1, 1);
insert into container values (10, 'Orders', 'Orders', 0, 1),
  (11, 'Joined', 'a:<:>:Orders:<:>:CustID:<:>:Customers:<:>:ID:<:>:b:<:>:c:<:>:1' || char(13, 10) ||
    'a:<:>:Orders:<:>:Region:<:>:Customers:<:>:Region:<:>:b:<:>:c:<:>:1' || char(13, 10) ||
    'a:<:>:Orders:<:>:ProdID:<:>:Order Products:<:>:ID:<:>:b:<:>:c:<:>:2', 3, 1);
insert into expression values (100, 'Customer', '[Orders].[Customer]', 1, 200, 10), (101, 'Amount', '[Orders].[Amount]', 1, 5, 10),
  (102, 'Double', 'B2*2', 2, 5, 10), (103, 'Region', '[Orders].[Region]', 1, 200, 10);
insert into report values (1, 'Orders by customer', 0), (2, 'Joined', 0), (3, 'Union', -1);
insert into groups values (5, 'Sales reports'), (6, 'Other'), (7, 'Empty');
insert into group_detail values (5, 1, 1), (5, 2, 1), (5, 3, 2), (6, 3, 1);
insert into report_entity (id, report_id, report_entity_type_id, entity_id, sequence_id, operator_id, comparator,
    filt_type, aggregator, boolean_or_filter, pre_logic_breaker, suf_logic_breaker) values
  (1, 1, 1, 10, 0, 0, null, 0, 0, 0, 0, 0), (2, 1, 2, 100, 1, 0, null, 0, 0, 0, 0, 0),
  (3, 1, 2, 101, 2, 0, null, 0, 0, 0, 0, 0), (4, 1, 2, 102, 3, 0, null, 0, 0, 0, 0, 0),
  (5, 1, 3, 100, 1, 1, 'Smith, John', 0, 0, 0, 0, 0), (6, 1, 3, 103, 2, 17, 'East,West', 0, 0, -1, 0, -1),
  (7, 1, 3, 100, 3, 7, '103', 1, 0, 0, -1, -1), (8, 1, 4, 101, 1, 2, '0', 0, 0, 0, 0, 0),
  (9, 1, 7, 101, 1, 2, '1000', 0, 3, 0, 0, 0),
  (10, 2, 1, 11, 0, 0, null, 0, 0, 0, 0, 0), (11, 2, 2, 100, 1, 0, null, 0, 0, 0, 0, 0),
  (12, 1, 3, 100, 4, 10, 'mit', 0, 0, 0, 0, 0), (13, 1, 3, 103, 5, 14, '', 0, 0, -1, 0, 0);
create table Orders (Customer TEXT, Amount INTEGER, Region TEXT);
insert into Orders values ('Smith, John', 2000, 'North'), ('Acme', 50, 'East'), ('Jones', 1500, null);
";

        /// <summary>
        /// Shared by the read-only tests; tests that write or edit build their own copy so this one
        /// stays as seeded.
        /// </summary>
        private static readonly string Path = TestDatabase.Create("metadata_schema.sql", Reports);

        private static SVDMetadata Open(string path = null)
        {
            return new SVDMetadata("Data Source=" + (path ?? Path), "");
        }

        [Fact]
        public void FoldersListTheirReports()
        {
            var folders = Open().ReportFolders;

            // Folder 7 has no members and is not listed.
            Assert.Equal(new[] { "Sales reports", "Other" }, folders.Select(f => f.Name));
            // Folder 5's third member row is of another type and is left out, though report 3 with
            // that id still appears under folder 6.
            Assert.Equal(new[] { 1, 2 }, folders[0].Reports.Select(r => r.ID));
            Assert.Equal(new[] { 3 }, folders[1].Reports.Select(r => r.ID));
        }

        [Fact]
        public void ReportHasItsBaseContainerWithExpressions()
        {
            Container container = Open().ReportFolders[0].Reports[0].Container;

            Assert.Equal(10, container.ID);
            Assert.Equal("Table", container.ContainerType);
            // Listed by name, not by id (101, 100, 102, 103).
            Assert.Equal(new[] { "Amount", "Customer", "Double", "Region" }, container.Expressions.Select(e => e.Name));
            // Double, stored with type 2 and formula B2*2, is the Excel one; in the SELECT it
            // becomes the text literal '=B2*2' and stays out of GROUP BY.
            Assert.Equal(new[] { false, false, true, false }, container.Expressions.Select(e => e.IsExcelExpression));
        }

        [Fact]
        public void SQLStatementBuildsEveryClauseOfAReport()
        {
            var reports = Open().ReportFolders.SelectMany(f => f.Reports).ToList();
            // The single parameter is the Amount entity; setting it to 100 yields the
            // [Orders].[Amount] > 100 condition.
            reports[0].Parameters.Single().Value = "100";

            string sql = new SQLStatement(reports[0]).FullStatement;
            SQLStatement joined = new SQLStatement(reports[1]);
            SQLStatement union = new SQLStatement(reports[2]);

            // Filters follow sequence order. Row 6 joins row 5 with OR and closes their group, row
            // 7 compares two expressions inside its own parentheses, row 12's mit becomes Like
            // '%mit%', row 13 joins with OR as Is Null, and one outer pair wraps everything.
            Assert.Equal("SELECT \r\n[Orders].[Customer],\r\n[Orders].[Amount],\r\n'=B2*2'\r\nFROM Orders" +
                "\r\nWHERE \r\n(([Orders].[Customer] = 'Smith, John'\r\nOR [Orders].[Region] In ('East','West') )" +
                "\r\nAND ([Orders].[Customer] <> [Orders].[Region] )\r\nAND [Orders].[Customer] Like '%mit%'" +
                "\r\nOR [Orders].[Region] Is Null\r\nAND [Orders].[Amount] > 100\r\n)" +
                "\r\nGROUP BY\r\n[Orders].[Customer],\r\n[Orders].[Amount]\r\nHAVING \r\n(SUM([Orders].[Amount]) > 1000\r\n)", sql);
            // AND binds tighter than OR, so Smith, John passes the first group and Jones (null
            // region, 1500) the Is Null branch, while Acme fails Like; both sums exceed 1000.
            // OrderBy removes dependence on row order.
            Assert.Equal(new[] { "Jones", "Smith, John" }, new GData("Data Source=" + Path).GetDataTable(sql).Rows
                .Cast<System.Data.DataRow>().Select(r => (string)r["Customer"]).OrderBy(c => c));
            // The two Orders–Customers lines ending in 1 merge into one INNER JOIN with AND, and
            // the Order Products line ending in 2 becomes a LEFT JOIN.
            Assert.Equal("FROM ([Orders]\r\nINNER JOIN [Customers]\r\n  ON [Orders].[CustID] = [Customers].[ID] AND [Orders].[Region] = [Customers].[Region])" +
                "\r\nLEFT JOIN [Order Products]\r\n  ON [Orders].[ProdID] = [Order Products].[ID]", joined.FROMClause);
            // Report 2 has no filters or aggregates, so these clauses are empty.
            Assert.Equal("", joined.WHEREClause + joined.GROUPBYClause + joined.HAVINGClause);
            // Report 3 is flagged -1, and all its clauses and the full statement come out empty.
            Assert.Equal("", union.SELECTClause + union.FROMClause + union.WHEREClause + union.HAVINGClause + union.FullStatement);
        }

        [Fact]
        public void UpdateWritesTheUpdateableFieldsOfTheRow()
        {
            string path = TestDatabase.Create("metadata_schema.sql", Reports);
            ReportFolder folder = Open(path).ReportFolders[0];
            // The third filter is row 7, whose comparator 103 resolves to the Region expression's
            // formula.
            ReportFilter columnToColumn = folder.Reports[0].Filters[2];
            Assert.Equal("[Orders].[Region]", columnToColumn.FilterValue);

            folder.Name = "Renamed 'folder'";
            folder.Update();
            columnToColumn.Name = "Customer is not region";
            columnToColumn.Update();

            Assert.Equal("Renamed 'folder'", Open(path).ReportFolders[0].Name);
            ReportFilter reread = Open(path).ReportFolders[0].Reports[0].Filters[2];
            Assert.Equal("Customer is not region", reread.Name);
            // Renaming left the filter's value reading back unchanged, and the quoted folder name
            // came back intact.
            Assert.Equal("[Orders].[Region]", reread.FilterValue);
        }

        [Fact]
        public void ConnectionWritesValuesAndNamesAsItsDatabaseDoes()
        {
            string path = TestDatabase.Create("metadata_schema.sql", Reports);
            // Each Connection keeps the format read when it was opened, so sqlite and access still
            // behave as before after the later edits to connection_type.
            Connection sqlite = Open(path).ReportFolders[0].Reports[0].Connection;
            TestDatabase.Run(path, "update connection_type set format = 'Access'");
            Connection access = Open(path).ReportFolders[0].Reports[0].Connection;
            TestDatabase.Run(path, "update connection_type set format = 'MySQL'");
            Connection mysql = Open(path).ReportFolders[0].Reports[0].Connection;

            // A number list passes unchanged, and text is quoted with embedded quotes doubled.
            Assert.Equal("1,2", sqlite.GetValueSQLStatementPrepared("1,2", 3));
            Assert.Equal("'O''Brien'", sqlite.GetValueSQLStatementPrepared("O'Brien", 202));
            // Dates gain a midnight time, quoted here and wrapped in # for Access.
            Assert.Equal("'2024-01-31 00:00:00'", sqlite.GetValueSQLStatementPrepared("2024-01-31", 135));
            Assert.Equal("#2024-01-31 00:00:00#", access.GetValueSQLStatementPrepared("2024-01-31", 7));
            // True becomes 1 here but -1 for Access, and 0 stays 0.
            Assert.Equal(new[] { "1", "-1", "0" }, new[] { sqlite.GetValueSQLStatementPrepared("True", 11),
                access.GetValueSQLStatementPrepared("True", 11), access.GetValueSQLStatementPrepared("0", 11) });
            // A dotted name is split and each part bracketed; MySQL uses backticks and does not
            // double ones already present.
            Assert.Equal("[dbo].[Order Products]", sqlite.GetTableNameDelimited("dbo.Order Products"));
            Assert.Equal("`Orders`.`ID`", mysql.GetTableNameDelimited("Orders") + "." + mysql.GetFieldNameDelimited("`ID`"));
        }
    }
}
