-- FRx database as a SQLite file (stands in for the Access database): sqlite3 frx.db < frx_schema.sql
-- Column names are the loader's property names. BIT columns are Yes/No fields and read "True"/"False".
-- Catalog.RowFormat, ColumnLayout and ReportingTree name a Row, Column and Tree of the same spec set.
CREATE TABLE Control (Major TEXT, Minor TEXT);
CREATE TABLE Catalog (CatalogID INTEGER PRIMARY KEY, CatalogName TEXT, Description TEXT, CompanyCode TEXT,
  ReportType TEXT, Spec_Set TEXT, PvlOptions TEXT, ReptTreeRowFmt TEXT, RowFormat TEXT, ColumnLayout TEXT,
  TreeType INTEGER, ReportingTree TEXT, DefaultPeriod TEXT, DefaultYear TEXT, InclFuturePer TEXT,
  PrintZBalCell TEXT, PrintZBalRow TEXT, PrintGLCode TEXT, GLSortNatural TEXT, PrintAcctDesc TEXT,
  PrintRowCodes TEXT, CombPostUnposted TEXT, PrintTotals TEXT, MarkUnposted TEXT, SubTotalByPeriod TEXT,
  Ranges_By_Segment TEXT, TrxDet_For_Amounts TEXT, Center_Hdgs_Page TEXT, ReportName TEXT, BookName TEXT,
  ExportFormulas TEXT, SubtotalSegment TEXT, AccountFilter TEXT, FilterDesc TEXT, Parent_Segment TEXT,
  Parent_Value TEXT, Account_Mask TEXT, DaxActivated TEXT, DaxDisplayCalcs TEXT, DaxConvertedCurr TEXT,
  SpotRateSource TEXT, HistRateSource TEXT, DaxTriCurr TEXT, ChangeAvgRateCalc TEXT, GLSortFullAccount TEXT);
-- Page headers: ID is the catalog's; Type 0 belongs to the catalog itself.
CREATE TABLE PageHeaders (ID INTEGER, Type INTEGER, RowNo INTEGER, ColNo INTEGER, HeaderText TEXT, Font_No INTEGER);
CREATE TABLE [Column] (ID INTEGER PRIMARY KEY, SpecSet TEXT, Name TEXT, Description TEXT, Heading TEXT, DAXActivate TEXT);
-- Row_Number 1 to 4.
CREATE TABLE Column_Header (ID INTEGER, Row_Number INTEGER, Column_Number INTEGER, Start_Column INTEGER,
  End_Column INTEGER, Description TEXT);
CREATE TABLE Column_Detail (ID INTEGER, Column_Number INTEGER, Header TEXT, Type TEXT, Actual_Budget TEXT,
  Year_Code TEXT, Period_Code TEXT, Cur_YTD TEXT, Formula TEXT, Column_Filter TEXT, Currency_Filter TEXT,
  Reporting_Unit TEXT, Balance_Sheet TEXT, Chg_Sign_If_CR BIT, Natural_Amount BIT, Suppress_UnderScore BIT,
  Suppress_Totals BIT, Suppress_Details BIT, Debits_Only BIT, Credits_Only BIT, Period_Adj_Only BIT,
  Exclude_Period_Adj BIT, Posted_Trans_Only BIT, Unposted_Trans_Only BIT, Account_Filter TEXT,
  fasb52_curr_code TEXT, fasb52_rate_type TEXT, col_type TEXT, book_code TEXT, bucket_code TEXT, curr_code TEXT,
  CurrDisplayText TEXT, ConversionSubtype TEXT, Column_Width INTEGER, Extra_Spaces_Before INTEGER,
  Format_Mask TEXT, Print_Control TEXT, Non_Printing BIT, P_B_Comparison_Op TEXT, Suppress_If_Zero BIT,
  SuppressRounding BIT, Column_Restrictions TEXT, CurrencyDisplay TEXT, Start_Date TEXT, End_Date TEXT,
  Justification INTEGER);
CREATE TABLE [Row] (ID INTEGER PRIMARY KEY, Spec_Set TEXT, Name TEXT, Description TEXT, Calc_Base_Row TEXT,
  Total_Asset_Row TEXT, Total_LiabEq_Row TEXT);
-- Format_Code 0 to 23.
CREATE TABLE Row_Detail (ID INTEGER, Row_Number INTEGER, Row_Label TEXT, Description TEXT, Format_Code INTEGER,
  Related_Rows TEXT, CR_Balance BIT, Column_Range TEXT, Currency_Format TEXT, Debits_Only BIT, Credits_Only BIT);
-- Link lines of a row format (ID = Row.ID), and with Type 2 the items of an account set (ID = AcctSetMaster.ID).
CREATE TABLE Row_Link_Detail (ID INTEGER, Type INTEGER, Row_Number INTEGER, Link_Counter INTEGER, Range BIT,
  Full_Account TEXT, Link TEXT, ToLink TEXT, NegSign BIT, Position INTEGER, Modifier TEXT,
  AttributeCategory TEXT, ParentModifier TEXT);
-- Link columns of a row format; Type 1 to 5: general ledger, row format, worksheet, both, XBRL.
CREATE TABLE Row_Link_Control (ID INTEGER, Name TEXT, Type INTEGER, Description TEXT, GL_Year TEXT, Position INTEGER);
CREATE TABLE AcctSetMaster (ID INTEGER PRIMARY KEY, Name TEXT, Description TEXT, ProjectCode TEXT);
CREATE TABLE Tree (ID INTEGER PRIMARY KEY, Spec_Set TEXT, Name TEXT, Description TEXT, Automatic_Update BIT,
  Parent_Segment TEXT, Parent_Value TEXT, Account_Mask TEXT);
-- H_Code parts are joined by ^; Company_Code @ANY stands for every company.
CREATE TABLE Tree_Detail (ID INTEGER, Unit_Number INTEGER, H_Code TEXT, Company_Code TEXT, Unit_Code TEXT,
  Description TEXT, Informal_Description TEXT, Account_Mask TEXT, Rollup_Percent TEXT,
  International_Format TEXT, Currency_Code TEXT, CurrDisplayText TEXT, DaxTriCurr TEXT);
CREATE TABLE Tree_Link_Detail (ID INTEGER, Unit_Number INTEGER, Link_Number INTEGER, Row_Format_Name TEXT,
  Row_Format_ID INTEGER, Row_Format_Link TEXT);
-- Link lines of a tree's units (ID = Tree.ID, Row_Number = Unit_Number); Type 1 sets the unit's account mask.
CREATE TABLE TreeRow_Link_Detail (ID INTEGER, Type INTEGER, Row_Number INTEGER, Link_Counter INTEGER, Range BIT,
  Full_Account TEXT, Link TEXT, ToLink TEXT, NegSign BIT, Position INTEGER, Modifier TEXT,
  AttributeCategory TEXT, ParentModifier TEXT);
