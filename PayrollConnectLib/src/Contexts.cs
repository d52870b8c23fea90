/*
 * Describes where each kind of payroll install keeps its data and opens connections to it.
 * MeridianDbContext holds server, database and credentials for two PostgreSQL databases and builds
 * Npgsql connections. WageEasyDbContext holds one SQLite file path. Each open method returns a
 * connection that is already open, and the caller owns it and must dispose it. DbTypeEnum tells
 * the two kinds of install apart.
 */
using System.Data.Common;
using Microsoft.Data.Sqlite;
using Npgsql;

namespace ClientServicesConfigLib
{
    public enum DbTypeEnum
    {
        Meridian,
        WageEasy
    }
}

namespace MeridianConnectLib
{
    // A Meridian install: its payroll database and the common database, both on PostgreSQL
    // (server "host" or "host:port").
    public class MeridianDbContext
    {
        public string PayrollServerName { get; set; }
        public string PayrollDatabaseName { get; set; }
        public string PayrollUserName { get; set; }
        public string PayrollPassword { get; set; }
        public string CommonServerName { get; set; }
        public string CommonDatabaseName { get; set; }
        public string CommonUserName { get; set; }
        public string CommonPassword { get; set; }

        /// <summary>
        /// Controllers pass this as a method group, so every call reads the properties at that
        /// moment and opens a new connection.
        /// </summary>
        internal DbConnection OpenPayroll() => Open(PayrollServerName, PayrollDatabaseName, PayrollUserName, PayrollPassword);

        internal DbConnection OpenCommon() => Open(CommonServerName, CommonDatabaseName, CommonUserName, CommonPassword);

        static DbConnection Open(string server, string database, string user, string password)
        {
            // The builder assembles the string from separate values, so a password with ';' or '='
            // stays one value.
            var connection = new NpgsqlConnection(new NpgsqlConnectionStringBuilder { Host = server, Database = database, Username = user, Password = password }.ConnectionString);
            connection.Open();
            return connection;
        }
    }
}

namespace WageEasyConnectLib
{
    // A WageEasy install: its payroll database is a SQLite file.
    public class WageEasyDbContext
    {
        public string WePayrollDbFullName { get; set; }

        internal DbConnection Open()
        {
            // ReadWrite mode opens an existing file but does not create one, so a wrong path makes
            // Open throw instead of making an empty database.
            var connection = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = WePayrollDbFullName, Mode = SqliteOpenMode.ReadWrite }.ConnectionString);
            connection.Open();
            return connection;
        }
    }
}
