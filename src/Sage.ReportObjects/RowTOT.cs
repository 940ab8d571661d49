// File: RowTOT.cs
//
// IMPORTANT: ALL COMMENTS RELATING TO THIS CLASS SHOULD BE ADDED TO THE MAIN //ROWCODE.DOC DOCUMENT ALONG WITH ANY STANDARD COMMENTS.

using System;
using System.Collections.Generic;
using Microsoft.VisualBasic;

namespace Sage.ReportObjects
{
    /// <summary>
    /// Splits a TOT row text in the constructor: '+', '-' and each space become their own parts,
    /// and quoted constants and digit runs become single parts.
    /// </summary>
    public class RowTOT
    {
        private string _FrxTOT;
        private List<string> _parts = new List<string>();

        public RowTOT(string FrxTOT)
        {
            // The trailing space makes sure a digit run ends on a non-digit and is stored inside
            // the loop; it also adds a final " " part.
            _FrxTOT = Strings.Trim(FrxTOT) + " ";
            GetCalcParts();
        }

        public List<string> Parts
        {
            get
            {
                return _parts;
            }
        }


        private void GetCalcParts()
        {
            string temp = "";
            for (int i = 0; i <= _FrxTOT.Length - 1; i++)
            {
                // Characters that match no branch stay in temp and become a prefix of the next
                // number, so "R10" is stored as one part.
                temp = temp + _FrxTOT[i];
                if (_FrxTOT[i] == '+')
                {
                    //Remove initial + if no other commands proceed it.
                    if (i > 0)
                    {
                        _parts.Add("+");
                    }
                    temp = "";
                }
                else if (_FrxTOT[i] == '-')
                {
                    this._parts.Add("-");
                    temp = "";
                }
                else if (_FrxTOT[i] == ' ')
                {
                    this._parts.Add(" ");
                    temp = "";

                }
                else if (temp == "\"")
                {
                    //txt
                    //----------

                    // It's a constant.
                    for (int ii = i + 1; ii <= this._FrxTOT.Length - 1; ii++)
                    {
                        // Stores the constant with both quotes and leaves i on the closing quote;
                        // an unclosed quote consumes the rest of the text without storing it.
                        i = ii;
                        temp = temp + _FrxTOT[ii];
                        if (this._FrxTOT[ii] == '"')
                        {
                            _parts.Add(temp);
                            temp = "";
                            break; 
                        }
                    }
                    //End
                }
                else if (Convert.ToInt16(_FrxTOT[i]) >= 48 & Convert.ToInt16(_FrxTOT[i]) <= 57)
                {                    //Numerical
                    //----------
                    for (int ii = i + 1; ii <= this._FrxTOT.Length - 1; ii++)
                    {
                        // Only digits extend the run: "1.5" stores "1" and then ".5", because the
                        // non-digit that ends a run is left for the next pass.
                        if (Convert.ToInt16(_FrxTOT[ii]) >= 48 & Convert.ToInt16(_FrxTOT[ii]) <= 57)
                        {
                            temp = temp + _FrxTOT[ii];
                            i = ii;
                            if (ii == this._FrxTOT.Length - 1)
                            {
                                _parts.Add(temp);
                                break; 
                            }
                        }
                        else
                        {
                            _parts.Add(temp);
                            temp = "";
                            break;
                        }
                    }
                    //End
                    if (!String.IsNullOrEmpty(temp))
                    {
                        this._parts.Add(temp);
                    }
                }
            }

        }
    }
}
