/*
 * Holds one row link attached to a reporting tree. It has the same thirteen string fields as
 * RawRowFormatDetailLink but is a separate type.
 */
using System;

namespace Sage.FRxDataObjects
{
    // {TRLD}41>5    1 gl  390      1               1 00000000 000000010000001113152  0TRLD
    public class RawTreeRowLinkDetail
    {
        public string ID { get; set; }
        public string Type { get; set; }
        /// <summary>
        /// Row_Number and Link_Counter are text, so sorting by them is lexical: "10" comes before
        /// "9" unless they are converted first.
        /// </summary>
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
