/*
 * Holds one reporting tree unit: its number, codes, descriptions, account mask, rollup percent and
 * currency settings, all as strings.
 */
namespace Sage.FRxDataObjects
{
    // {TLD}1  1  000     18994937proPRO1: Product Sales -----}TLD
    public class RawTreeDetail
    {
        public string ID { get; set; }
        public string Unit_Number { get; set; }
        public string H_Code { get; set; }
        public string Company_Code { get; set; }
        public string Unit_Code { get; set; }
        public string Description { get; set; }
        public string Informal_Description { get; set; }
        public string Account_Mask { get; set; }
        /// <summary>
        /// Rollup_Percent is text, so any arithmetic needs a conversion that handles empty or
        /// non-numeric values.
        /// </summary>
        public string Rollup_Percent { get; set; }
        public string International_Format { get; set; }
        public string Currency_Code { get; set; }
        public string CurrDisplayText { get; set; }
        public string DaxTriCurr { get; set; }
    }
}
