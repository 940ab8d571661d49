// File: RowLINK.cs
//
// IMPORTANT: ALL COMMENTS RELATING TO THIS CLASS SHOULD BE ADDED TO THE MAIN //ROWCODE.DOC DOCUMENT ALONG WITH ANY STANDARD COMMENTS.

using System.Collections.Generic;
using Microsoft.VisualBasic;

namespace Sage.ReportObjects
{
    /// <summary>
    /// Holds the link terms produced by LinkParser for one link expression.
    /// </summary>
    public class RowLINK
    {
        private List<LinkBase> _parts = new List<LinkBase>();
        public RowLINK(string linkText)
        {
            LinkParser lp = new LinkParser();
            _parts = lp.GetLinks(linkText);
        }
        public List<LinkBase> Parts
        {
            get
            {
                return _parts;
            }
        }
    }
}
