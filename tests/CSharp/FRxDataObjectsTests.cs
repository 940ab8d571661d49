/*
 * Builds a throwaway database from frx_schema.sql and the seeded specs, loads it with
 * FRxObjectLoader and checks what it fills in. That covers catalogs tied to their row format,
 * column layout and tree, plus account sets, company codes, page headers and progress events. The
 * Control row is checked before loading, and the second test edits it on disk to test the version
 * check.
 */
using System.Collections.Generic;
using System.Linq;
using Sage.FRxDataObjects;
using Xunit;

namespace Tests
{
    public class FRxDataObjectsTests
    {
        // Catalog 1 with its row format 4, column layout 7 and tree 9; account set 4 shares the row format's ID.
        private const string Specs = @"
insert into Control values ('6.7', '11027');
insert into Catalog (CatalogID, CatalogName, Description, CompanyCode, Spec_Set, RowFormat, ColumnLayout, TreeType, ReportingTree)
  values (1, 'INC', 'Income statement', 'abc', 'P', 'INCROW', 'INCCOL', 1, 'GEO');
insert into [Row] (ID, Spec_Set, Name) values (3, 'Q', 'INCROW'), (4, 'P', 'INCROW');
insert into Row_Detail (ID, Row_Number, Description, Format_Code, CR_Balance) values
  (4, 200, 'Sales', 0, 1), (4, 100, 'Header', 5, 0), (4, 900, 'Total', 2, 0), (3, 100, 'Other spec set', 0, 0);
insert into Row_Link_Detail (ID, Type, Row_Number, Link_Counter, Range, Link, ToLink, NegSign, Modifier) values
  (4, 1, 200, 2, 1, '4100', '4199', 1, null), (4, 1, 200, 1, 0, '4000', null, 0, null),
  (4, 2, 200, 2, 0, '5000', null, 0, null), (4, 2, 0, 1, 0, '6000', null, 1, '/A');
insert into Row_Link_Control (ID, Name, Type) values (4, 'GL', 1);
insert into [Column] (ID, SpecSet, Name) values (7, 'P', 'INCCOL');
insert into Column_Header (ID, Row_Number, Column_Number, Description) values (7, 1, 2, 'Budget');
insert into Column_Detail (ID, Column_Number, Type, Non_Printing) values (7, 10, 'GL', 0), (7, 2, 'GL', 1), (7, 3, 'DESC', 0);
insert into Tree (ID, Spec_Set, Name) values (9, 'P', 'GEO');
insert into Tree_Detail (ID, Unit_Number, H_Code, Company_Code) values (9, 2, 'East^NY', 'def'), (9, 1, 'East', '@ANY'), (9, 3, 'West', null);
insert into TreeRow_Link_Detail (ID, Type, Row_Number, Link_Counter, Link) values (9, 3, 1, 1, 'X'), (9, 1, 1, 2, '1-&&&&');
insert into AcctSetMaster (ID, Name) values (4, 'SALES');
insert into PageHeaders (ID, Type, HeaderText) values (1, 0, 'Page header for 1'), (1, 1, 'Not the catalog''s'), (2, 0, 'Other catalog');
";

        /// <summary>
        /// Each call makes a separate database from the schema, Specs and any appended statements
        /// and returns its path, so a test can add rows or edit the file on its own.
        /// </summary>
        private static string Database(string sql = "")
        {
            return TestDatabase.Create("frx_schema.sql", Specs + sql);
        }

