// File: RowCALC.cs
//
// IMPORTANT: ALL COMMENTS RELATING TO THIS CLASS SHOULD BE ADDED TO THE MAIN //ROWCODE.DOC DOCUMENT ALONG WITH ANY STANDARD COMMENTS.

using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;

namespace Sage.ReportObjects
{
    /// <summary>
    /// Splits a CALC row text into string tokens once, in the constructor; Parts returns that same
    /// list, and IsIFTHENELSE scans it.
    /// </summary>
    public class RowCALC
    {
        private string _FrxCALC;
        private string _formatcode;
        private List<string> _parts = new List<string>();
        private HashSet<char> _rowcodestopbufferingchars = new HashSet<char>();

        public RowCALC(string FrxCALC)
        {   
            // The trailing space makes sure a row code at the end of the text still meets a stop
            // character and is stored.
            _FrxCALC = Strings.Trim(FrxCALC) + " ";
            // The stop set must be filled before GetCalcParts runs, because the tokenizer reads
            // it.
            SetUpRowCodeStopBufferingChars();
            GetCalcParts();
        }

        public List<string> Parts
        {
            get
            {
                return _parts;
            }
        }

        /// <summary>
        /// Stop characters end a row code or number, and when met on their own they flush the
        /// buffer as a part, so spaces and brackets are stored as parts too.
        /// </summary>
        private void SetUpRowCodeStopBufferingChars()
        {
            _rowcodestopbufferingchars.Add('(');
            _rowcodestopbufferingchars.Add(')');
            _rowcodestopbufferingchars.Add('=');
            _rowcodestopbufferingchars.Add('"');
            _rowcodestopbufferingchars.Add('/');
            _rowcodestopbufferingchars.Add('*');
            _rowcodestopbufferingchars.Add('-');
            _rowcodestopbufferingchars.Add('+');
            _rowcodestopbufferingchars.Add(' ');
            _rowcodestopbufferingchars.Add('<');
            _rowcodestopbufferingchars.Add('>');
        }
        private void GetCalcParts()
        {
            // previouschar holds the first character of the last stored part, or '\0' before any
            // part exists, and decides whether a '+' is kept.
            char previouschar = '\0';
            string temp = "";
            for (int i = 0; i <= _FrxCALC.Length - 1; i++)
            {
                // Keywords are recognised as soon as temp equals IF, ELSE or THEN, ignoring case,
                // and are stored upper-case, so "if" gives "IF".
                temp = temp + _FrxCALC[i];
                if (String.Compare(temp, "IF", true) == 0)
                {
                    _parts.Add("IF");
                    temp = "";
                //IF Statement
                //--------------

                }
                else if (String.Compare(temp, "ELSE", true) == 0)
                {
                    _parts.Add("ELSE");
                    temp = "";
                //IF Statement
                //--------------

                }
                else if (String.Compare(temp, "THEN", true) == 0)
                {
                    _parts.Add("THEN");
                    temp = "";
                //IF Statement
                //--------------

                }
                else if (temp == "\"")
                {
                    //txt
                    //----------

                    // It's a constant.
                    for (int ii = i + 1; ii <= this._FrxCALC.Length - 1; ii++)
                    {
                        // Copies through the closing quote and stores the constant with both
                        // quotes, leaving i on the closing quote; an unclosed quote consumes the
                        // rest of the text without storing anything.
                        i = ii;
                        temp = temp + _FrxCALC[ii];
                        if (this._FrxCALC[ii] == '"')
                        {
                            _parts.Add(temp);
                            temp = "";
                            break; 
                        }
                    }
                    //End
                }
                else if (temp == "@")
                {
                    //ROW CODES
                    //----------
                    for (int ii = i + 1; ii <= this._FrxCALC.Length - 1; ii++)
                    {
                        // The stop character is left for the next pass: "@A1=" stores "@A1" and
                        // then "=".
                        if (_rowcodestopbufferingchars.Contains(this._FrxCALC[ii]) == true)
                        {
                            _parts.Add(temp);
                            temp = "";
                            break;                         
                        }
                        else
                        {
                            temp = temp + _FrxCALC[ii];
                            i = ii;
                        }
                    }
                    //End
                }
                else  if (Convert.ToInt16(_FrxCALC[i]) >= 48 & Convert.ToInt16( _FrxCALC[i]) <= 57)
                {               
                    //Numerical
                    //----------
                    bool dotaddedalready = false;
                    for (int ii = i + 1; ii <= this._FrxCALC.Length - 1; ii++)
                    {
                        if (Convert.ToInt16( _FrxCALC[ii]) >= 48 & Convert.ToInt16( _FrxCALC[ii]) <= 57 || !dotaddedalready & _FrxCALC[ii] == '.')
                        {
                            temp = temp + _FrxCALC[ii];
                            i = ii;
                            if (_FrxCALC[ii] == '.')
                            {
                                dotaddedalready = true;
                            }
                            if (ii == this._FrxCALC.Length - 1)
                            {
                                _parts.Add(temp);
                                break; 
                            }
                        }
                        else if (_rowcodestopbufferingchars.Contains(this._FrxCALC[ii]) || (dotaddedalready && this._FrxCALC[ii] == '.'))
                        {
                            _parts.Add(temp);
                            temp = "";
                            break;
                        }
                        
                    }
                    //End
                }
                else if (_rowcodestopbufferingchars.Contains(this._FrxCALC[i]))
                {
                    // A '+' is dropped as a unary sign when it comes first or follows a part
                    // beginning with N, F, E, a space or a bracket: "+5" and "IF +5" lose the '+',
                    // while "1+2" keeps it.
                    if (_FrxCALC[i] == '+' && (previouschar == 'N' | previouschar == 'F' | previouschar == 'E' | previouschar == '\0' | previouschar == ' ' | previouschar == ')' | previouschar == '('))
                    {
                        //Remove the + since we're going straight into the value
                        temp = "";
                    }

                    if (!String.IsNullOrEmpty(temp))
                    {
                        this._parts.Add(temp);
                    }

                    temp = "";
                }
                if (this._parts.Count > 0)
                {
                    // Every stored part is non-empty, so index 0 is always present.
                    previouschar = this._parts[this._parts.Count - 1][0];
                }
            }

        }
        /// <summary>
        /// Returns a boxed bool that is true when any part is exactly IF, THEN or ELSE; quoted text
        /// such as "IF" keeps its quotes and does not count.
        /// </summary>
        public Object IsIFTHENELSE
        {
            get
            {
                bool isifthenelse = false;
                foreach (string part in _parts)
                {
                    if (part == "IF" | part == "THEN" | part == "ELSE")
                    {
                        isifthenelse = true;
                    }
                }
                return isifthenelse;
            }
        }
    }
}
