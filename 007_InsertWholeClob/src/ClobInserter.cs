/*
 * Reads a whole text file into a string and passes it, with a fixed id, to the stored procedure
 * insert_clob as a Clob in one call.
 */
using System;
using System.Data;
using System.IO;

using Oracle.DataAccess.Client;

namespace InsertWholeClob
{
	
	class ClobInserter
	{
		[STAThread]
		static void Main(string[] args)
		{
			OracleConnection myconn = 
				new OracleConnection("data source=dbhost.example;user id=scott;password=PASSWORD_PLACEHOLDER");
			OracleCommand mycmd = new OracleCommand();
			mycmd.Connection = myconn;

			mycmd.CommandText = "insert_clob";
			mycmd.CommandType = CommandType.StoredProcedure;

			// ODP.NET binds parameters by position by default, so this order must match the
			// procedure's parameter order.
			mycmd.Parameters.Add("id", OracleDbType.Int32);
			mycmd.Parameters.Add("theclob", OracleDbType.Clob);
			
			mycmd.Parameters[0].Value = 2;

			FileStream thefile = File.OpenRead("c:\\jobsemps.xml");
			StreamReader mystreamreader = new StreamReader(thefile);
			// setting "size" is important
			mycmd.Parameters[1].Size = (int) mystreamreader.BaseStream.Length;
			// ReadToEnd loads the entire file into memory as one string.
			mycmd.Parameters[1].Value = mystreamreader.ReadToEnd();
			mystreamreader.Close();
			
			myconn.Open();
			int rows = mycmd.ExecuteNonQuery();
			myconn.Close();
		}
	}
}
