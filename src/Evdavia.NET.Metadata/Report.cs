using System;
using System.Collections.Generic;
using System.Data;

namespace Evdavia.NET.Metadata
{
    public class Report : MetadataBase
    {
        internal override string DBTableName
        {
            get { return "report"; }
        }

        private string _tenantCode;

        internal Report(string svdConnectionString, string tenantCode)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            SetData("select * from [report] order by id");
        }

        internal Report(string svdConnectionString, DataRow dr, string tenantCode)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            SetData(dr);
        }

        #region Properties

        [MetaDataField("id", typeof(Int32), false, true)]
        public int ID { get; set; }

        [MetaDataField("is_union", typeof(bool))]
        public bool IsUnionReport { get; set; }

        private Container _container;
        /// <summary>The report's base container (report_entity type 1).</summary>
        public Container Container
        {
            get { return _container ?? (_container = new Container(SVDConnectionString, this, _tenantCode)); }
        }

        private Connection _connection;
        /// <summary>The connection of the base container.</summary>
        public Connection Connection
        {
            get { return _connection ?? (_connection = new Connection(SVDConnectionString, _tenantCode, (int)Container.DataRow["connection_info_id"])); }
        }

        private List<ReportFilter> _filters;
        /// <summary>The WHERE filters (report_entity type 3) in sequence.</summary>
        public List<ReportFilter> Filters
        {
            get { return _filters ?? (_filters = EachRow(new ReportFilter(this), f => new ReportFilter(this, f.ID))); }
        }

        private List<ReportAggregateFilter> _aggregateFilters;
        /// <summary>The HAVING filters (report_entity type 7) in sequence.</summary>
        public List<ReportAggregateFilter> AggregateFilters
        {
            get { return _aggregateFilters ?? (_aggregateFilters = EachRow(new ReportAggregateFilter(this), f => new ReportAggregateFilter(this, f.ID))); }
        }

        private List<ReportParameter> _parameters;
        /// <summary>
        /// The run-time parameters (report_entity type 4) in sequence, built once so that the Value a
        /// caller sets is the one SQLStatement reads.
        /// </summary>
        public List<ReportParameter> Parameters
        {
            get
            {
                if (_parameters == null)
                {
                    _parameters = new List<ReportParameter>();
                    DataTable dt = _GData.GetDataTable("select expression.source, expression.adType, report_entity.* from report_entity inner join expression on report_entity.entity_id = expression.id where report_entity_type_id = 4 and report_id = @p0 order by sequence_id", ID);
                    foreach (DataRow dr in dt.Rows)
                    {
                        _parameters.Add(new ReportParameter(SVDConnectionString, dr));
                    }
                }
                return _parameters;
            }
        }

        #endregion
    }
}
