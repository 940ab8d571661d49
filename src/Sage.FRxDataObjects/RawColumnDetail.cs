/*
 * Describes one column of a column layout as a flat set of string fields. The fields cover the
 * data the column draws on, how it filters amounts and how it prints. Every value stays text,
 * including numeric-looking ones such as widths, codes and dates, so consumers must convert and
 * check them. The class has no constructor or behavior, so each property is null until set.
 */
using System;

namespace Sage.FRxDataObjects
{
    /*
    {CD}}01{CD}25631          YTD Actual                                                     2002020 2001063CYC00000000 DEBITS                                                                            }CD}
     
    {CD}}02{CD}25632          YTD Budget                                                     2002020020021CYB00000000                                                                                     }CD}

    {CD}}03{CD}26646          Variance From Budget                                           26{CD}
    */

    public class RawColumnDetail
    {
        public string ID { get; set; }
        /// <summary>
        /// Kept as text, so matching it against RawColumnHeader.Column_Number or a column range is
        /// an exact string comparison unless converted first: "1" and "01" do not match.
        /// </summary>
        public string Column_Number { get; set; }
        public string Header { get; set; }
        public string Type { get; set; }
        public string Actual_Budget { get; set; }
        public string Year_Code { get; set; }
        public string Period_Code { get; set; }
        public string Cur_YTD { get; set; }
        /// <summary>
        /// The formula is held as text and is neither evaluated nor checked here.
        /// </summary>
        public string Formula { get; set; }
        public string Column_Filter { get; set; }
        public string Currency_Filter { get; set; }
        public string Reporting_Unit { get; set; }
        public string Balance_Sheet { get; set; }
        public string Chg_Sign_If_CR { get; set; }
        public string Natural_Amount { get; set; }
        public string Suppress_UnderScore { get; set; }
        public string Suppress_Totals { get; set; }
        public string Suppress_Details { get; set; }
        /// <summary>
        /// Debits_Only and Credits_Only are independent strings, so nothing prevents both from
        /// being set at once; the same holds for the paired posted and unposted flags below.
        /// </summary>
        public string Debits_Only { get; set; }
        public string Credits_Only { get; set; }
        public string Period_Adj_Only { get; set; }
        public string Exclude_Period_Adj { get; set; }
        public string Posted_Trans_Only { get; set; }
        public string Unposted_Trans_Only { get; set; }
        /// <summary>
        /// Account_Filter is kept apart from Column_Filter and Currency_Filter, and each is stored
        /// as given.
        /// </summary>
        public string Account_Filter { get; set; }
        public string fasb52_curr_code { get; set; }
        public string fasb52_rate_type { get; set; }
        public string col_type { get; set; }
        public string book_code { get; set; }
        public string bucket_code { get; set; }
        public string curr_code { get; set; }
        public string CurrDisplayText { get; set; }
        public string ConversionSubtype { get; set; }
        /// <summary>
        /// Width and spacing are strings, so empty or non-numeric values reach whichever code
        /// converts them.
        /// </summary>
        public string Column_Width { get; set; }
        public string Extra_Spaces_Before { get; set; }
        public string Format_Mask { get; set; }
        public string Print_Control { get; set; }
        public string Non_Printing { get; set; }
        public string P_B_Comparison_Op { get; set; }
        public string Suppress_If_Zero { get; set; }
        public string SuppressRounding { get; set; }
        public string Column_Restrictions { get; set; }
        public string CurrencyDisplay { get; set; }
        /// <summary>
        /// Start and end dates are plain strings with no format check and no check that the start
        /// comes first.
        /// </summary>
        public string Start_Date { get; set; }
        public string End_Date { get; set; }
        public string Justification { get; set; }
        /// <summary>
        /// The four Genie properties sit beside the standard ones, with no rule here linking them
        /// to Type or Formula.
        /// </summary>
        public string GenieColumnOrCalcColumnID { get; set; }
        public string GenieColumn { get; set; }
        public string GenieCalculation { get; set; }
        public string GenieDisplayHeading { get; set; }
    }
}
