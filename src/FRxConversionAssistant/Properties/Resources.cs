using System.Drawing;

namespace FRxConversionAssistant.Properties
{
    /// <summary>
    /// The resources that the controls use.
    /// </summary>
    internal static class Resources
    {
        internal static Icon warningicon1
        {
            get { return SystemIcons.Warning; }
        }

        internal static string string4
        {
            get { return "!"; }
        }
    }
}
