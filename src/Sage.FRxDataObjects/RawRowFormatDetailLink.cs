/*
 * Holds one link from a row-format row to its source. Its text fields cover link type, row number,
 * link counter, account range and full account, link bounds, sign, position and modifiers. The
 * fields match RawTreeRowLinkDetail and RawAccountSetItem one for one, but the three are distinct
 * types, so values must be copied across property by property.
 */
using System;

namespace Sage.FRxDataObjects
{
    // {RDL}200     1 gl   300             1  03000003000030000 000000010000001113103                                          0{RDL}
    // {RDL}260last 2rsci 100         1  1 42000002000090000                                   0018988  0{RDL}
    // {RDL}380drev 3wksi 104         1  1 01000003001180000                                   0123112  0{RDL}
    public class RawRowFormatDetailLink
    {
        public string ID { get; set; }
        public string Type { get; set; }
        /// <summary>
        /// Row_Number is text, so joining it to RawRowFormatDetail.Row_Number compares strings
        /// exactly, with no numeric normalization.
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
