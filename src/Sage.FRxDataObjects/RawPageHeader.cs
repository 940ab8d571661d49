/*
 * Holds one page header entry's type, row and column position, text and font number, all as
 * unvalidated strings.
 */
using System;

namespace Sage.FRxDataObjects
{
    //EXAMPLE {PH}Q(!!!)                                                              0000`-1`0
    public class RawPageHeader
    {
        public string ID { get; set; }
        public string Type { get; set; }
        public string RowNo { get; set; }
        public string ColNo { get; set; }
        public string HeaderText { get; set; }
        public string Font_No { get; set; }
    }
}
