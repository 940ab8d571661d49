/*
 * Holds a reporting tree's identifying strings, its parent segment, parent value and account mask,
 * and its list of unit nodes.
 */
using System.Collections.Generic;

namespace Sage.FRxDataObjects
{
    // {TD}2P DEMO_Logic  3456772500        1 00{TD}
    public class RawTree
    {
        public string Spec_Set { get; set; }
        public string Name { get; set; }
        public string ID { get; set; }
        public string Description { get; set; }
        public string Automatic_Update { get; set; }
        public string Parent_Segment { get; set; }
        public string Parent_Value { get; set; }
        public string Account_Mask { get; set; }

        /// <summary>
        /// Has a public setter and no initializer, so DETAILNODES is null until assigned.
        /// </summary>
        public List<RawTreeDetail> DETAILNODES { get; set; }
    }
}
