using System;

namespace Sage.FRxDataObjects
{
    // {AS}USD_RevCODesc USD_Revenue: Consolidated -GLRevenue                                       0}ASA3B   1  gl    401001                        1 1  0 00000000 000000000000000123044  0{AS}
    public class RawAccountSetItem
    {
        /// <summary>
        /// The table it is read from says link detail, but the type is named RawAccountSetItem, and
        /// RawAccountSet.Links holds it. Its fields match the row format and tree link records, and
        /// all are kept as raw text.
        /// </summary>
        public string ID { get; set; }
        public string Type { get; set; }
        public string Row_Number { get; set; }
        public string Link_Counter { get; set; }
        public string Range { get; set; }
        public string Full_Account { get; set; }
        public string Link { get; set; }
        public string ToLink { get; set; }
        public string NegSign { get; set; }
        public string Position { get; set; }
        public string Modifier { get; set; }
        public string AttributeCategory { get; set; }
        public string ParentModifier { get; set; }
    }
}
