/*
 * Turns a LINK/LNS text into typed LinkBase terms. GetLinks first splits the text on '+', '-' and
 * ',' into (sign, term) pairs, and IsIncompleteSET keeps separators that fall inside an open SET
 * bracket. It then classifies each pair in order as an account set, a range, an account type or a
 * plain full-or-part link.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic;

namespace Sage.ReportObjects
{
    public class LinkParser
    {

        //Check incomplete SET.
        bool IsIncompleteSET(string check)
        {
            // Returns true only when the trimmed text starts with "(SET" or "SET",
            // case-sensitively, and its '(' and ')' counts differ: "SET(A" gives true, while
            // "SET(A)" and "AB(" give false; null or empty gives false.
            if (string.IsNullOrEmpty(check))
            {
                return false;
            }

            check = check.Trim();
            bool FoundInCompleteSET = false;

            if (check.StartsWith("(SET") || check.StartsWith("SET"))
            {
                var openpara = check.Count(x => x == '(');
                var closedpara = check.Count(x => x == ')');
                if (openpara != closedpara)
                {
                    FoundInCompleteSET = true;
                }
            }
            return FoundInCompleteSET;
        }

        /// <summary>
        /// This function goes through the complete LINK/LNS string and find different LINK Building Blocks
        /// It handle's Positive and Negative links.
        /// </summary>
        /// <param name="linkText"></param>
        /// <returns></returns>
        public List<LinkBase> GetLinks(string linkText)
        {
            // linkText could be a set or a single item or it could be links seperated by ","
            // or it could be the 2 above options with a - or + in front of it.

            List<LinkBase> links = new List<LinkBase>();

            // Continue starts true and each separator sets it again, so the next non-separator
            // character first flushes the finished term.
            Boolean Continue = true;
            bool ReadingLinks = false;
            List<KeyValuePair<bool, string>> Select = new List<KeyValuePair<bool, string>>();

            // optimized for speed.
            StringBuilder Link = new StringBuilder(200, 10000);
            // Both buffers cap at 10000 characters; appending past that throws
            // ArgumentOutOfRangeException.
            StringBuilder Links = new StringBuilder(200, 10000);

            // isnegative is the sign of the term now being read; wasnegative holds the sign of the
            // term that the latest separator ended, which is what the delayed flush stores.
            bool isnegative = false;
            bool separatorFound = false;
            bool wasnegative = false;
            // linkText must not be null. Example "A-B,C": '-' makes later terms negative, 'B'
            // flushes (false,"A"), ',' keeps the sign, 'C' flushes (true,"B"), and the end stores
            // (true,"C").
            for (int z = 0; z <= linkText.Length - 1; z++)
            {
                // Link is checked before the current character is added, so in "SET(A-B)" the '-'
                // stays inside the term while the bracket is still open.
                if (!ReadingLinks && !IsIncompleteSET(Link.ToString()))
                {
                    if (linkText[z] == '-')
                    {
                        Continue = true;
                        wasnegative = isnegative;
                        isnegative = true;
                        separatorFound = true;
                    }
                    else if (linkText[z] == '+')
                    {
                        Continue = true;
                        wasnegative = isnegative;
                        isnegative = false;
                        separatorFound = true;
                    }
                    else if (linkText[z] == ',')
                    {
                        // A comma ends the term like a sign does, but the next term keeps the
                        // current sign: a sign in front of a list of links applies to each of them.
                        Continue = true;
                        wasnegative = isnegative;
                        separatorFound = true;
                    }
                }
                
                if (separatorFound)
                {
                    //do nothing
                    separatorFound = false;
                }
                else
                {
                    // & binds tighter than |, so this reads Continue or (ReadingLinks and a
                    // non-empty Link); the stored sign is wasnegative because isnegative may
                    // already belong to the next term.
                    if (Continue | ReadingLinks & Link.Length > 0)
                    {
                        // Skips the empty term before a leading sign, so no empty entry is stored.
                        if (Link.Length > 0) // Added to remove negative sign.
                        {
                            string tosplit = Strings.Trim(Link.ToString());
                            
                            // strip brackets if they exist.
                           
                            if (tosplit.StartsWith("(") && tosplit.EndsWith(")"))
                            {
                                // Strips one outer pair only: "(A)" gives "A", "((A))" gives
                                // "(A)", and "()" becomes empty through the second length check.
                                if (tosplit.Length == 1)
                                    tosplit = "";
                                else
                                    tosplit = tosplit.Substring(1);
            
                                if (tosplit.Length == 1)
                                    tosplit = "";
                                else
                                    tosplit = tosplit.Substring(0, tosplit.Length - 1); // remove last one.
                            }
                            
                            Select.Add(new KeyValuePair<bool, string>(wasnegative, tosplit));
                        }
                        Link.Length = 0;
                        Continue = false;
                    }

                    if (ReadingLinks)
                    {
                        Links.Append(linkText[z]);
                    }
                    else
                    {
                        Link.Append(linkText[z]);
                    }
                }
            }

            // The last term has no following separator to flush it, so it is stored here with the
            // current sign.
            if (Link.Length > 0)
            {
                string tosplit = Strings.Trim(Link.ToString());
                
                // strip brackets if they exist.

                if (tosplit.StartsWith("(") && tosplit.EndsWith(")"))
                {
                    if (tosplit.Length == 1)
                        tosplit = "";
                    else
                        tosplit = tosplit.Substring(1);

                    if (tosplit.Length == 1)
                        tosplit = "";
                    else
                        tosplit = tosplit.Substring(0, tosplit.Length - 1); // remove last one.
                }
                
                Select.Add(new KeyValuePair<bool, string>(isnegative, tosplit));
            }

            // Now find each type!
            foreach (KeyValuePair<bool, string> pair in Select)
            {
                bool negativesign = pair.Key;
                string ToCheck = pair.Value;

                // Tests use the upper-cased text, so "set(" and " to " are recognised too.
                string ToCheckUpper = ToCheck.ToUpper();
                if (ToCheckUpper.StartsWith("SET"))
                {
                    string setname = "";
                    // A bare "SET", or a SET term without a '(' and a ')', adds no link, so the
                    // term is dropped.
                    if (ToCheck.Length > 3)
                    {
                        setname = ToCheck.Substring(3);
                        setname = Strings.Trim(setname);

                        int openedpos = setname.IndexOf("(");
                        int closedpos = setname.LastIndexOf(")");

                        if (openedpos >= 0 & closedpos > 0)
                        {
                            AccountSetLink asl = new AccountSetLink();

                            asl.NegSign = negativesign;
                            // Takes the text between the first '(' and the last ')': "SET (Sales)"
                            // gives "Sales".
                            asl.AccountSetName = setname.Substring(openedpos + 1, closedpos - openedpos - 1);
                            links.Add(asl);
                        }
                    }
                        
                    
                }
                else if (ToCheckUpper.Contains(" TO "))
                {
                    // Example "(100 to 200)": brackets and spaces are removed and " TO " becomes
                    // ",", giving "100,200", so RangeFrom is "100" and RangeTo is "200"; both
                    // bounds are upper-cased.
                    string strippedbrackets = ToCheckUpper.Replace("(", "");
                    strippedbrackets = strippedbrackets.Replace(")", "");
                    // Only " TO " with its spaces parts a range, so codes may hold the letters TO.
                    strippedbrackets = strippedbrackets.Replace(" TO ", ",").Replace(" ", "");

                    int posOfTO = strippedbrackets.IndexOf(",");
                    RangeLink range = new RangeLink();

                    // A leading comma leaves RangeFrom null; RangeTo gets whatever follows the
                    // comma, possibly empty.
                    if (posOfTO > 0)
                    {
                        range.RangeFrom = strippedbrackets.Substring(0, posOfTO);
                    }

                    if (posOfTO + 1 <= strippedbrackets.Length)
                    {
                        range.RangeTo = strippedbrackets.Substring(posOfTO + 1);
                    }

                    range.NegSign = negativesign;

                    links.Add(range);
                }
                else if (linkText.Contains("/A ") || linkText.EndsWith("/A"))
                {
                    // The /A test reads the whole linkText, not this term, so when the text holds
                    // "/A " or ends with "/A", every term that is neither SET nor a range becomes
                    // an account type with its text unchanged.
                    AccountTypeLink link = new AccountTypeLink();

                    link.AccountType = ToCheck;
                    link.Attribute = "/A";
                    link.NegSign = negativesign;

                    links.Add(link);
                }
                else
                {
                    // Any other term, including one emptied by bracket stripping, becomes a
                    // FullOrPartLink.
                    FullOrPartLink link = new FullOrPartLink();
                    link.NegSign = negativesign;
                    link.PartOrFullLinkText = ToCheck;

                    links.Add(link);

                }
            }
            return links;
        }

    }       // Class
}           // Namespace
