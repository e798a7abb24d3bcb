// Stand-in for ODP.NET's Oracle.DataAccess.Types: the members that the parts call, over MariaDB.
using System;
using System.Data;
using Oracle.DataAccess.Client;

namespace Oracle.DataAccess.Types
{
    public class OracleClob
    {
        string value;
        // The locator: the row that "insert … returning" gave, in its table and column.
        readonly OracleConnection connection;
        readonly string table, column;
        readonly DataRow row;

        internal OracleClob(string value, OracleConnection connection = null, string table = null, string column = null, DataRow row = null)
        {
            this.value = value;
            this.connection = connection;
            this.table = table;
            this.column = column;
            this.row = row;
        }

        public long Length => value.Length;

        public string Value => value;

        // Appends to the row's column within the connection's transaction.
        public void Write(char[] buffer, int offset, int count)
        {
            var text = new string(buffer, offset, count);
            var command = connection.Command(null);
            command.Parameters.AddWithValue("@text", text);
            var where = "1 = 1";
            foreach (DataColumn key in row.Table.Columns)
            {
                if (string.Equals(key.ColumnName, column, StringComparison.OrdinalIgnoreCase)) continue;
                var name = "@k" + command.Parameters.Count;
                command.Parameters.AddWithValue(name, row[key]);
                where += " AND " + key.ColumnName + " <=> " + name;
            }
            command.CommandText = "UPDATE " + table + " SET " + column + " = " + column + " || @text WHERE " + where;
            OracleConnection.Wrap(command.ExecuteNonQuery);
            value += text;
        }
    }

    public class OracleRefCursor
    {
        readonly DataTable rows;

        /// <summary>
        /// The rows are already fetched into a DataTable, not held by a cursor left open on the
        /// server as in ODP.NET.
        /// </summary>
        internal OracleRefCursor(DataTable rows) => this.rows = rows;

        public OracleDataReader GetDataReader() => new OracleDataReader(rows);
    }
}
