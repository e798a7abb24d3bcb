// Stand-in for ODP.NET's Oracle.DataAccess.Client, as the Oracle server can't be had here: only the
// members that the parts call, handing the work to MariaDB in sql_mode=ORACLE through MySqlConnector.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text.RegularExpressions;
using MySqlConnector;
using Oracle.DataAccess.Types;

namespace Oracle.DataAccess.Client
{
    public enum OracleDbType { Int32, Decimal, Varchar2, Clob, RefCursor }

    public class OracleException : Exception
    {
        /// <summary>
        /// The message is MariaDB's own text, such as "Duplicate entry '4' for key 'PRIMARY'",
        /// rather than an ORA- message as in ODP.NET, and no Oracle error number is carried.
        /// </summary>
        internal OracleException(MySqlException e) : base(e.Message, e) { }
    }

    public class OracleConnection
    {
        internal readonly MySqlConnection Inner;
        internal OracleTransaction Transaction;

        public OracleConnection(string connectionString)
        {
            // Every data source reaches the one MariaDB that ORACLE_STANDIN names; the user id is the
            // schema, a MariaDB database, and the password is not checked.
            var given = new DbConnectionStringBuilder { ConnectionString = connectionString };
            // Throws here, before Open, when ORACLE_STANDIN is unset; ODP.NET reads no such
            // variable.
            var server = Environment.GetEnvironmentVariable("ORACLE_STANDIN")
                ?? throw new InvalidOperationException("ORACLE_STANDIN must hold the MariaDB connection string");
            var builder = new MySqlConnectionStringBuilder(server) { Database = (string)given["user id"], AllowUserVariables = true };
            Inner = new MySqlConnection(builder.ConnectionString);
            // Also when a DataAdapter opens the connection itself.
            Inner.StateChange += (sender, e) =>
            {
                if (e.CurrentState == ConnectionState.Open) Command("SET sql_mode=ORACLE").ExecuteNonQuery();
            };
        }

        public ConnectionState State => Inner.State;

        public void Open() => Wrap(() => { Inner.Open(); return 0; });

        public void Close() => Inner.Close();

        public OracleTransaction BeginTransaction() => Transaction = new OracleTransaction(this, Inner.BeginTransaction());

        // Commands join the connection's open transaction, as in ODP.NET.
        internal MySqlCommand Command(string text) => new MySqlCommand(text, Inner, Transaction?.Inner);

        internal static T Wrap<T>(Func<T> action)
        {
            try { return action(); }
            catch (MySqlException e) { throw new OracleException(e); }
        }
    }

    public class OracleTransaction
    {
        readonly OracleConnection connection;
        internal readonly MySqlTransaction Inner;

        internal OracleTransaction(OracleConnection connection, MySqlTransaction inner)
        {
            this.connection = connection;
            Inner = inner;
        }

        public void Commit() { Inner.Commit(); connection.Transaction = null; }

        public void Rollback() { Inner.Rollback(); connection.Transaction = null; }
    }

    public class OracleParameter
    {
        internal OracleDbType OracleDbType;
        public object Value { get; set; }
        public ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        /// <summary>
        /// Size is stored but never read, so it does not bound output values as it does in ODP.NET.
        /// </summary>
        public int Size { get; set; }

        internal bool IsOutput => Direction != ParameterDirection.Input && OracleDbType != OracleDbType.RefCursor;

        // An output Clob is read back as an OracleClob.
        internal void SetOutput(object value, Func<string, OracleClob> clob) =>
            Value = OracleDbType == OracleDbType.Clob ? clob(value.ToString()) : value;
    }

    // Parameters bind by position, ODP.NET's default, so their names are not kept.
    public class OracleParameterCollection : List<OracleParameter>
    {
        public OracleParameter Add(string name, OracleDbType type)
        {
            var parameter = new OracleParameter { OracleDbType = type };
            Add(parameter);
            return parameter;
        }
    }

    public class OracleCommand
    {
        static readonly Regex Returning = new Regex(@"^(insert\s+into\s+(\w+).*?)\s+returning\s+(.+?)\s+into\s+.+$",
            RegexOptions.IgnoreCase | RegexOptions.Singleline);

        public OracleConnection Connection { get; set; }
        public string CommandText { get; set; }
        public CommandType CommandType { get; set; } = CommandType.Text;
        public OracleParameterCollection Parameters { get; } = new OracleParameterCollection();

        public OracleCommand() { }

        public OracleCommand(string commandText, OracleConnection connection)
        {
            CommandText = commandText;
            Connection = connection;
        }

        public int ExecuteNonQuery()
        {
            var results = Execute(out int rows);
            // MariaDB has no ref cursors: each RefCursor parameter takes the next result set in turn.
            var cursors = Parameters.Where(p => p.OracleDbType == OracleDbType.RefCursor).ToList();
            for (int i = 0; i < cursors.Count; i++)
                cursors[i].Value = new OracleRefCursor(results[i]);
            return rows;
        }

