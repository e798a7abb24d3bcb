/*
 * Copies every row of the emp table from an Oracle database into a DataSet and prints the row
 * count.
 */
namespace SimpleDataSet
{
    using System;
    using System.Data;
    using Oracle.DataAccess.Client;
    
    class EmployeeRowCounter
    {
        /// <summary>
        /// The entry point.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            OracleDataAdapter da = new OracleDataAdapter(@"select * from emp", @"Data Source=dbhost.example;User ID=scott;Password=<password>");
            DataSet ds = new DataSet();
            // Fill opens and closes the connection itself; the table name given here is the key
            // read back below.
            da.Fill(ds, "emp");

            Console.WriteLine("First table has {0} rows", ds.Tables["emp"].Rows.Count);

        }
   }
}
