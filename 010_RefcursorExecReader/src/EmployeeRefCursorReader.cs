using System;
using System.Data;
using Oracle.DataAccess.Client;
using System.Data.Common;

namespace Refcursor_ExecReader
{
	class EmployeeRefCursorReader
	{
		[STAThread]
		static void Main(string[] args)
		{
			OracleConnection conn = new OracleConnection("data source=dbhost.example;user id=scott;password=<password>");
			OracleCommand cmd = new OracleCommand("Employees.GetEmpRecords",conn);

			cmd.CommandType = CommandType.StoredProcedure;
			conn.Open();
			// Parameters bind by position by default, so this add order must match the procedure's
			// argument order.
			cmd.Parameters.Add("p_cursor",OracleDbType.RefCursor); //passing ref cursor
			cmd.Parameters.Add("j_cursor",OracleDbType.RefCursor); //passing ref cursor
			cmd.Parameters.Add("indeptno",OracleDbType.Int32); 
			cmd.Parameters.Add("p_errorcode",OracleDbType.Int32);
			cmd.Parameters[0].Direction = ParameterDirection.Output; //since this is for REF CURSOR by default it is input
			cmd.Parameters[1].Direction = ParameterDirection.Output; //since this is for REF CURSOR by default it is input
			cmd.Parameters[2].Value = 10;
			cmd.Parameters[3].Direction = ParameterDirection.Output;
			// Each output ref cursor surfaces as one result set of this reader, in parameter
			// order: first p_cursor, then j_cursor.
			OracleDataReader dr = cmd.ExecuteReader();

			// Output value read right after ExecuteReader, before the loop.
			Console.WriteLine(cmd.Parameters[3].Value);
			do
			{
				while(dr.Read())
					Console.WriteLine(dr[0]);
			}
			while(dr.NextResult());
			conn.Close();
		}
	}
}
