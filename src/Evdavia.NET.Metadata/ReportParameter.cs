using System;
using System.Data;

namespace Evdavia.NET.Metadata
{
    /// <summary>A report's run-time condition; Value starts as the stored comparator and a caller may set it.</summary>
    public class ReportParameter : MetadataBase
    {
        internal override string DBTableName
        {
            get { return "report_entity"; }
        }

        internal ReportParameter(string svdConnectionString, DataRow dr)
            : base(svdConnectionString)
        {
            SetData(dr);
        }

        #region Properties

        [MetaDataField("source", typeof(String))]
        public string FieldName { get; set; }

        [MetaDataField("adType", typeof(Int32))]
        public int FieldADODBDataType { get; set; }

        [MetaDataField("operator_id", typeof(Int32))]
        public int OperatorID { get; set; }

        public string Operator
        {
            get { return new SQLOperator(OperatorID).Operator; }
        }

        [MetaDataField("comparator", typeof(String))]
        public string Value { get; set; }

        [MetaDataField("boolean_or_filter", typeof(bool))]
        public bool UseORLogic { get; set; }

        [MetaDataField("pre_logic_breaker", typeof(bool))]
        public bool UseOpenBracket { get; set; }

        [MetaDataField("suf_logic_breaker", typeof(bool))]
        public bool UseCloseBracket { get; set; }

        #endregion
    }
}
