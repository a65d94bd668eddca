/*
 * Builds SQLite connections to database files kept in a Data/DB folder beside the loaded assembly.
 * The static constructor fixes that folder once and exposes the base directory through the
 * PreLoadSQLite_BaseDirectory environment variable; both public methods share one builder, then
 * open the connection synchronously or asynchronously and hand it, open, to the caller to dispose.
 */
using System.IO;
using System.Threading.Tasks;
using Microsoft.Data.Sqlite;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Core.Shared
{
    internal static class Db
    {
        private const string Directory = @"Data/DB";

        private static readonly string DataDirectoryPath;

        static Db()
        {
            // Location can be empty for some load contexts. An empty base path then resolves
            // Data/DB against the current directory.
            var baseDirectory = Path.GetDirectoryName(typeof(Db).Assembly.Location) ?? "";
            DataDirectoryPath = Path.Combine(baseDirectory, Directory);


            System.Environment.SetEnvironmentVariable("PreLoadSQLite_BaseDirectory", baseDirectory);
        }

        public static SqliteConnection CreateOpenConnection(string dbName)
        {
            var connection = CreateConnection(dbName);
            connection.Open();
            return connection;
        }
        public static async Task<SqliteConnection> CreateOpenConnectionAsync(string dbName)
        {
            var connection = CreateConnection(dbName);
            await connection.OpenAsync();
            return connection;
        }
        private static SqliteConnection CreateConnection(string dbName)
        {
            var path = Path.Combine(DataDirectoryPath, dbName);
            // Checked up front because opening a missing path with the default connection mode
            // would create a new empty database instead of failing.
            if (!File.Exists(path))
            {
                throw new FileNotFoundException($"database not found: {path}");
            }

            var connectionStringBuilder = new SqliteConnectionStringBuilder
            {
                DataSource = path
            };

            return new SqliteConnection(connectionStringBuilder.ConnectionString);
        }
    }
}
