// Lists the report folders and reports of a metadata database (a SQLite file made from
// src/Evdavia.NET.Metadata/metadata_schema.sql) and prints each report's SQL.
// Run: mono ListReports.exe metadata.db
using System;
using Evdavia.NET.Metadata;

class Program
{
    static void Main(string[] args)
    {
        var metadata = new SVDMetadata("Data Source=" + args[0], "");
        foreach (ReportFolder folder in metadata.ReportFolders)
        {
            Console.WriteLine("Folder " + folder.ID + ": " + folder.Name);
            foreach (Report report in folder.Reports)
            {
                Console.WriteLine("Report " + report.ID + ":");
                Console.WriteLine(new SQLStatement(report));
                Console.WriteLine();
            }
        }
    }
}
