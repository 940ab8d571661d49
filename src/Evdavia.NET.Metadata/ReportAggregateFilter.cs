/*
 * Loads a report's aggregate filters, which are the report_entity rows of type 7. Each row is
 * joined to expression, so it also carries the filtered expression's source text and data type
 * code. SQLStatement walks these filters to build the HAVING clause, applying AggregatorType to
 * FieldName and adding the operator and value through SQLOperator. Comparator and FilterValue
 * share one backing field: Comparator holds the stored text, while FilterValue resolves it to
 * either a literal or another expression's source.
 */
using System;
using System.Linq;

namespace Evdavia.NET.Metadata
{
    public class ReportAggregateFilter : MetadataBase
    {
        private Report _report;

        internal override string DBTableName
        {
            get { return "report_entity"; }
        }

        /// <summary>
        /// Rows are ordered by sequence_id within the report, and that is the order in which the
        /// HAVING terms are joined.
        /// </summary>
        internal ReportAggregateFilter(Report report)
            : base(report.SVDConnectionString)
       
        {
            _report = report;
            SetData("select expression.source, expression.adType, report_entity.* from report_entity inner join expression on report_entity.entity_id = expression.id where report_entity_type_id = 7 and report_id = " + _report.ID.ToString() + "  order by report_id, sequence_id");

        }

        /// <summary>
        /// Runs the same query narrowed to one report_entity id, so it yields at most one row.
        /// </summary>
        internal ReportAggregateFilter(Report report, Int32 filterID)
            : base(report.SVDConnectionString)
       
        {
            _report = report;
            SetData("select expression.source, expression.adType, report_entity.* from report_entity inner join expression on report_entity.entity_id = expression.id where report_entity_type_id = 7 and report_id = " + _report.ID.ToString() + " and report_entity.id = " + filterID.ToString() + "  order by report_id, sequence_id");
        }


        #region Properties

        [MetaDataField("id", typeof(Int32), false, true)]
        public int ID { get; set; }

        [MetaDataField("name", typeof(String), true)]
        public string Name { get; set; }

        /// <summary>
        /// Comes from expression.source through the join, so Update, which targets report_entity,
        /// does not write it.
        /// </summary>
        [MetaDataField("source", typeof(String))]
        public string FieldName { get; set; }

        [MetaDataField("aggregator", typeof(Int32), true)]
        public int AggregatorID { get; set; }

        public string AggregatorType
        {
            // Maps codes 1 to 5 to SQL aggregate names. For example, AggregatorID 3 with FieldName
            // amount becomes SUM(amount) in the HAVING clause; any other code gives UNKNOWN
            // AGGREGATOR.
            get { switch (AggregatorID)
                {
                    case 1 :
                        return "MAX";
                    case 2:
                        return "MIN";
                    case 3:
                        return "SUM";
                    case 4:
                        return "AVG";
                    case 5: 
                        return "COUNT";
                    default : 
                    return "UNKNOWN AGGREGATOR";
                }
            }
        }

        [MetaDataField("operator_id", typeof(Int32), true)]
        public int OperatorID { get; set; }

        public string Operator
        {
            get
            {
                
                // A new SQLOperator is made on each read; it holds only the id.
                return new SQLOperator(OperatorID).Operator;
            }
        }

        public string OperatorDescription
        {
            get
            {
                return new SQLOperator(OperatorID).OperatorDescription;
            }
        }

        [MetaDataField("comparator", typeof(String), true)]
        public string Comparator { get { return _filtervalue; } set { _filtervalue = value; } } // the value, or the id of the field

        /// <summary>
        /// For filter type 0, the stored comparator is the literal value. For any other type, the
        /// comparator must parse as an integer expression id, and that expression's source is read
        /// from the database on each call. For example, a comparator of 12 returns the source of
        /// expression 12, while text that is not a number makes int.Parse throw.
        /// </summary>
        public string FilterValue // real value or value of field
        {
            get
            {
                if (FilterTypeID == 0)
                    return _filtervalue;

                int expressionID = int.Parse(_filtervalue);
                string sql = "select source from expression where id = " + expressionID.ToString();
                return _GData.GetDataValue(sql).ToString();
            }
            set { _filtervalue = value; }
        }

        [MetaDataField("adType", typeof(Int32))]
        public int FilterValueADODBDataType { get; set; }

        /// <summary>
        /// 0 is a normal filter against a literal and 1 compares against another column;
        /// SQLStatement prepares the value only for type 0.
        /// </summary>
        [MetaDataField("filt_type", typeof(Int32), true)]
        public int FilterTypeID { get; set; }

        public string FilterType
        {
            get
            {
                switch (FilterTypeID)
                {
                    case 0:
                        return "Normal Filter";
                    case 1:
                        return "Column To Column Filter";
                    default:
                        return "UNKNOWN FILTER TYPE";
                }
            }
        }
        
        /// <summary>
        /// Unlike in ReportFilter, these three bool flags are updateable, so Update writes them as
        /// -1 or 0.
        /// </summary>
        [MetaDataField("boolean_or_filter", typeof(bool), true)]
        public bool UseORLogic
        {
            get;
            set;
        }

        [MetaDataField("pre_logic_breaker", typeof(bool), true)]
        public bool UseOpenBracket { get; set; }

        [MetaDataField("suf_logic_breaker", typeof(bool), true)]
        public bool UseCloseBracket { get; set; }

        private string _filtervalue;
        #endregion

    }
}
