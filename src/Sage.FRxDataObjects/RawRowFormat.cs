using System.Collections.Generic;

namespace Sage.FRxDataObjects
{
    //Sample line: "RO>2P  Properties           00000000000000000000000000000000000000000000000000000000002 2002010020020400"
    //RO {Spec Set} {Name With Spaces}  {Description With Spaces}  {Calc Base Row}{TAR: Total Asset Row}{TLER: Total Liability/Equity Row}
    public class RawRowFormat
    {
        /// <summary>
        /// Every field is kept as the raw text sliced from the catalog line, so numeric-looking
        /// values such as row numbers keep their zero padding and are not parsed here.
        /// </summary>
        public string ID { get; set; }
        public string Spec_Set { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string Calc_Base_Row { get; set; }
        public string Total_Asset_Row { get; set; }
        public string Total_LiabEq_Row { get; set; }

        /// <summary>
        /// The list is created with the object and the property has no setter, so LINKS is never
        /// null and callers add links instead of replacing the list.
        /// </summary>
        private List<RawRowFormatLinkControl> _LINKS = new List<RawRowFormatLinkControl>();
        public List<RawRowFormatLinkControl> LINKS
        {
            get
            {
                return _LINKS;
            }
        }

        /// <summary>
        /// ROWS has no initializer, so it stays null until the loader assigns a list.
        /// </summary>
        public List<RawRowFormatDetail> ROWS { get; set; }
    }
}
