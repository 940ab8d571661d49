/*
 * Link kind whose IsMatch passes the text and its stored FullLinkText to the matcher's
 * StartsWithPatternCaseInsensitive test.
 */
namespace Sage.ReportObjects
{
    public class FullLink : LinkBase
    {
        public string FullLinkText;

        public override bool IsMatch(string text)
        {
            return MatchFinder.StartsWithPatternCaseInsensitive(text, this.FullLinkText);
        }
    }       // Class
}           // Namespace
