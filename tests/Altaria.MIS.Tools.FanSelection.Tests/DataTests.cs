/*
 * Checks the data layer: Recordset as a cursor over a DataTable, how FanDataDb handles a database
 * file that is not there, and how WorkingDirectory sets, moves and resets its folder. The two
 * WorkingDirectory tests change the folder that later database reads resolve against, so each one
 * puts the default back in a finally block even when an assertion fails.
 */
using System;
using System.Data;
using System.IO;
using Altaria.MIS.Tools.FanSelection.Common;
using Altaria.MIS.Tools.FanSelection.Data.Shared;
using Xunit;

namespace Altaria.MIS.Tools.FanSelection.Tests
{
    public class DataTests
    {
        [Fact]
        public void RecordsetWalksTheRowsAndReadsDbNullAsNull()
        {
            var table = new DataTable();
            table.Columns.Add("Size", typeof(int));
            table.Columns.Add("Note", typeof(string));
            table.Rows.Add(150, "first");
            table.Rows.Add(165, DBNull.Value);
            var recordset = new Recordset(table);

            // A new Recordset sits on the first row with Bof true; two MoveNext calls walk from
            // 150 to 165 and then past the end to Eof.
            Assert.True(recordset.Bof);
            Assert.Equal(150, recordset["Size"]);
            recordset.MoveNext();
            // The second row's Note holds DBNull.Value, which the indexer gives back as null.
            Assert.Null(recordset["Note"]);
            recordset.MoveNext();
            Assert.True(recordset.Eof);
            // From Eof, MovePrevious steps back onto the last row, and GetValue reads a column by
            // name as the indexer does.
            recordset.MovePrevious();
            Assert.Equal(165, recordset.GetValue("Size"));
            recordset.MoveFirst();
            Assert.Equal("first", recordset["Note"]);
        }

        [Fact]
        public void AnEmptyRecordsetStartsAtEof()
        {
            // A table with no rows and no columns starts with Eof already true.
            var recordset = new Recordset(new DataTable());

            Assert.True(recordset.Eof);
            Assert.False(recordset.HasRows);
        }

        [Fact]
        public void AMissingDatabaseFileIsReportedAndNotCreated()
        {
            // A fresh GUID folder under the temp path, so no database file can already be there.
            var directory = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            WorkingDirectory.Set(directory);
            try
            {
                var error = Assert.Throws<FileNotFoundException>(() => FanDataDb.Instance.GetRecordset("select * from fandat_s"));

                var path = Path.Combine(directory, "Data", "fan_data.db");
                Assert.Contains(path, error.Message);
                // Opening must not leave an empty database file behind at the expected path.
                Assert.False(File.Exists(path));
            }
            finally
            {
                WorkingDirectory.SetDefault();
            }
        }

        [Fact]
        public void WorkingDirectoryIsSetMovedAndReset()
        {
            var root = Path.GetTempPath();
            try
            {
                WorkingDirectory.Set(root);
                // Move goes into the named subfolder of the current directory.
                WorkingDirectory.Move("Data");
                Assert.Equal(Path.Combine(root, "Data"), WorkingDirectory.Directory);
            }
            finally
            {
                WorkingDirectory.SetDefault();
            }
            // After SetDefault the directory is AppContext.BaseDirectory again.
            Assert.Equal(AppContext.BaseDirectory, WorkingDirectory.Directory);
        }
    }
}
