/*
 * Ties a tree unit number and a link number to a row format by name, ID and link text, all held as
 * strings; nothing here checks that the row format exists.
 */
namespace Sage.FRxDataObjects
{
    // {TLD}1  1  1   2P DEMO_Logic                              1P Prod: IncStmt                             TLD-{TLD}
    public class RawTreeLinkDetail
    {
        public string ID { get; set; }
        public string Unit_Number { get; set; }
        public string Link_Number { get; set; }
        public string Row_Format_Name { get; set; }
        public string Row_Format_ID { get; set; }
        public string Row_Format_Link { get; set; }
    }
}
