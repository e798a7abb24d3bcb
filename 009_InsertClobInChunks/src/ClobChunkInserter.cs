/*
 * Inserts a row with an empty CLOB, takes back its locator, then streams a text file into that
 * CLOB in 1000-character chunks, committing at the end or rolling back on an Oracle error.
 */
using System;
using Oracle.DataAccess.Client;
using System.Data;

using System.IO;

using Oracle.DataAccess.Types;





namespace InsertClobInChunks
{
	class ClobChunkInserter
	{
		[STAThread] private static void Main(string[] args)
		{

			OracleConnection con = new OracleConnection("data source=oradb.example;user id=scott;password=tiger");

			OracleCommand cmd = new OracleCommand();

			OracleTransaction t = null;

			cmd.Connection = con;


			// The returning clause passes the new row's CLOB locator back through the output
			// parameter, which the later writes use.
			cmd.CommandText = "insert into thelobtab values(4, empty_clob()) returning theclob into :loc";
			cmd.Parameters.Add("loc", OracleDbType.Clob);
			cmd.Parameters[0].Direction = ParameterDirection.Output;
	

			try
			{
				con.Open();

				t = con.BeginTransaction();

				int res = cmd.ExecuteNonQuery();

				//get the locator into the clob object

				OracleClob clob1 = (OracleClob)cmd.Parameters[0].Value;


				FileStream input = File.OpenRead("c:\\emps.xml");

				StreamReader sr = new StreamReader(input);

				char[] chunk = new char[1000];

				int numberOfCharRead;

				// A read of fewer than 1000 characters ends the loop, and at end of file that read
				// returns 0.
				do
				{
					// read a chunk of the file
					numberOfCharRead = sr.Read(chunk, 0, 1000);
                    
					//write that chunk to the clob
					clob1.Write(chunk, 0, numberOfCharRead);    
				}
				while (numberOfCharRead == 1000);
				sr.Close();

				t.Commit();
			}
			catch (OracleException er)
			{
				Console.WriteLine(er.Message);
				// t is still null if opening the connection or starting the transaction failed.
				if (t != null)
					t.Rollback();
			}
			finally
			{
				if (con.State == ConnectionState.Open)
					con.Close();
			}
		}
	}
}
