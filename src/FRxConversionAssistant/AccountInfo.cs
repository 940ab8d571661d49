namespace FRxConversionAssistant
{
    /// <summary>
    /// One account of the target workbook's data. AccountNumberCompanyCode is its key: the value
    /// that the mappings write for it.
    /// </summary>
    public class AccountInfo
    {
        public string AccountNumber { get; set; }

        public string CompanyCode { get; set; }

        public string AccountDescription { get; set; }

        public string AccountType { get; set; }

        public string AccountNumberCompanyCode { get; set; }
    }
}
