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

        public Matcher()
        {
            LoadHashes();
        }


        Dictionary<char, int> _numericcharshash = new Dictionary<char, int>();
        Dictionary<char, int> _smallalphabethash = new Dictionary<char, int>();
        Dictionary<char, int> _bigalphabethash = new Dictionary<char, int>();


        Dictionary<char, int> _numericcharsrankhash = new Dictionary<char, int>();
        Dictionary<char, int> _smallalphabetrankhash = new Dictionary<char, int>();
        Dictionary<char, int> _bigalphabetrankhash = new Dictionary<char, int>();
        Dictionary<char, int> _caseinsensitivealphabetrankhash = new Dictionary<char, int>();
        Dictionary<char, int> _commoncharshash = new Dictionary<char, int>();
        Dictionary<char, int> _nonalphnumericcharshash = new Dictionary<char, int>();

        Dictionary<char, int> _asciicharshash = new Dictionary<char, int>();
        Dictionary<char, int> _asciicharscaseinsensitivehash = new Dictionary<char, int>();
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
            this._numericcharshash.Add(Char.Parse("0"), 48);
            this._numericcharshash.Add(Char.Parse("1"), 49);
            this._numericcharshash.Add(Char.Parse("2"), 50);
            this._numericcharshash.Add(Char.Parse("3"), 51);
            this._numericcharshash.Add(Char.Parse("4"), 52);
            this._numericcharshash.Add(Char.Parse("5"), 53);
            this._numericcharshash.Add(Char.Parse("6"), 54);
            this._numericcharshash.Add(Char.Parse("7"), 55);
            this._numericcharshash.Add(Char.Parse("8"), 56);
            this._numericcharshash.Add(Char.Parse("9"), 57);



            this._numericcharsrankhash.Add(Char.Parse("0"), 0);
            this._numericcharsrankhash.Add(Char.Parse("1"), 1);
            this._numericcharsrankhash.Add(Char.Parse("2"), 2);
            this._numericcharsrankhash.Add(Char.Parse("3"), 3);
            this._numericcharsrankhash.Add(Char.Parse("4"), 4);
            this._numericcharsrankhash.Add(Char.Parse("5"), 5);
            this._numericcharsrankhash.Add(Char.Parse("6"), 6);
            this._numericcharsrankhash.Add(Char.Parse("7"), 7);
            this._numericcharsrankhash.Add(Char.Parse("8"), 8);
            this._numericcharsrankhash.Add(Char.Parse("9"), 9);


            this._bigalphabethash.Add(Char.Parse("A"), 65);
            this._bigalphabethash.Add(Char.Parse("B"), 66);
            this._bigalphabethash.Add(Char.Parse("C"), 67);
            this._bigalphabethash.Add(Char.Parse("D"), 68);
            this._bigalphabethash.Add(Char.Parse("E"), 69);
            this._bigalphabethash.Add(Char.Parse("F"), 70);
            this._bigalphabethash.Add(Char.Parse("G"), 71);
            this._bigalphabethash.Add(Char.Parse("H"), 72);
            this._bigalphabethash.Add(Char.Parse("I"), 73);
            this._bigalphabethash.Add(Char.Parse("J"), 74);
            this._bigalphabethash.Add(Char.Parse("K"), 75);
            this._bigalphabethash.Add(Char.Parse("L"), 76);
            this._bigalphabethash.Add(Char.Parse("M"), 77);
            this._bigalphabethash.Add(Char.Parse("N"), 78);
            this._bigalphabethash.Add(Char.Parse("O"), 79);
            this._bigalphabethash.Add(Char.Parse("P"), 80);
            this._bigalphabethash.Add(Char.Parse("Q"), 81);
            this._bigalphabethash.Add(Char.Parse("R"), 82);
            this._bigalphabethash.Add(Char.Parse("S"), 83);
            this._bigalphabethash.Add(Char.Parse("T"), 84);
            this._bigalphabethash.Add(Char.Parse("U"), 85);
            this._bigalphabethash.Add(Char.Parse("V"), 86);
            this._bigalphabethash.Add(Char.Parse("W"), 87);
            this._bigalphabethash.Add(Char.Parse("X"), 88);
            this._bigalphabethash.Add(Char.Parse("Y"), 89);
            this._bigalphabethash.Add(Char.Parse("Z"), 90);


            this._bigalphabetrankhash.Add(Char.Parse("A"), 36);
            this._bigalphabetrankhash.Add(Char.Parse("B"), 37);
            this._bigalphabetrankhash.Add(Char.Parse("C"), 38);
            this._bigalphabetrankhash.Add(Char.Parse("D"), 39);
            this._bigalphabetrankhash.Add(Char.Parse("E"), 40);
            this._bigalphabetrankhash.Add(Char.Parse("F"), 41);
            this._bigalphabetrankhash.Add(Char.Parse("G"), 42);
            this._bigalphabetrankhash.Add(Char.Parse("H"), 43);
            this._bigalphabetrankhash.Add(Char.Parse("I"), 44);
            this._bigalphabetrankhash.Add(Char.Parse("J"), 45);
            this._bigalphabetrankhash.Add(Char.Parse("K"), 46);
            this._bigalphabetrankhash.Add(Char.Parse("L"), 47);
            this._bigalphabetrankhash.Add(Char.Parse("M"), 48);
            this._bigalphabetrankhash.Add(Char.Parse("N"), 50);
            this._bigalphabetrankhash.Add(Char.Parse("O"), 51);
            this._bigalphabetrankhash.Add(Char.Parse("P"), 52);
            this._bigalphabetrankhash.Add(Char.Parse("Q"), 53);
            this._bigalphabetrankhash.Add(Char.Parse("R"), 54);
            this._bigalphabetrankhash.Add(Char.Parse("S"), 55);
            this._bigalphabetrankhash.Add(Char.Parse("T"), 56);
            this._bigalphabetrankhash.Add(Char.Parse("U"), 57);
            this._bigalphabetrankhash.Add(Char.Parse("V"), 58);
            this._bigalphabetrankhash.Add(Char.Parse("W"), 59);
            this._bigalphabetrankhash.Add(Char.Parse("X"), 60);
            this._bigalphabetrankhash.Add(Char.Parse("Y"), 61);
            this._bigalphabetrankhash.Add(Char.Parse("Z"), 62);

            this._smallalphabethash.Add(Char.Parse("a"), 97);
            this._smallalphabethash.Add(Char.Parse("b"), 98);
            this._smallalphabethash.Add(Char.Parse("c"), 99);
            this._smallalphabethash.Add(Char.Parse("d"), 100);
            this._smallalphabethash.Add(Char.Parse("e"), 101);
            this._smallalphabethash.Add(Char.Parse("f"), 102);
            this._smallalphabethash.Add(Char.Parse("g"), 103);
            this._smallalphabethash.Add(Char.Parse("h"), 104);
            this._smallalphabethash.Add(Char.Parse("i"), 105);
            this._smallalphabethash.Add(Char.Parse("j"), 106);
            this._smallalphabethash.Add(Char.Parse("k"), 107);
            this._smallalphabethash.Add(Char.Parse("l"), 108);
            this._smallalphabethash.Add(Char.Parse("m"), 109);
            this._smallalphabethash.Add(Char.Parse("n"), 110);
            this._smallalphabethash.Add(Char.Parse("o"), 111);
            this._smallalphabethash.Add(Char.Parse("p"), 112);
            this._smallalphabethash.Add(Char.Parse("q"), 113);
            this._smallalphabethash.Add(Char.Parse("r"), 114);
            this._smallalphabethash.Add(Char.Parse("s"), 115);
            this._smallalphabethash.Add(Char.Parse("t"), 116);
            this._smallalphabethash.Add(Char.Parse("u"), 117);
            this._smallalphabethash.Add(Char.Parse("v"), 118);
            this._smallalphabethash.Add(Char.Parse("w"), 119);
            this._smallalphabethash.Add(Char.Parse("x"), 120);
            this._smallalphabethash.Add(Char.Parse("y"), 121);
            this._smallalphabethash.Add(Char.Parse("z"), 122);


            this._smallalphabetrankhash.Add(Char.Parse("a"), 10);
            this._smallalphabetrankhash.Add(Char.Parse("b"), 11);
            this._smallalphabetrankhash.Add(Char.Parse("c"), 12);
            this._smallalphabetrankhash.Add(Char.Parse("d"), 13);
            this._smallalphabetrankhash.Add(Char.Parse("e"), 14);
            this._smallalphabetrankhash.Add(Char.Parse("f"), 15);
            this._smallalphabetrankhash.Add(Char.Parse("g"), 16);
            this._smallalphabetrankhash.Add(Char.Parse("h"), 17);
            this._smallalphabetrankhash.Add(Char.Parse("i"), 18);
            this._smallalphabetrankhash.Add(Char.Parse("j"), 19);
            this._smallalphabetrankhash.Add(Char.Parse("k"), 20);
            this._smallalphabetrankhash.Add(Char.Parse("l"), 21);
            this._smallalphabetrankhash.Add(Char.Parse("m"), 22);
            this._smallalphabetrankhash.Add(Char.Parse("n"), 23);
            this._smallalphabetrankhash.Add(Char.Parse("o"), 24);
            this._smallalphabetrankhash.Add(Char.Parse("p"), 25);
            this._smallalphabetrankhash.Add(Char.Parse("q"), 26);
            this._smallalphabetrankhash.Add(Char.Parse("r"), 27);
            this._smallalphabetrankhash.Add(Char.Parse("s"), 28);
            this._smallalphabetrankhash.Add(Char.Parse("t"), 29);
            this._smallalphabetrankhash.Add(Char.Parse("u"), 30);
            this._smallalphabetrankhash.Add(Char.Parse("v"), 31);
            this._smallalphabetrankhash.Add(Char.Parse("w"), 32);
            this._smallalphabetrankhash.Add(Char.Parse("x"), 33);
            this._smallalphabetrankhash.Add(Char.Parse("y"), 34);
            this._smallalphabetrankhash.Add(Char.Parse("z"), 35);


            #region _caseinsensitivealphabetrankhash
            // Upper and lower case letters share ranks 0 to 25, and this sharing is what makes
            // comparisons case-insensitive.
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("A"), 0);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("B"), 1);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("C"), 2);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("D"), 3);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("E"), 4);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("F"), 5);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("G"), 6);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("H"), 7);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("I"), 8);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("J"), 9);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("K"), 10);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("L"), 11);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("M"), 12);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("N"), 13);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("O"), 14);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("P"), 15);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("Q"), 16);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("R"), 17);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("S"), 18);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("T"), 19);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("U"), 20);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("V"), 21);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("W"), 22);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("X"), 23);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("Y"), 24);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("Z"), 25);

            this._caseinsensitivealphabetrankhash.Add(Char.Parse("a"), 0);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("b"), 1);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("c"), 2);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("d"), 3);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("e"), 4);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("f"), 5);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("g"), 6);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("h"), 7);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("i"), 8);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("j"), 9);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("k"), 10);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("l"), 11);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("m"), 12);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("n"), 13);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("o"), 14);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("p"), 15);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("q"), 16);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("r"), 17);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("s"), 18);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("t"), 19);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("u"), 20);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("v"), 21);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("w"), 22);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("x"), 23);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("y"), 24);
            this._caseinsensitivealphabetrankhash.Add(Char.Parse("z"), 25);



            #endregion _caseinsensitivealphabetrankhash

            // Digit ranks 0 to 9 and letter ranks 0 to 25 overlap, so this table is only used to
            // test whether a key exists.
            foreach (KeyValuePair<char, int> each in _numericcharsrankhash)
            {
                _alphanumericcharscaseinsensitiverankhash.Add(each.Key, each.Value);
            }

            foreach (KeyValuePair<char, int> each in _caseinsensitivealphabetrankhash)
            {
                _alphanumericcharscaseinsensitiverankhash.Add(each.Key, each.Value);
            }


            //NonAlphaNumericChars
            for (int i = 1; i <= 255; i++)
            {
                if (!(i >= 48 & i <= 57) && !(i >= 65 & i <= 90) && !(i >= 97 & i <= 122))
                {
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
                    this._asciicharscaseinsensitivehash.Add(Convert.ToChar(i), i);
                }
            }


            //End
        }

        public bool IsEqualCaseSensitive(string tocheck, string pattern)
        {
            return tocheck.Equals(pattern);
        }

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

        public bool StartsWithPatternCaseInsensitive(string tocheck, string pattern)
        {
            ////DataID's that contain "-" Must have their "-" shown.
            if (!pattern.Contains("-"))
            {
                tocheck = tocheck.Replace("-", "");
            }
            
            bool IsMatch = false;

            long lenToCheck = tocheck.Length;
            long lenPattern = pattern.Length;


            // Prefix match: the code must be at least as long as the pattern, and only the
            // pattern's length is compared.
            if (lenToCheck >= lenPattern)
            {
                IsMatch = true;

                for (int i = 0; i <= lenPattern - 1; i++)
                {
                    if (pattern[i] != Char.Parse("?"))
                    {


                        if (pattern[i] != tocheck[i])
                        {
                            // Different characters still match when both are letters of the same
                            // rank, as 'a' and 'A' do; any other difference fails.
                            if (_caseinsensitivealphabetrankhash.ContainsKey(pattern[i]) && _caseinsensitivealphabetrankhash.ContainsKey(tocheck[i]))
                            {
                                if (_caseinsensitivealphabetrankhash[pattern[i]] != _caseinsensitivealphabetrankhash[tocheck[i]])
                                {
                                    IsMatch = false;
                                    break;
                                }

                            }
                            else
                            {
                                IsMatch = false;
                                break;
                            }

                        }
                    }
                }
            }


            return IsMatch;
        }

        public bool StartsWithPatternCaseSensitive(string tocheck, string pattern)
        {
            bool IsMatch = false;

            long lenToCheck = tocheck.Length;
            long lenPattern = pattern.Length;


            if (lenToCheck >= lenPattern)
            {
                IsMatch = true;

                for (int i = 0; i <= lenPattern - 1; i++)
                {
                    if (pattern[i] != Char.Parse("?"))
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
            return check == Char.Parse("?");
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
            return !this._alphanumericcharscaseinsensitiverankhash.ContainsKey(check) && check != Char.Parse("?");
        }

        private bool IsAlphaNumericOrWildCard(char check)
        {
            return this._alphanumericcharscaseinsensitiverankhash.ContainsKey(check) && check == Char.Parse("?");

        }

        /// <summary>
        /// Turns the code and both bounds into numbers and checks From &lt;= code &lt;= To. In
        /// From, ? becomes 0; in To, ? becomes 9.
        /// </summary>
        public bool StartsWithRangePatternCaseInsensitive(string tocheck, string fromPattern, string toPattern)
        {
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

            ArithmeticFrom = ArithmeticFrom.Replace("?", "0");
            ArithmeticFrom = ArithmeticFrom.Replace("-", "");

            ArithmeticTo = ArithmeticTo.Replace("?", "9");
            ArithmeticTo = ArithmeticTo.Replace("-", "");

            ArithmeticCheck = ArithmeticCheck.Replace("-", "");


            foreach (char c in _caseinsensitivealphabetrankhash.Keys)
            {
                // Digits stay as they are (ranks 0 to 9) and each letter, of either case, becomes
                // its rank after them as two digits, so 'A' becomes "10" and 'Z' "35".
                string digits = (_caseinsensitivealphabetrankhash[c] + 10).ToString();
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


            ulong llToCheck = 0;
            ulong llFromPattern = 0;
            ulong llToPattern = 0;

            // The match fails if any string does not parse as ulong, including one too long for
            // its range.
            if (ulong.TryParse(ArithmeticCheck, out llToCheck) && ulong.TryParse(ArithmeticFrom, out llFromPattern) && ulong.TryParse(ArithmeticTo, out llToPattern) && llToCheck >= llFromPattern & llToCheck <= llToPattern)
            {
                IsMatch = true;
            }


            return IsMatch;
        }

    }       // Class
}           // Namespace
