/*
 * Describes one link definition of a row format and maps its Type code to a readable label.
 */
using System;

namespace Sage.FRxDataObjects
{
    public class RawRowFormatLinkControl
    {
        public string ID { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public string Description { get; set; }
        public string GL_Year { get; set; }
        public string Position { get; set; }

        /// <summary>
        /// Checks Type as exact text: "1" through "5" each give a label, while anything else,
        /// including null or "01", gives "UNKNOWN". Only the general ledger label lacks a trailing
        /// colon.
        /// </summary>
        public string TypeDescription
        {
            get 
            {
                string code = "UNKNOWN";

                if (this.Type == "1")
                { code = "Link to General Ledger"; }
                else if (this.Type == "2")
                { code = "Link to Row Format:"; }
                else if (this.Type == "3")
                { code = "Link to Worksheet:"; }
                else if (this.Type == "4")
                { code = "Link to GL + Worksheet:"; }
                else if (this.Type == "5")
                { code = "Link to XBRL Taxonomy:"; }

                return code;
            }
        }
    }
}
