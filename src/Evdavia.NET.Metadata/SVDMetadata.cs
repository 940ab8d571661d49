using System.Collections.Generic;

namespace Evdavia.NET.Metadata
{
    /// <summary>The entry to a metadata (SVD) database: lists its report folders.</summary>
    public class SVDMetadata
    {
        private string _svdConnectionString;
        private string _tenantCode;

        public SVDMetadata(string svdConnectionString, string tenantCode)
        {
            _svdConnectionString = svdConnectionString;
            _tenantCode = tenantCode;
        }

        private List<ReportFolder> _reportFolders;
        /// <summary>The folders that hold reports, by id.</summary>
        public List<ReportFolder> ReportFolders
        {
            get
            {
                return _reportFolders ?? (_reportFolders = MetadataBase.EachRow(new ReportFolder(_svdConnectionString, _tenantCode),
                    f => new ReportFolder(_svdConnectionString, f.DataRow, _tenantCode)));
            }
        }
    }
}
