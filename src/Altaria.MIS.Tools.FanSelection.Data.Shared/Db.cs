/*
 * Opens SQLite database files kept in a Data folder under the working directory and runs queries
 * against them. Subclasses supply only the file name. CreateOpenConnection checks that the file
 * exists before it opens a version 3 connection. GetRecordset uses such a connection to load a
 * whole query result into a DataTable. It then wraps that table in a Recordset, which stays
 * readable after the connection is disposed.
 */
using System;
using System.Data;
using System.Data.SQLite;
using System.IO;

using Altaria.MIS.Tools.FanSelection.Common;

namespace Altaria.MIS.Tools.FanSelection.Data.Shared
{
    public abstract class Db
    {
        private const string DataDirectory = "Data";

        private readonly string _dbName;

        protected Db(string dbName)
        {
            _dbName = dbName;
        }

        private string GetDbPath()
        {
            return Path.Combine(WorkingDirectory.Directory, DataDirectory, _dbName);
        }

        /// <summary>
        /// The caller owns the returned open connection and must dispose it.
        /// </summary>
        public SQLiteConnection CreateOpenConnection()
        {
            var dbPath = GetDbPath();
            // The existence check comes first, so a missing file is reported with its full path
            // before any connection is attempted.
            CheckDbExists(dbPath);

            var connectionStringBuilder = new SQLiteConnectionStringBuilder
            {
                DataSource = dbPath,
                Version = 3
            };

            var connection = new SQLiteConnection(connectionStringBuilder.ConnectionString);
            connection.Open();
            return connection;
        }

        private void CheckDbExists(string dbPath)
        {
            if (!File.Exists(dbPath))
            {
                throw new FileNotFoundException(@"database not found: " + dbPath);
            }
        }

        public Recordset GetRecordset(string query)
        {
            return new Recordset(GetDataTableSqlite(query));
        }

        private DataTable GetDataTableSqlite(string query)
        {
            var datatable = new DataTable();
            using (var connection = CreateOpenConnection())
            {
                using (var command = new SQLiteCommand(query, connection))
                {
                    using (var reader = command.ExecuteReader())
                    {
                        // Load reads every row before the reader and connection are disposed.
                        datatable.Load(reader);
                    }
                }
            }
            return datatable;
        }
    }
}
