/*
 * Groups an account set's identifying strings with a list of RawAccountSetItem links.
 */
using System.Collections.Generic;

namespace Sage.FRxDataObjects
{
    public class RawAccountSet
    {
        public string ID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string ProjectCode { get; set; }

        /// <summary>
        /// Created with each instance and exposed without a setter, so Links starts empty, is never
        /// null, and is filled by adding items rather than replacing the list.
        /// </summary>
        private List<RawAccountSetItem> _links = new List<RawAccountSetItem>();
        public List<RawAccountSetItem> Links 
        { 
            get
            {
                return _links;
            }
        }
    }
}
