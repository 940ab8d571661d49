/*
 * Holds one catalog as plain string properties, plus the row format, column layout and tree
 * objects it refers to, and its page headers. Every string property defaults to null and is stored
 * as given, with no parsing or validation. The three nested objects have public setters and start
 * null. PageHeaders is created with the instance and has no setter, so code fills it by adding
 * entries.
 */
using System.Collections.Generic;

namespace Sage.FRxDataObjects
{
    public class RawCatalog
    {
        public string CatalogName { get; set; }
        public string CatalogID { get; set; }
        public string Description { get; set; }
        public string CompanyCode { get; set; }
        public string ReportType { get; set; }
        public string Spec_Set { get; set; }
        public string PvlOptions { get; set; }
        public string ReptTreeRowFmt { get; set; }
        public string RowFormat { get; set; }
        public string ColumnLayout { get; set; }
        public string TreeType { get; set; }
        public string ReportingTree { get; set; }
        public string DefaultPeriod { get; set; }
        public string DefaultYear { get; set; }
        public string InclFuturePer { get; set; }
        public string PrintZBalCell { get; set; }
        public string PrintZBalRow { get; set; }
        public string PrintGLCode { get; set; }
        public string GLSortNatural { get; set; }
        public string PrintAcctDesc { get; set; }
        public string PrintRowCodes { get; set; }
        public string CombPostUnposted { get; set; }
        public string PrintTotals { get; set; }
        public string MarkUnposted { get; set; }
        public string SubTotalByPeriod { get; set; }
        public string Ranges_By_Segment { get; set; }
        public string TrxDet_For_Amounts { get; set; }
        public string Center_Hdgs_Page { get; set; }
        public string ReportName { get; set; }
        public string BookName { get; set; }
        public string ExportFormulas { get; set; }
        public string SubtotalSegment { get; set; }
        public string AccountFilter { get; set; }
        public string FilterDesc { get; set; }
        public string Parent_Segment { get; set; }
        public string Parent_Value { get; set; }
        public string Account_Mask { get; set; }
        public string DaxActivated { get; set; }
        public string DaxDisplayCalcs { get; set; }
        public string DaxConvertedCurr { get; set; }
        public string SpotRateSource { get; set; }
        public string HistRateSource { get; set; }
        public string DaxTriCurr { get; set; }
        public string ChangeAvgRateCalc { get; set; }
        public string GLSortFullAccount { get; set; }

        /// <summary>
        /// Nothing here ties ROWFORMAT to the RowFormat name string, or COLUMNLAYOUT and TREE to
        /// theirs, so keeping the object and its name consistent is up to whoever sets them.
        /// </summary>
        public RawRowFormat ROWFORMAT { get; set; }
        public RawColumnLayout COLUMNLAYOUT { get; set; }
        public RawTree TREE { get; set; }

        /// <summary>
        /// Initialized at construction so PageHeaders never returns null; an empty list means no
        /// headers were added.
        /// </summary>
        private List<RawPageHeader> _PageHeaders = new List<RawPageHeader>();
        public List<RawPageHeader> PageHeaders
        {
            get
            {
                return _PageHeaders;
            }
        }
    }
}
