/*
 * Holds a column layout's identifying strings together with its header lines and column
 * definitions.
 */
using System.Collections.Generic;

namespace Sage.FRxDataObjects
{
    // {CL}CS_USD   USD: Consolidated                                 00000000 52627                                   3                                                                  }CL
    public class RawColumnLayout
    {
        public string SpecSet { get; set; }
        public string Name { get; set; }
        public string ID { get; set; }
        public string Description { get; set; }
        public string Heading { get; set; }
        public string DAXActivate { get; set; }

        /// <summary>
        /// Both lists have public setters and no initializer, so unlike RawCatalog.PageHeaders they
        /// are null until assigned and must be checked before iterating.
        /// </summary>
        public List<RawColumnHeader> COLUMNHEADERS { get; set; }
        public List<RawColumnDetail> COLUMNS { get; set; }
    }
}
