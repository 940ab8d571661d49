/*
 * Link kind holding an account type term; LinkParser creates it with Attribute "/A" when the link
 * text carries /A.
 */
namespace Sage.ReportObjects
{
    public class AccountTypeLink: LinkBase
    {
        public string AccountType;

        public override bool IsMatch(string text)
        {
            bool Matches = false;

            return Matches;
        }
    }       // Class
}           // Namespace
