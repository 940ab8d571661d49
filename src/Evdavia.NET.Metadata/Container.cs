/*
 * Loads rows of the container table into the row cursor that MetadataBase provides. Rows can be
 * chosen in four ways: all of them by name, one by id, those of one connection, or the one linked
 * to a report. An existing row can also be wrapped. The Expressions property then builds one
 * ContainerExpression for each expression row whose container_id matches this container's ID; each
 * child copies the result table and points at its own row. GetContainerType turns the numeric
 * is_join column into a label, and SQLStatement treats code 3 in the same column as a graphical
 * join.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace Evdavia.NET.Metadata
{
    public class Container : MetadataBase
    {

        internal override string DBTableName
        {
            get { return "container"; }
        }

        private string _tenantCode;


        /// <summary>
        /// Reads every container sorted by name; the cursor starts on the first row, and that row's
        /// fields fill the properties.
        /// </summary>
        internal Container(string svdConnectionString, string tenantCode)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            SetData("select * from [container] order by name");
        }

        internal Container(string svdConnectionString, string tenantCode, int containerID)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            SetData("select * from [container] where id = " + containerID.ToString());
        }

        /// <summary>
        /// Wraps one row that was already fetched; SetData copies that row's table and points the
        /// cursor at the row.
        /// </summary>
        internal Container(string svdConnectionString, DataRow dr, string tenantCode)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
             SetData(dr);
        }

        internal Container(string svdConnectionString, Connection connection, string tenantCode)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            SetData("select * from [container] where connection_info_id = " + connection.ID.ToString() + " order by name");
        }

        /// <summary>
        /// A report's container is stored as a report_entity row of type 1, with the container id
        /// in entity_id. Only the first such row is used, and Rows[0] throws if there is none. The
        /// cast also needs entity_id to be an Int32 column.
        /// </summary>
        internal Container(string svdConnectionString, Report report, string tenantCode) : base(svdConnectionString)
        {
            _tenantCode = tenantCode;

            string sql = "select entity_id from report_entity where report_entity_type_id = 1 and report_id = " + report.ID.ToString();
            DataTable dt = _GData.GetDataTable(sql);

            int reportcontainerid = (int)dt.Rows[0][0];

            SetData("select * from [container] where id = " + reportcontainerid.ToString());
   
        }

        /// <summary>
        /// Maps is_join codes to labels; 4, and any code outside 0 to 5, gives an empty string.
        /// </summary>
        private string GetContainerType(int containerTypeID)
        {
            string type = "";
            switch (containerTypeID)
            {
                case 0:
                    type = "Table";
                    break;
                case 1:
                    type = "Join";
                    break;
                case 2:
                    type = "View";
                    break;
                case 3:
                    type = "Graphical Join";
                    break;
                case 5:
                    type = "SQL Query";
                    break;
            }
            return type;
        }

        #region Properties

        [MetaDataField("id", typeof(Int32), false, true)]
        public int ID { get; set; }

        [MetaDataField("name", typeof(String), true)]
        public string Name { get; set; }

        [MetaDataField("source", typeof(String), true)]
        public string Source { get; set; }

        /// <summary>
        /// Despite the column name, this holds a type code rather than a flag; ContainerType turns
        /// it into text.
        /// </summary>
        [MetaDataField("is_join", typeof(Int32), true)]
        public int ContainerTypeID { get; set; }

        public string ContainerType
        {
            get 
            {
                return GetContainerType(ContainerTypeID); 
            }
        }

        private List<ContainerExpression> _expressions;
        public List<ContainerExpression> Expressions
        {
            get
            {
                // Built once on first read and then cached, so later changes to the expression
                // table are not seen by this instance.
                if (_expressions == null)
                {
                    _expressions = new List<ContainerExpression>();
                    ContainerExpression ce = new ContainerExpression(SVDConnectionString, this, _tenantCode);
                    if (ce.Count > 0)
                    {
                        ce.MoveFirst();
                        // Walks ce from its first row and stops after the row where IsLast is
                        // true. The test is needed because MoveNext does nothing on the last row,
                        // so the loop would otherwise never end.
                        while (true)
                        {
                            ContainerExpression newce = new ContainerExpression(SVDConnectionString, ce.DataRow, _tenantCode);
                            _expressions.Add(newce);

                            if (ce.IsLast)
                            {
                                break;
                            }
                            else
                            {
                                ce.MoveNext();
                            }
                        }
                    }
                }
                return _expressions;
            }
        }

        #endregion
    }
}
