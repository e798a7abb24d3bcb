using System;
using Oracle.DataAccess.Client;
namespace AnonymousBlock
{
	class BonusRowWriter
	{

		/// <summary>
		/// NVL counts a NULL comm as 0, so employees without commission get the salary part. The
		/// block commits itself.
		/// </summary>
		static string ablock = "DECLARE bonus REAL; BEGIN FOR emp_rec IN (SELECT empno, sal, comm FROM emp) LOOP bonus := (emp_rec.sal * 0.05) + (NVL(emp_rec.comm, 0) * 0.25); INSERT INTO bonuses VALUES (emp_rec.empno, bonus); END LOOP; COMMIT; END;";

		[STAThread]
		static void Main(string[] args)
		{
			OracleConnection con = new OracleConnection("data source=dbhost.example;user id=app_user;password=<password>");

			OracleCommand cmd1 = new OracleCommand();

			con.Open();

			cmd1.Connection = con;

			cmd1.CommandText = ablock;

			// For an anonymous block ODP.NET typically returns -1, not the number of inserted
			// rows.
			int rows = cmd1.ExecuteNonQuery();

			Console.WriteLine("Finished inserting rows into bonus table");

			con.Close();
		}
	}
}