        public OracleDataReader ExecuteReader() => new OracleDataReader(Execute(out _).ToArray());

        List<DataTable> Execute(out int rows)
        {
            var outputs = Parameters.Where(p => p.IsOutput).ToList();
            if (CommandType == CommandType.StoredProcedure)
                return Call(outputs, out rows);
            var returning = Returning.Match(CommandText);
            if (!returning.Success)
                return Run(Connection.Command(CommandText), out rows);
            // "insert … returning col into :out": MariaDB returns the new row as a result set, and a
            // Clob output is a locator on that row.
            var row = Run(Connection.Command(returning.Groups[1].Value + " RETURNING *"), out rows)[0].Rows[0];
            var columns = returning.Groups[3].Value.Split(',').Select(c => c.Trim()).ToList();
            for (int i = 0; i < outputs.Count; i++)
                outputs[i].SetOutput(row[columns[i]], v => new OracleClob(v, Connection, returning.Groups[2].Value, columns[i], row));
            return new List<DataTable>();
        }

        List<DataTable> Call(List<OracleParameter> outputs, out int rows)
        {
            var command = Connection.Command(null);
            var arguments = new List<string>();
            foreach (var parameter in Parameters.Where(p => p.OracleDbType != OracleDbType.RefCursor))
            {
                // Outputs go to user variables, read back after the call.
                var name = parameter.IsOutput ? "@out" + outputs.IndexOf(parameter) : "@p" + arguments.Count;
                if (!parameter.IsOutput)
                    command.Parameters.AddWithValue(name, parameter.Value);
                arguments.Add(name);
            }
            command.CommandText = "CALL " + CommandText + "(" + string.Join(", ", arguments) + ")";
            var results = Run(command, out rows);
            if (outputs.Count > 0)
            {
                var values = Run(Connection.Command("SELECT " + string.Join(", ", outputs.Select((p, i) => "@out" + i))), out _)[0].Rows[0];
                for (int i = 0; i < outputs.Count; i++)
                    outputs[i].SetOutput(values[i], v => new OracleClob(v));
            }
            return results;
        }

        // Reads every result set, so that output values are there before the rows are read.
        static List<DataTable> Run(MySqlCommand command, out int rows)
        {
            var results = new List<DataTable>();
            try
            {
                using (var reader = command.ExecuteReader())
                {
                    do
                    {
                        if (reader.FieldCount == 0) continue;
                        var table = new DataTable();
                        for (int i = 0; i < reader.FieldCount; i++)
                            table.Columns.Add(reader.GetName(i), reader.GetFieldType(i));
                        while (reader.Read())
                        {
                            var values = new object[reader.FieldCount];
                            reader.GetValues(values);
                            table.Rows.Add(values);
                        }
                        results.Add(table);
                    } while (reader.NextResult());
                    rows = reader.RecordsAffected;
                }
            }
            catch (MySqlException e)
            {
                throw new OracleException(e);
            }
            return results;
        }
    }

    public class OracleDataReader
    {
        readonly DataTableReader results;

        /// <summary>
        /// Every row of every result set is read into memory before this reader exists, whereas
        /// ODP.NET's reader fetches from the server as Read advances.
        /// </summary>
        internal OracleDataReader(params DataTable[] results) => this.results = new DataTableReader(results);

        public bool Read() => results.Read();

        public object this[int i] => results[i];

        public string GetName(int i) => results.GetName(i);

        public bool NextResult() => results.NextResult();
    }

    public class OracleDataAdapter
    {
        internal readonly MySqlDataAdapter Inner;

        public OracleDataAdapter(string selectCommandText, string selectConnectionString)
        {
            SelectCommand = new OracleCommand(selectCommandText, new OracleConnection(selectConnectionString));
            Inner = new MySqlDataAdapter(SelectCommand.Connection.Command(selectCommandText));
        }

        public OracleCommand SelectCommand { get; }

        public MissingSchemaAction MissingSchemaAction
        {
            get => Inner.MissingSchemaAction;
            set => Inner.MissingSchemaAction = value;
        }

        public int Fill(DataSet dataSet, string srcTable) => OracleConnection.Wrap(() => Inner.Fill(dataSet, srcTable));

        public int Update(DataSet dataSet, string srcTable) => OracleConnection.Wrap(() => Inner.Update(dataSet, srcTable));
    }

    public class OracleCommandBuilder
    {
        // The builder hooks itself to the adapter and writes its UPDATE, INSERT and DELETE commands.
        public OracleCommandBuilder(OracleDataAdapter adapter) => new MySqlCommandBuilder(adapter.Inner);
    }
}
