using System.Collections.Generic;

namespace Sage.FRxConversionAssistant.SupportingObjects
{
    /// <summary>
    /// A column of the target workbook's column set as the assistant offers it: the column's Name
    /// as its ID, and a name without the calculator's delimiters.
    /// </summary>
    public class ConversionAssistantGenieColumn
    {
        public string GenieColumnID { get; set; }

        public string AssistantName { get; set; }
    }

    /// <summary>
    /// What the column layout needs to know of the target workbook.
    /// </summary>
    public class ConversionAssistantSettings
    {
        public string SageIntelligenceProductName { get; set; }

        public ConversionAssistantGenieColumn AccountNumberColumn { get; set; }

        public ConversionAssistantGenieColumn AccountDescriptionColumn { get; set; }

        public IEnumerable<ConversionAssistantGenieColumn> MeasureColumns { get; set; }
    }
}
