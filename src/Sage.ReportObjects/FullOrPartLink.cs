/*
 * Default link kind that LinkParser builds for plain terms; IsMatch hands the text and stored term
 * to the matcher's StartsWithPatternCaseInsensitive test.
 */
namespace Sage.ReportObjects
{
    public class FullOrPartLink: LinkBase
    {
        public string PartOrFullLinkText;

        public override bool IsMatch(string text)
        {
            return MatchFinder.StartsWithPatternCaseInsensitive(text, this.PartOrFullLinkText);
        }
    }       // Class
}           // Namespace
