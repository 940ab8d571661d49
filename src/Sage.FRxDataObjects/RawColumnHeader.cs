/*
 * Holds one column header's text and its row, column and column-span placement, all as strings.
 */
namespace Sage.FRxDataObjects
{
    //EXAMPLE: '{CH}0013150Actual Current Period                                         {CH}'
    public class RawColumnHeader
    {
        public string ID { get; set; }
        public string Row_Number { get; set; }
        public string Column_Number { get; set; }
        /// <summary>
        /// Start and end column are not compared, so a reversed span is kept as given.
        /// </summary>
        public string Start_Column { get; set; }
        public string End_Column { get; set; }
        public string Description { get; set; }
    }
}
