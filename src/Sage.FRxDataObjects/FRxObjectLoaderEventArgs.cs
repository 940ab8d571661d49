/*
 * Carries a status message and a percent value as read-only event data, set once through an
 * internal constructor.
 */
using System;

namespace Sage.FRxDataObjects
{
    public class FRxObjectLoaderEventArgs : EventArgs
    {
        string _status;
        int _percent;

        /// <summary>
        /// Both values are stored as given; percent is not checked against any range.
        /// </summary>
        internal FRxObjectLoaderEventArgs(string status, int percent)
        {
            _status = status;
            _percent = percent;
        }

        public string Status
        {
            get
            {
                return _status;
            }
        }

        public int Percent
        {
            get 
            {
                return _percent;
            }
        }
    }
}
