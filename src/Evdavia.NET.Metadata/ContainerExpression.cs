/*
 * Reads rows of the expression table: all of them by name, one wrapped row, or those of one
 * container. It exposes the id, the name and the is_raw_field code. IsExcelExpression reports code
 * 2, which SQLStatement writes into the SELECT list as a delimited string instead of plain source
 * text.
 */
using System;
using System.Linq;
using System.Data;

namespace Evdavia.NET.Metadata
{
    public class ContainerExpression : MetadataBase
    {
        internal override string DBTableName
        {
            get { return "expression"; }
        }

        private string _tenantCode;

        internal ContainerExpression(string svdConnectionString, string tenantCode)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            SetData("select * from [expression] order by name");
        }

        internal ContainerExpression(string svdConnectionString, DataRow dr, string tenantCode)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            SetData(dr);
        }

        internal ContainerExpression(string svdConnectionString, Container container, string tenantCode)
            : base(svdConnectionString)
        {
            _tenantCode = tenantCode;
            // Used by Container.Expressions; rows are sorted by name.
            SetData("select * from [expression] where container_id = " + container.ID.ToString() + " order by name");
        }

        #region Properties
        [MetaDataField("id", typeof(Int32), false, true)]
        public int ID { get; set; }

        [MetaDataField("name", typeof(String), true)]
        public string Name { get; set; }

        /// <summary>
        /// Has no updateable flag, so Update never writes this column back.
        /// </summary>
        [MetaDataField("is_raw_field", typeof(Int32))]
        public int FieldExpressionType { get; set; }

        public bool IsExcelExpression
        {
            get
            {
                return FieldExpressionType == 2;
            }
        }
        #endregion
    }
}