        [Fact]
        public void LoadFillsCatalogsWithTheirSpecsAccountSetsAndCompanyCodes()
        {
            var loader = new FRxObjectLoader(Database());
            var progress = new List<string>();
            // Subscribed before loading so every status is captured in order.
            loader.LoadProgress += (s, e) => progress.Add(e.Status);
            Assert.True(loader.Control.IsValidForConverter());

            loader.LoadFRxObjects();

            RawCatalog catalog = Assert.Single(loader.Catalogs);
            Assert.Equal("INC", catalog.CatalogName);
            // Sorted by Row_Number (inserted as 200, 100, 900) and taken only from row format 4,
            // whose spec set P matches the catalog's; the row from format 3 in set Q is left out.
            Assert.Equal(new[] { "100", "200", "900" }, catalog.ROWFORMAT.ROWS.Select(r => r.Row_Number));
            // ROWS[1] is row 200, and only its type 1 links attach, in Link_Counter order, so 4000
            // (counter 1) comes before 4100; the 0/1 flags read back as False/True.
            RawRowFormatDetail sales = catalog.ROWFORMAT.ROWS[1];
            Assert.Equal("True", sales.CR_Balance);
            Assert.Equal(new[] { "4000", "4100" }, sales.LINKS.Select(l => l.Link));
            Assert.Equal(new[] { "False", "True" }, sales.LINKS.Select(l => l.NegSign));
            Assert.Equal("Link to General Ledger", Assert.Single(catalog.ROWFORMAT.LINKS).TypeDescription);
            // Numeric order: Column_Number 10, 2, 3 gives 2, 3, 10, where a text sort would put 10
            // first.
            Assert.Equal(new[] { "2", "3", "10" }, catalog.COLUMNLAYOUT.COLUMNS.Select(c => c.Column_Number));
            Assert.Equal("True", catalog.COLUMNLAYOUT.COLUMNS[0].Non_Printing);
            Assert.Equal("Budget", Assert.Single(catalog.COLUMNLAYOUT.COLUMNHEADERS).Description);
            // Units come in Unit_Number order; unit 1 takes the mask from its type 1 link and not
            // the type 3 'X', and units 2 and 3 have no link.
            Assert.Equal(new[] { "1-&&&&", null, null }, catalog.TREE.DETAILNODES.Select(u => u.Account_Mask));
            // The catalog keeps only the type 0 header with its own ID, while the loader lists all
            // three.
            Assert.Equal("Page header for 1", Assert.Single(catalog.PageHeaders).HeaderText);
            Assert.Equal(3, loader.PageHeaders.Count);
            Assert.Same(catalog.ROWFORMAT, Assert.Single(loader.RowFormats));
            Assert.Same(catalog.COLUMNLAYOUT, Assert.Single(loader.ColumnLayouts));
            Assert.Same(catalog.TREE, Assert.Single(loader.Trees));

            RawAccountSet set = Assert.Single(loader.AccountSets);
            // Account set 4 takes the type 2 rows; 6000 sorts first, having both the lower
            // Row_Number and the lower Link_Counter.
            Assert.Equal(new[] { "6000", "5000" }, set.Links.Select(l => l.Link));
            Assert.Equal("/A", set.Links[0].Modifier);
            // The tree's @ANY and null company codes are not collected.
            Assert.Equal(new[] { "abc", "def" }, loader.CompanyCodes);
            Assert.Equal(new[] { "Loading catalog list", "Loaded catalog list", "Loading catalog [Income statement]", "Loaded catalog [Income statement]" }, progress);
        }

        [Fact]
        public void InvalidCatalogsAreSkippedAndOtherVersionsRejected()
        {
            // Catalog 2 has existing specs but company fw and no tree; catalogs 3 and 4 name a
            // missing row format and a missing column layout.
            string path = Database(@"
insert into Catalog (CatalogID, CompanyCode, Spec_Set, RowFormat, ColumnLayout) values
  (2, 'fw', 'P', 'INCROW', 'INCCOL'), (3, 'abc', 'P', 'MISSING', 'INCCOL'), (4, 'abc', 'P', 'INCROW', 'MISSING');");
            var loader = new FRxObjectLoader(path);

            loader.LoadFRxObjects();

            Assert.Equal("1", Assert.Single(loader.Catalogs).CatalogID);
            // Only a new loader sees the edited Control row, and a Minor of 11028 fails the check.
            TestDatabase.Run(path, "update Control set Minor = '11028'");
            Assert.False(new FRxObjectLoader(path).Control.IsValidForConverter());
        }
    }
}
