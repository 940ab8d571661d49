/*
 * Describes one row of a row format: its number, label, description, format code and options, plus
 * two lists of links. The constructor creates both lists, so LINKS and GenieAccountLINKS never
 * return null, and callers fill them by adding items. Format_Code_CodeString turns the numeric
 * Format_Code text into a short code. It returns an empty string both for normal rows and for any
 * value it does not recognize.
 */
using System;
using System.Collections.Generic;

namespace Sage.FRxDataObjects
{
    public class RawRowFormatDetail
    {
        /// <summary>
        /// These fields are reachable only through getters, so the lists made in the constructor
        /// are the ones every caller shares.
        /// </summary>
        List<RawRowFormatDetailLink> _LINKS;
        List<string> _GenieAccountLINKS;

        public RawRowFormatDetail()
        {
            this._LINKS = new List<RawRowFormatDetailLink>();
            this._GenieAccountLINKS = new List<string>();
        }

        //SAMPLE: '{RD}018200'
        public string ID { get; set; }
        public string Row_Number { get; set; }
        public string Row_Label { get; set; }
        public string Description { get; set; }
        public string Format_Code { get; set; }
        public string Related_Rows { get; set; }
        public string CR_Balance { get; set; }
        public string Column_Range { get; set; }
        public string Currency_Format { get; set; }
        public string Debits_Only { get; set; }
        public string Credits_Only { get; set; }

        /// <summary>
        /// Matches Format_Code as exact text. For example, "2" gives "TOT", but "02", " 2" or null
        /// fall to the default and give "", which is the same result as "0". A caller therefore
        /// cannot tell a normal row from an unrecognized code by this value alone.
        /// </summary>
        public string Format_Code_CodeString
        {
            get 
            {
                string code = "";
                switch (Format_Code)
                {
                    case "0":
                        code = ""; //Normal
                        break;
                    case "2":
                        code = "TOT"; //Total
                        break;
                    case "3":
                        code = "CAL"; //Calculation
                        break;
                    case "5":
                        code = "DES"; //Description
                        break;
                    case "6":
                        code = "LFT"; //Left
                        break;
                    case "7":
                        code = "RGT"; //Right
                        break;
                    case "8":
                        code = "CEN"; //Center
                        break;
                    case "9":
                        code = "CBR"; //Center Both Ran
                        break;
                    // Two-digit codes need the full string: "10" maps to "PB", while "1" and "4"
                    // have no case at all and return an empty string.
                    case "10":
                        code = "PB"; //Page Break
                        break;
                    case "11":
                        code = "PI"; //Page If
                        break;
                    case "12":
                        code = "---"; //Row Underline
                        break;
                    case "13":
                        code = "==="; //Row Double U
                        break;
                    case "14":
                        code = "LNE"; //One Space L+ DDL
                        break;
                    case "15":
                        code = "BXB"; //Open Box
                        break;
                    case "16":
                        code = "BXC"; //Closed Box
                        break;
                    case "17":
                        code = "REM"; //Remark DDL
                        break;
                    case "18":
                        code = "SORT"; //Sort Next Refs
                        break;
                    case "19":
                        code = "ASORT"; //ASORT
                        break;
                    case "20":
                        code = "CCHIST"; //CCHIST
                        break;
                    case "21":
                        code = "CCAVG"; //CCAVG
                        break;
                    case "22":
                        code = "CCSPOT"; //CCSPOT
                        break;
                    case "23":
                        code = "CCX"; //CCX
                        break;
                    // Reached by null, by the unlisted values "1" and "4", and by anything outside
                    // 0 to 23.
                    default:
                        code = "";
                        break;
                }
                return code;
            }
        }

        public List<RawRowFormatDetailLink> LINKS 
        { 
            get
            {
                return this._LINKS;
            } 
        }

        /// <summary>
        /// Holds plain strings rather than link objects and is kept apart from LINKS; nothing here
        /// keeps the two lists in step.
        /// </summary>
        public List<string> GenieAccountLINKS
        {
            get
            {
                return this._GenieAccountLINKS;
            }
        }
    }
}
