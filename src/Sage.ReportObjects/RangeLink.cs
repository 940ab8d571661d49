/*
 * Link kind for a from-to term built by LinkParser; IsMatch passes the text and both bounds to the
 * matcher's range test.
 */
namespace Sage.ReportObjects
{
    public class RangeLink : LinkBase
    {
        public string RangeFrom;
        public string RangeTo;

        public override bool IsMatch(string text)
        {
            return MatchFinder.StartsWithRangePatternCaseInsensitive(text, this.RangeFrom, this.RangeTo);
        }


    }       // Class
}           // Namespace
