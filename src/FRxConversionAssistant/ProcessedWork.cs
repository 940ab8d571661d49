using System.Collections.Generic;

namespace FRxConversionAssistant
{
    /// <summary>
    /// A file of saved work: the processed row format and column layout of one catalog.
    /// </summary>
    public class ProcessedWork
    {
        public ProcessedRowFormat RowFormat { get; set; }

        public ProcessedColumnLayout ColumnLayout { get; set; }
    }

    /// <summary>
    /// The saved choices for one row of a row format.
    /// </summary>
    public class ProcessedRowFormatItem
    {
        public ProcessedRowFormatItem()
        {
            this.LinkedAccounts = new List<AccountInfo>();
            this.ProperLinkedAccounts = new List<AccountInfo>();
        }

        public bool ConvertRow { get; set; }

        public List<AccountInfo> LinkedAccounts { get; set; }

        public List<AccountInfo> ProperLinkedAccounts { get; set; }

        public string RelatedRows { get; set; }

        public string RowNumber { get; set; }

        public string SwitchSign { get; set; }
    }

    /// <summary>
    /// The saved mappings of a column layout.
    /// </summary>
    public class ProcessedColumnLayout
    {
        public ProcessedColumnLayout()
        {
            this.ProcessedColumns = new List<ProcessedColumnLayoutItem>();
        }

        public string ColumnLayoutID { get; set; }

        public string ColumnLayoutName { get; set; }

        public List<ProcessedColumnLayoutItem> ProcessedColumns { get; set; }
    }

    /// <summary>
    /// The mapping of one column: a workbook column (GenieColumnName) or a calculation.
    /// </summary>
    public class ProcessedColumnLayoutItem
    {
        public string ColumnNumber { get; set; }

        public string GenieColumnName { get; set; }

        public string GenieCalculation { get; set; }

        public string GUICalculation { get; set; }
    }
}
