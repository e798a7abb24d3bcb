/*
 * Sets up an Oracle table pairing a numeric id with a CLOB, plus stored procedures that insert and
 * fetch that CLOB, then calls the fetch procedure for id 1 and prints the CLOB's length and text.
 * Main first runs CreateTableAndProcs, which issues the DDL and a seed row over its own
 * connection. It then opens a second connection to call get_clob. The seeded row is what the fetch
 * reads, so setup must finish before the call.
 */
using Oracle.DataAccess.Client; 
using Oracle.DataAccess.Types;
using System;

namespace GetClob
{
	class ClobDemo
	{
		private static string set_lob =
            "create or replace procedure insert_clob" +
            "(" +
            "  id number," +
            "  theclob clob)" +
            "is " +
            " begin " +
            " insert into thelobtab values(id, theclob); " +
            "end;";

		/// <summary>
		/// SELECT INTO raises an Oracle error when no row has the given id; because id is the
		/// primary key, at most one row can match.
		/// </summary>
		private static string get_lob =
            "create or replace procedure get_clob" +
            "(" +
            "  inid number," +
            "  clobout out clob)" +
            "is " +
            "begin " +
            "select theclob into clobout from thelobtab where id = inid;" +
            "end;";


		[STAThread]
		static void Main(string[] args)
		{
			CreateTableAndProcs(); 

            OracleConnection connection = new OracleConnection("data source=dbserver.example;user id=scott;password=tiger"); 
            OracleCommand command = new OracleCommand("get_clob", connection); 

            command.CommandType = System.Data.CommandType.StoredProcedure; 
            command.Parameters.Add("inid", OracleDbType.Decimal); 
            command.Parameters[0].Value = 1; 
            // The driver binds these by position to the procedure's arguments, so clobout must be
            // added second and marked Output for an OracleClob to come back.
            command.Parameters.Add("clobout", OracleDbType.Clob); 
            command.Parameters[1].Direction = System.Data.ParameterDirection.Output; 
            try 
            { 
                connection.Open(); 
                int rc = command.ExecuteNonQuery(); 
                OracleClob clob = (OracleClob) command.Parameters[1].Value;   
                Console.WriteLine(clob.Length); 
                Console.WriteLine(clob.Value.ToString()); 
            } 
            catch (OracleException e) 
            { 
                Console.WriteLine(e.Message); 
            } 
            finally 
            { 
                if (connection.State == System.Data.ConnectionState.Open) 
                    connection.Close(); 
            } 
		}
		private static void CreateTableAndProcs()
        {
            OracleConnection conn = new OracleConnection("data source=dbserver.example;user id=scott;password=tiger"); 
            OracleCommand cmd = new OracleCommand(); 
            cmd.Connection = conn; 
            try 
            { 
                conn.Open(); 

                cmd.CommandText = 
                    "create table thelobtab (id number primary key, theclob clob)"; 
                int rc = 0; 
                rc = cmd.ExecuteNonQuery(); 

                cmd.CommandText = set_lob; 
                rc = cmd.ExecuteNonQuery(); 

                cmd.CommandText = get_lob; 
                rc = cmd.ExecuteNonQuery(); 

                // Seeds id 1 for Main's call; any OracleException in an earlier step, such as the
                // table already existing, skips this insert.
                cmd.CommandText = "insert into thelobtab values(1, 'abcde')"; 
                rc = cmd.ExecuteNonQuery(); 

                cmd.CommandText = "select * from thelobtab"; 
                OracleDataReader dr = cmd.ExecuteReader(); 
            } 
            catch(OracleException e) 
            { 
                Console.WriteLine( e.Message ); 
            } 
            finally 
            { 
                if (conn.State == System.Data.ConnectionState.Open) 
                    conn.Close(); 
            } 
		}
	}
}
