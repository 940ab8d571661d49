/*
 * Link kind holding a worksheet link text; its IsMatch throws an Exception on every call.
 */
using System;

namespace Sage.ReportObjects
{
    public class WorksheetLink : LinkBase
    {
        public string Link;

        public override bool IsMatch(string text)
        {
            throw new Exception("Matching not supported on worksheet link");
        }
    }       // Class
}           // Namespace
