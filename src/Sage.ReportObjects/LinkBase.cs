/*
 * Abstract base of every link term: the constructor gives each instance its own Matcher, NegSign
 * defaults to false, and LinkParser sets Attribute for account type links.
 */
using System;

namespace Sage.ReportObjects
{
    public abstract class LinkBase
    {
        public LinkBase()
        {
            MatchFinder = new Matcher();
        }
        public abstract bool IsMatch(string text);
        protected Matcher MatchFinder;
        public bool NegSign = false;
        public string Attribute;
    }       // Class
}           // Namespace
