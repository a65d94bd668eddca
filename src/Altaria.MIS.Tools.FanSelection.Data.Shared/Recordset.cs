/*
 * Wraps a loaded DataTable with a movable row cursor. Index selects the current row, the Move
 * methods shift it, and column lookups read from that row, returning null for database nulls.
 */
using System;
using System.Data;

namespace Altaria.MIS.Tools.FanSelection.Data.Shared
{
    public class Recordset
    {
        private readonly DataTable _dataTable;

        public Recordset(DataTable dataTable)
        {
            _dataTable = dataTable ?? throw new ArgumentNullException(nameof(dataTable));
        }

        public int Index { get; private set; }

        public bool HasRows => TotalRows > 0;

        public int TotalRows => _dataTable.Rows.Count;

        /// <summary>
        /// Eof becomes true once MoveNext steps past the last row. With zero rows it is true at
        /// once, since Index starts at 0.
        /// </summary>
        public bool Eof => TotalRows == Index;

        public bool Bof => Index == GetFirstIndex();

        public object this[string columnName]
        {
            get
            {
                if (string.IsNullOrWhiteSpace(columnName))
                {
                    throw new ArgumentNullException(nameof(columnName));
                }

                return GetValue(columnName);
            }
        }
        
        public void MoveFirst() => Index = GetFirstIndex();
        /// <summary>
        /// Moves are not clamped, so reading a value when Index is outside 0 to TotalRows-1 throws
        /// from the row lookup.
        /// </summary>
        public void MoveNext() => Index++;
        public void MovePrevious() => Index--;
        /// <summary>
        /// For an empty table this sets Index to -1.
        /// </summary>
        public void MoveLast() => Index = GetLastIndex();

        public object GetValue(string columnName)
        {
            var v = _dataTable.Rows[Index][columnName];
            if (DBNull.Value == v) 
                v = null;
            return v;
        }

        private static int GetFirstIndex()
        {
            return 0;
        }

        private int GetLastIndex()
        {
            return _dataTable.Rows.Count - 1;
        }
    }
}
