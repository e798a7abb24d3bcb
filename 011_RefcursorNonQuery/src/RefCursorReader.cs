/*
 * Runs a stored procedure that hands back two ref cursors through output parameters, then prints
 * the first column of both cursors row by row, in pairs.
 */
using System;
using Oracle.DataAccess.Client;
using System.Data;
using Oracle.DataAccess.Types;

namespace Refcursor_NonQuery
{
    class RefCursorReader
    {
        [STAThread]
        static void Main(string[] args)
        {
            //Create connection
            OracleConnection con = new OracleConnection("data source=dbhost.example;user id=scott;password=<password>");

            //Create a command
            OracleCommand cmd = new OracleCommand("Employees.GetEmpRecords", con);
            cmd.CommandType = CommandType.StoredProcedure;

            con.Open();

            //Bind parameters
            cmd.Parameters.Add("p_cursor",OracleDbType.RefCursor);
            cmd.Parameters.Add("j_cursor",OracleDbType.RefCursor);
            cmd.Parameters.Add("indeptno", OracleDbType.Int32);
            cmd.Parameters.Add("p_errorcode", OracleDbType.Varchar2);
            // Indexes 0 to 3 follow the order of the Add calls above, so reordering those calls
            // changes which parameter each line sets.
            cmd.Parameters[0].Direction = ParameterDirection.Output;
            cmd.Parameters[1].Direction = ParameterDirection.Output;
            cmd.Parameters[2].Value = 10;
            cmd.Parameters[3].Direction = ParameterDirection.Output;

            // No rows come back from this call itself; the cursors arrive as output parameter
            // values.
            int result = cmd.ExecuteNonQuery();
            //Get data reader
            OracleDataReader dr1 = ((OracleRefCursor)(cmd.Parameters[0].Value)).GetDataReader();

            OracleDataReader dr2 = ((OracleRefCursor)(cmd.Parameters[1].Value)).GetDataReader();

            // The loop ends as soon as either cursor runs out, so extra rows in the longer one are
            // never printed.
            while(dr1.Read() && dr2.Read())
            {
                // Each line shows the first column's name with that row's value.
                Console.WriteLine(dr1.GetName(0) + 
                    " = " + dr1[0]);
                Console.WriteLine(dr2.GetName(0) + 
                    " = " + dr2[0]);
            }
            con.Close();
        }
    }
}
