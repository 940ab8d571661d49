/*
 * Builds character tables once per instance and uses them to test account codes against patterns.
 * The prefix tests walk the pattern one character at a time. A ? in the pattern accepts any
 * character. In the case-insensitive form, letters of the same rank count as equal, and hyphens
 * are dropped from the code when the pattern has none. The range test rewrites the code and both
 * bounds as digit strings, turning letters into two-digit numbers and ? into 0 or 9, then compares
 * them as unsigned integers. The tables are filled in the constructor, so a Matcher is ready to
 * use as soon as it exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Sage.ReportObjects
{
    /// <summary>
    /// Compares account codes with patterns and ranges using ? wildcards and optional case folding.
    /// </summary>
    public class Matcher
    {

        /// <summary>
        /// Each instance fills its own copies of the tables here, before any comparison can run.
        /// </summary>
        public Matcher()
        {
            // LoadHashes fills every table with Dictionary.Add, which throws ArgumentException on
            // a repeated key, so it must run exactly once per instance; a second call would fail
            // on its first entry.
            LoadHashes();
        }


        /// <summary>
        /// Each of these maps a character to its own character code, such as '0' to 48 and 'A' to
        /// 65.
        /// </summary>
        Dictionary<char, int> _numericcharshash = new Dictionary<char, int>();
        Dictionary<char, int> _smallalphabethash = new Dictionary<char, int>();
        Dictionary<char, int> _bigalphabethash = new Dictionary<char, int>();


        /// <summary>
        /// Digits rank 0 to 9, lower case letters 10 to 35 and upper case letters from 36 upwards;
        /// each table holds one group of characters.
        /// </summary>
        Dictionary<char, int> _numericcharsrankhash = new Dictionary<char, int>();
        Dictionary<char, int> _smallalphabetrankhash = new Dictionary<char, int>();
        Dictionary<char, int> _bigalphabetrankhash = new Dictionary<char, int>();
        /// <summary>
        /// The case-insensitive prefix test and the range conversion both read letter ranks from
        /// this table.
        /// </summary>
        Dictionary<char, int> _caseinsensitivealphabetrankhash = new Dictionary<char, int>();
        Dictionary<char, int> _commoncharshash = new Dictionary<char, int>();
        /// <summary>
        /// Keyed by every code from 1 to 255 that is not an ASCII digit or letter, so '?' and '-'
        /// are among its keys.
        /// </summary>
        Dictionary<char, int> _nonalphnumericcharshash = new Dictionary<char, int>();

        /// <summary>
        /// Both are keyed by the characters with codes 1 to 255.
        /// </summary>
        Dictionary<char, int> _asciicharshash = new Dictionary<char, int>();
        Dictionary<char, int> _asciicharscaseinsensitivehash = new Dictionary<char, int>();
        /// <summary>
        /// Union of the digit ranks and the case-insensitive letter ranks: 10 digits plus 52
        /// letters, 62 keys in all.
        /// </summary>
        Dictionary<char, int> _alphanumericcharscaseinsensitiverankhash = new Dictionary<char, int>();


        /// <summary>
        /// This function loads up hashes that contains all the ascii values
        /// for Numbers, Alphabets (CaseSensitive), Alphabets (CaseInsensitive), and Non AlpahNumeriuc Charahcters
        /// 
        /// It also load up ranks for all the above charachters for guessing the sorted order.
        /// </summary>
        private void LoadHashes()
        {
            // Character code tables; the rank tables set the order used to compare letters.
            this._numericcharshash.Add('0', 48);
            this._numericcharshash.Add('1', 49);
            this._numericcharshash.Add('2', 50);
            this._numericcharshash.Add('3', 51);
            this._numericcharshash.Add('4', 52);
            this._numericcharshash.Add('5', 53);
            this._numericcharshash.Add('6', 54);
            this._numericcharshash.Add('7', 55);
            this._numericcharshash.Add('8', 56);
            this._numericcharshash.Add('9', 57);



            this._numericcharsrankhash.Add('0', 0);
            this._numericcharsrankhash.Add('1', 1);
            this._numericcharsrankhash.Add('2', 2);
            this._numericcharsrankhash.Add('3', 3);
            this._numericcharsrankhash.Add('4', 4);
            this._numericcharsrankhash.Add('5', 5);
            this._numericcharsrankhash.Add('6', 6);
            this._numericcharsrankhash.Add('7', 7);
            this._numericcharsrankhash.Add('8', 8);
            this._numericcharsrankhash.Add('9', 9);


            this._bigalphabethash.Add('A', 65);
            this._bigalphabethash.Add('B', 66);
            this._bigalphabethash.Add('C', 67);
            this._bigalphabethash.Add('D', 68);
            this._bigalphabethash.Add('E', 69);
            this._bigalphabethash.Add('F', 70);
            this._bigalphabethash.Add('G', 71);
            this._bigalphabethash.Add('H', 72);
            this._bigalphabethash.Add('I', 73);
            this._bigalphabethash.Add('J', 74);
            this._bigalphabethash.Add('K', 75);
            this._bigalphabethash.Add('L', 76);
            this._bigalphabethash.Add('M', 77);
            this._bigalphabethash.Add('N', 78);
            this._bigalphabethash.Add('O', 79);
            this._bigalphabethash.Add('P', 80);
            this._bigalphabethash.Add('Q', 81);
            this._bigalphabethash.Add('R', 82);
            this._bigalphabethash.Add('S', 83);
            this._bigalphabethash.Add('T', 84);
            this._bigalphabethash.Add('U', 85);
            this._bigalphabethash.Add('V', 86);
            this._bigalphabethash.Add('W', 87);
            this._bigalphabethash.Add('X', 88);
            this._bigalphabethash.Add('Y', 89);
            this._bigalphabethash.Add('Z', 90);


            this._bigalphabetrankhash.Add('A', 36);
            this._bigalphabetrankhash.Add('B', 37);
            this._bigalphabetrankhash.Add('C', 38);
            this._bigalphabetrankhash.Add('D', 39);
            this._bigalphabetrankhash.Add('E', 40);
            this._bigalphabetrankhash.Add('F', 41);
            this._bigalphabetrankhash.Add('G', 42);
            this._bigalphabetrankhash.Add('H', 43);
            this._bigalphabetrankhash.Add('I', 44);
            this._bigalphabetrankhash.Add('J', 45);
            this._bigalphabetrankhash.Add('K', 46);
            this._bigalphabetrankhash.Add('L', 47);
            this._bigalphabetrankhash.Add('M', 48);
            this._bigalphabetrankhash.Add('N', 50);
            this._bigalphabetrankhash.Add('O', 51);
            this._bigalphabetrankhash.Add('P', 52);
            this._bigalphabetrankhash.Add('Q', 53);
            this._bigalphabetrankhash.Add('R', 54);
            this._bigalphabetrankhash.Add('S', 55);
            this._bigalphabetrankhash.Add('T', 56);
            this._bigalphabetrankhash.Add('U', 57);
            this._bigalphabetrankhash.Add('V', 58);
            this._bigalphabetrankhash.Add('W', 59);
            this._bigalphabetrankhash.Add('X', 60);
            this._bigalphabetrankhash.Add('Y', 61);
            this._bigalphabetrankhash.Add('Z', 62);

            this._smallalphabethash.Add('a', 97);
            this._smallalphabethash.Add('b', 98);
            this._smallalphabethash.Add('c', 99);
            this._smallalphabethash.Add('d', 100);
            this._smallalphabethash.Add('e', 101);
            this._smallalphabethash.Add('f', 102);
            this._smallalphabethash.Add('g', 103);
            this._smallalphabethash.Add('h', 104);
            this._smallalphabethash.Add('i', 105);
            this._smallalphabethash.Add('j', 106);
            this._smallalphabethash.Add('k', 107);
            this._smallalphabethash.Add('l', 108);
            this._smallalphabethash.Add('m', 109);
            this._smallalphabethash.Add('n', 110);
            this._smallalphabethash.Add('o', 111);
            this._smallalphabethash.Add('p', 112);
            this._smallalphabethash.Add('q', 113);
            this._smallalphabethash.Add('r', 114);
            this._smallalphabethash.Add('s', 115);
            this._smallalphabethash.Add('t', 116);
            this._smallalphabethash.Add('u', 117);
            this._smallalphabethash.Add('v', 118);
            this._smallalphabethash.Add('w', 119);
            this._smallalphabethash.Add('x', 120);
            this._smallalphabethash.Add('y', 121);
            this._smallalphabethash.Add('z', 122);


            this._smallalphabetrankhash.Add('a', 10);
            this._smallalphabetrankhash.Add('b', 11);
            this._smallalphabetrankhash.Add('c', 12);
            this._smallalphabetrankhash.Add('d', 13);
            this._smallalphabetrankhash.Add('e', 14);
            this._smallalphabetrankhash.Add('f', 15);
            this._smallalphabetrankhash.Add('g', 16);
            this._smallalphabetrankhash.Add('h', 17);
            this._smallalphabetrankhash.Add('i', 18);
            this._smallalphabetrankhash.Add('j', 19);
            this._smallalphabetrankhash.Add('k', 20);
            this._smallalphabetrankhash.Add('l', 21);
            this._smallalphabetrankhash.Add('m', 22);
            this._smallalphabetrankhash.Add('n', 23);
            this._smallalphabetrankhash.Add('o', 24);
            this._smallalphabetrankhash.Add('p', 25);
            this._smallalphabetrankhash.Add('q', 26);
            this._smallalphabetrankhash.Add('r', 27);
            this._smallalphabetrankhash.Add('s', 28);
            this._smallalphabetrankhash.Add('t', 29);
            this._smallalphabetrankhash.Add('u', 30);
            this._smallalphabetrankhash.Add('v', 31);
            this._smallalphabetrankhash.Add('w', 32);
            this._smallalphabetrankhash.Add('x', 33);
            this._smallalphabetrankhash.Add('y', 34);
            this._smallalphabetrankhash.Add('z', 35);


            #region _caseinsensitivealphabetrankhash
            // Upper and lower case letters share ranks 0 to 25, and this sharing is what makes
            // comparisons case-insensitive.
            this._caseinsensitivealphabetrankhash.Add('A', 0);
            this._caseinsensitivealphabetrankhash.Add('B', 1);
            this._caseinsensitivealphabetrankhash.Add('C', 2);
            this._caseinsensitivealphabetrankhash.Add('D', 3);
            this._caseinsensitivealphabetrankhash.Add('E', 4);
            this._caseinsensitivealphabetrankhash.Add('F', 5);
            this._caseinsensitivealphabetrankhash.Add('G', 6);
            this._caseinsensitivealphabetrankhash.Add('H', 7);
            this._caseinsensitivealphabetrankhash.Add('I', 8);
            this._caseinsensitivealphabetrankhash.Add('J', 9);
            this._caseinsensitivealphabetrankhash.Add('K', 10);
            this._caseinsensitivealphabetrankhash.Add('L', 11);
            this._caseinsensitivealphabetrankhash.Add('M', 12);
            this._caseinsensitivealphabetrankhash.Add('N', 13);
            this._caseinsensitivealphabetrankhash.Add('O', 14);
            this._caseinsensitivealphabetrankhash.Add('P', 15);
            this._caseinsensitivealphabetrankhash.Add('Q', 16);
            this._caseinsensitivealphabetrankhash.Add('R', 17);
            this._caseinsensitivealphabetrankhash.Add('S', 18);
            this._caseinsensitivealphabetrankhash.Add('T', 19);
            this._caseinsensitivealphabetrankhash.Add('U', 20);
            this._caseinsensitivealphabetrankhash.Add('V', 21);
            this._caseinsensitivealphabetrankhash.Add('W', 22);
            this._caseinsensitivealphabetrankhash.Add('X', 23);
            this._caseinsensitivealphabetrankhash.Add('Y', 24);
            this._caseinsensitivealphabetrankhash.Add('Z', 25);

            this._caseinsensitivealphabetrankhash.Add('a', 0);
            this._caseinsensitivealphabetrankhash.Add('b', 1);
            this._caseinsensitivealphabetrankhash.Add('c', 2);
            this._caseinsensitivealphabetrankhash.Add('d', 3);
            this._caseinsensitivealphabetrankhash.Add('e', 4);
            this._caseinsensitivealphabetrankhash.Add('f', 5);
            this._caseinsensitivealphabetrankhash.Add('g', 6);
            this._caseinsensitivealphabetrankhash.Add('h', 7);
            this._caseinsensitivealphabetrankhash.Add('i', 8);
            this._caseinsensitivealphabetrankhash.Add('j', 9);
            this._caseinsensitivealphabetrankhash.Add('k', 10);
            this._caseinsensitivealphabetrankhash.Add('l', 11);
            this._caseinsensitivealphabetrankhash.Add('m', 12);
            this._caseinsensitivealphabetrankhash.Add('n', 13);
            this._caseinsensitivealphabetrankhash.Add('o', 14);
            this._caseinsensitivealphabetrankhash.Add('p', 15);
            this._caseinsensitivealphabetrankhash.Add('q', 16);
            this._caseinsensitivealphabetrankhash.Add('r', 17);
            this._caseinsensitivealphabetrankhash.Add('s', 18);
            this._caseinsensitivealphabetrankhash.Add('t', 19);
            this._caseinsensitivealphabetrankhash.Add('u', 20);
            this._caseinsensitivealphabetrankhash.Add('v', 21);
            this._caseinsensitivealphabetrankhash.Add('w', 22);
            this._caseinsensitivealphabetrankhash.Add('x', 23);
            this._caseinsensitivealphabetrankhash.Add('y', 24);
            this._caseinsensitivealphabetrankhash.Add('z', 25);



            #endregion _caseinsensitivealphabetrankhash

            // Digit ranks 0 to 9 and letter ranks 0 to 25 overlap, so this table is only used to
            // test whether a key exists.
            foreach (KeyValuePair<char, int> each in _numericcharsrankhash)
            {
                // The digit keys and letter keys never overlap, so these Add calls cannot throw on
                // a repeated key.
                _alphanumericcharscaseinsensitiverankhash.Add(each.Key, each.Value);
            }

            // Adds both cases of every letter, 52 keys, each mapped to its rank 0 to 25.
            foreach (KeyValuePair<char, int> each in _caseinsensitivealphabetrankhash)
            {
                _alphanumericcharscaseinsensitiverankhash.Add(each.Key, each.Value);
            }


            //NonAlphaNumericChars
            for (int i = 1; i <= 255; i++)
            {
                // The three tests exclude codes 48 to 57, 65 to 90 and 97 to 122, the ASCII digits
                // and letters, so 193 of the 255 codes are added.
                if (!(i >= 48 & i <= 57) && !(i >= 65 & i <= 90) && !(i >= 97 & i <= 122))
                {
                    // Convert.ToChar gives the char with that code, so codes 128 to 255 become
                    // Latin-1 characters rather than ASCII ones.
                    this._nonalphnumericcharshash.Add(Convert.ToChar(i), i);
                }
            }


            //Ascii Chars Caseinsensitive
            for (int i = 1; i <= 255; i++)
            {
                // Lower case letters map to their upper case codes, so 'a' and 'A' both give 65.
                if (i >= 97 & i <= 122)
                {
                    this._asciicharscaseinsensitivehash.Add(Convert.ToChar(i), i - 32);
                }
                else
                {
                    // Every other code, including digits, upper case letters and codes above 127,
                    // maps to itself.
                    this._asciicharscaseinsensitivehash.Add(Convert.ToChar(i), i);
                }
            }


            //End
        }

        /// <summary>
        /// Ordinal comparison that respects case; a null tocheck throws NullReferenceException,
        /// while a null pattern gives false.
        /// </summary>
        public bool IsEqualCaseSensitive(string tocheck, string pattern)
        {
            return tocheck.Equals(pattern);
        }

        /// <summary>
        /// Ordinal comparison that ignores case, so "abc" equals "ABC"; no wildcard or hyphen
        /// handling applies here, unlike the prefix tests.
        /// </summary>
        public bool IsEqualCaseInSensitive(string tocheck, string pattern)
        {
            return tocheck.Equals(pattern, StringComparison.OrdinalIgnoreCase);
        }

        public bool IsLikeCaseInsensitive(string tocheck, string pattern)
        {
            bool IsMatch = false;
        

            return IsMatch;
        }

        public bool IsLikeCaseSensitive(string tocheck, string pattern)
        {
            bool IsMatch = false;

        
            return IsMatch;
        }


        public bool IsFullPatternMatchCaseInsensitive(string tocheck, string pattern)
        {
            bool IsMatch = false;


            return IsMatch;
        }

        public bool IsFullPatternMatchCaseSensitive(string tocheck, string pattern)
        {
            bool IsMatch = false;


            return IsMatch;
        }

        /// <summary>
        /// Example: with pattern "40?0" and code "40-30-01", the hyphens are dropped because the
        /// pattern has none, giving "403001". That is long enough; '4' and '0' agree, '?' accepts
        /// '3' and '0' agrees, so the result is true.
        /// </summary>
        public bool StartsWithPatternCaseInsensitive(string tocheck, string pattern)
        {
            ////DataID's that contain "-" Must have their "-" shown.
            if (!pattern.Contains("-"))
            {
                // A null pattern throws at the Contains call, before any length test. When the
                // pattern holds a hyphen, the code keeps its hyphens and they are compared
                // position by position.
                tocheck = tocheck.Replace("-", "");
            }
            
            // Starts false, so a code shorter than the pattern fails without entering the loop.
            bool IsMatch = false;

            // The lengths are taken after hyphen removal, so "40-00" counts as four characters
            // against a four-character pattern.
            long lenToCheck = tocheck.Length;
            long lenPattern = pattern.Length;


            // Prefix match: the code must be at least as long as the pattern, and only the
            // pattern's length is compared.
            if (lenToCheck >= lenPattern)
            {
                // Assumed true and cleared at the first mismatch; an empty pattern skips the loop
                // and matches every code, including an empty one.
                IsMatch = true;

                for (int i = 0; i <= lenPattern - 1; i++)
                {
                    // Only a ? in the pattern is a wildcard; a ? in the code is compared like any
                    // other character.
                    if (pattern[i] != '?')
                    {


                        if (pattern[i] != tocheck[i])
                        {
                            // Different characters still match when both are letters of the same
                            // rank, as 'a' and 'A' do; any other difference fails.
                            if (_caseinsensitivealphabetrankhash.ContainsKey(pattern[i]) && _caseinsensitivealphabetrankhash.ContainsKey(tocheck[i]))
                            {
                                // Both characters are letters here, so 'b' and 'B' (both rank 1)
                                // pass, while 'b' and 'c' end the loop.
                                if (_caseinsensitivealphabetrankhash[pattern[i]] != _caseinsensitivealphabetrankhash[tocheck[i]])
                                {
                                    IsMatch = false;
                                    break;
                                }

                            }
                            else
                            {
                                // Reached when at least one side is not a letter, so differing
                                // digits such as '3' against '4', or a letter against a digit,
                                // fail.
                                IsMatch = false;
                                break;
                            }

                        }
                    }
                }
            }


            return IsMatch;
        }

        /// <summary>
        /// Same prefix rule as the case-insensitive test, but hyphens in the code are kept and
        /// characters must be identical: pattern "Ab?" matches "Abx9" but not "abx9".
        /// </summary>
        public bool StartsWithPatternCaseSensitive(string tocheck, string pattern)
        {
            bool IsMatch = false;

            long lenToCheck = tocheck.Length;
            long lenPattern = pattern.Length;


            // A code shorter than the pattern fails at once; an empty pattern matches any code.
            if (lenToCheck >= lenPattern)
            {
                IsMatch = true;

                // Only the pattern's length is walked, so the rest of the code is never looked at:
                // "12" matches "12999".
                for (int i = 0; i <= lenPattern - 1; i++)
                {
                    if (pattern[i] != '?')
                    {
                        if (pattern[i] != tocheck[i])
                        {
                            IsMatch = false;
                            break;
                        }
                    }
                }
            }


            return IsMatch;
        }

        private bool IsWildCard(char check)
        {
            return check == '?';
        }

        private bool IsAlpha(char check)
        {
            return this._caseinsensitivealphabetrankhash.ContainsKey(check);
        }

        private bool IsDigit(char check)
        {
            return this._numericcharsrankhash.ContainsKey(check);
        }

        private bool IsNonAlphaNumeric(char check)
        {
            return !this._alphanumericcharscaseinsensitiverankhash.ContainsKey(check);
        }

        private bool IsNonAlphaNumericAndNotWildCard(char check)
        {
            return !this._alphanumericcharscaseinsensitiverankhash.ContainsKey(check) && check != '?';
        }

        private bool IsAlphaNumericOrWildCard(char check)
        {
            return this._alphanumericcharscaseinsensitiverankhash.ContainsKey(check) && check == '?';

        }

        /// <summary>
        /// Turns the code and both bounds into numbers and checks From &lt;= code &lt;= To. In
        /// From, ? becomes 0; in To, ? becomes 9.
        /// </summary>
        public bool StartsWithRangePatternCaseInsensitive(string tocheck, string fromPattern, string toPattern)
        {
            // Example: from "4?00", to "4?99", code "45-10-77". The lengths 4, 4 and 8 pass the
            // first test. Replacing ? and removing hyphens gives "4000", "4999" and "451077",
            // which is cut to "4510". Since 4000 <= 4510 <= 4999, the result is true.
            bool IsMatch = false;
            int lenToCheck = tocheck.Length;
            int lenFromPattern = fromPattern.Length;
            int lenToPattern = toPattern.Length;

            // The bounds must be the same length and the code no shorter, checked before hyphens
            // are removed.
            if (lenToPattern != lenFromPattern || lenToCheck < lenToPattern)
            {
                return IsMatch;
            }
            string ArithmeticCheck = tocheck;
            string ArithmeticFrom = fromPattern;
            string ArithmeticTo = toPattern;

            // A ? in the code itself is left in place and later makes its parse fail, so a code
            // with a ? never matches a range.
            ArithmeticFrom = ArithmeticFrom.Replace("?", "0");
            ArithmeticFrom = ArithmeticFrom.Replace("-", "");

            ArithmeticTo = ArithmeticTo.Replace("?", "9");
            ArithmeticTo = ArithmeticTo.Replace("-", "");

            ArithmeticCheck = ArithmeticCheck.Replace("-", "");


            // Each replacement writes only digits, so no replacement can alter text written by
            // another, and the order of the keys does not change the result.
            foreach (char c in _caseinsensitivealphabetrankhash.Keys)
            {
                // Digits stay as they are (ranks 0 to 9) and each letter, of either case, becomes
                // its rank after them as two digits, so 'A' becomes "10" and 'Z' "35".
                string digits = (_caseinsensitivealphabetrankhash[c] + 10).ToString();
                // Letters compare by rank: from "A0" becomes "100", to "B9" becomes "119", and
                // code "a5" becomes "105", which falls inside.
                ArithmeticFrom = ArithmeticFrom.Replace(c.ToString(), digits);
                ArithmeticTo = ArithmeticTo.Replace(c.ToString(), digits);
                ArithmeticCheck = ArithmeticCheck.Replace(c.ToString(), digits);
            }

            // Letters widen the strings, so the lengths are compared again before truncating.
            if (ArithmeticTo.Length > ArithmeticCheck.Length)
            {
                return IsMatch;
            }

            // Only the code's prefix is compared, as long as the converted upper bound.
            ArithmeticCheck = ArithmeticCheck.Substring(0, ArithmeticTo.Length);


            // A character such as '.' or '/' is not removed by the conversion above, so a string
            // holding one fails to parse and the range does not match.
            ulong llToCheck = 0;
            ulong llFromPattern = 0;
            ulong llToPattern = 0;

            // The match fails if any string does not parse as ulong, including one too long for
            // its range.
            if (ulong.TryParse(ArithmeticCheck, out llToCheck) && ulong.TryParse(ArithmeticFrom, out llFromPattern) && ulong.TryParse(ArithmeticTo, out llToPattern) && llToCheck >= llFromPattern & llToCheck <= llToPattern)
            {
                // Both bounds are inclusive, so a code equal to either converted bound matches.
                IsMatch = true;
            }


            return IsMatch;
        }

    }       // Class
}           // Namespace
