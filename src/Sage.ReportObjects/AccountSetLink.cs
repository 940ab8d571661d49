/*
 * Link kind holding the account set name that LinkParser takes from a SET(...) term.
 */
namespace Sage.ReportObjects
{
    public class AccountSetLink: LinkBase
    {
        public string AccountSetName;

        public override bool IsMatch(string text)
        {
            bool Matches = false;
            return Matches;
        }
    }       // Class
}           // Namespace
