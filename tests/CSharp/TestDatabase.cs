using System;
using System.IO;
using Microsoft.Data.Sqlite;

namespace Tests
{
    /// <summary>Makes a SQLite file from a schema file shipped beside the tests, then runs the test's own statements on it.</summary>
    internal static class TestDatabase
    {
        public static string Create(string schemaFile, string sql)
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".db");
            Run(path, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, schemaFile)) + sql);
            return path;
        }

        public static void Run(string path, string sql)
        {
            using (var cn = new SqliteConnection("Data Source=" + path))
            {
                cn.Open();
                new SqliteCommand(sql, cn).ExecuteNonQuery();
            }
        }
    }
}
