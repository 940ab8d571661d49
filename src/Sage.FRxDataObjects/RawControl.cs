/*
 * Holds a major and a minor version string and tests them against one exact accepted pair.
 */
namespace Sage.FRxDataObjects
{
    //sample lines - "<00001    6.7          11027"
    public class RawControl
    {
        public string Major { get; set; }
        public string Minor { get; set; }

        /// <summary>
        /// Uses exact ordinal string equality, so a null, padded or differently written value such
        /// as "6.70" returns false.
        /// </summary>
        public bool IsValidForConverter()
        {
            //must match 6.7 11027
            return (this.Major == "6.7" && this.Minor == "11027");
        }

    }
}
