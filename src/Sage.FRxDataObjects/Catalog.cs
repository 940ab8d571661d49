namespace Sage.FRxDataObjects
{
    /// <summary>
    /// Internal class with the same settings fields as RawCatalog, but without its ID, name,
    /// description, spec set or child objects.
    /// </summary>
    class Catalog
    {
        //sample line - {08193` 1                    Book        B<{Q0001`       1    Normal           PV`PRO<{RF`Q#{CL}CL_Logic{CL}{TD}TD_Geography{TD}{LC}{LC}
        public string CompanyCode { get; set; }
        public string ReportType { get; set; }
        public string PvlOptions { get; set; }
        public string ReptTreeRowFmt { get; set; }
        public string RowFormat { get; set; }
        public string ColumnLayout { get; set; }

        // ** the following lines appear to be optional, since they are included in the PvlOptions value for FRx
        public string TreeType { get; set; }
        /// <summary>
        /// The fields from here down have no initializer and stay null when the line does not
        /// supply them, so readers must allow for null.
        /// </summary>
        public string ReportingTree { get; set; }
        public string DefaultPeriod { get; set; }
        public string DefaultYear { get; set; }
        public string InclFuturePer { get; set; }       //not present in GL catalogs, used to test for existence of the next line in the very odd instance that there is no PvlOptions line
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
    }
}
