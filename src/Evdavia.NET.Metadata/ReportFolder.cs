/*
 * Loads report folders from the groups table, keeping only groups that have at least one
 * group_detail member of type 1. distinct collapses the many member rows into one row per group.
 * The Reports property then matches the report ids listed for this folder against the rows of a
 * Report object, building one Report per match.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace Evdavia.NET.Metadata
{
    public class ReportFolder : MetadataBase
    {

        internal override string DBTableName
        {
            get { return "groups"; }
        }

        private string _tenantCode;

        internal ReportFolder(string svdConnectionString, string tenantCode)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            // Because of the inner join plus distinct, a group with no type 1 member is left out
            // and a group with several members appears once.
            SetData("select distinct [groups].id, [groups].name from [groups] inner join [group_detail] on [group_detail].[group_id] = [groups].id where member_type = 1 order by [groups].id");
        }

        internal ReportFolder(string svdConnectionString, string tenantCode, Int32 reportFolderID)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            // The group_id filter narrows the result to one folder; distinct again gives one row
            // per group.
            SetData("select distinct [groups].id, [groups].name from [groups] inner join [group_detail] on [group_detail].[group_id] = [groups].id where member_type = 1 and [group_id]=" + reportFolderID.ToString());
        }

        internal ReportFolder(string svdConnectionString, DataRow dr, string tenantCode)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            SetData(dr);
        }

        #region Properties
        
        [MetaDataField("id", typeof(Int32), false,true)]
        public int ID { get { return _ID; } set { _ID = value; } }

        [MetaDataField("name", typeof(String), true)]
        public string Name { get; set; }

        private List<Report> _reports;
        public List<Report> Reports
        {
            get
            {
                // Built once and then cached. For each member_id, the cursor of r is rewound and
                // scanned in full, and every row with a matching ID yields a new Report built from
                // that row. Results therefore follow member_id order, and a member listed twice is
                // added twice. The loop condition only guards against an empty r; the actual exit
                // is the IsLast break.
                if (_reports == null)
                {
                    _reports = new List<Report>();
                    Report r = new Report(SVDConnectionString, _tenantCode);
                    string sql = "select member_id from [group_detail] inner join report on report.id = [group_detail].member_id where member_type = 1 and group_id = " + this.ID.ToString();
                    DataTable dt = _GData.GetDataTable(sql);
                    Report newreport;
                    foreach (DataRow dr in dt.Rows)
                    {
                        r.MoveFirst();
                        while (r.Count > 0)
                        {
                            if (r.ID == (int)dr["member_id"])
                            {
                                newreport = new Report(SVDConnectionString, r.DataRow, _tenantCode);
                                _reports.Add(newreport);
                            }
                            if (r.IsLast)
                            {
                                break;
                            }
                            r.MoveNext();
                        }
                    }
                }
                return _reports;
            }
        }

        private int _ID;
        #endregion




    }
}
