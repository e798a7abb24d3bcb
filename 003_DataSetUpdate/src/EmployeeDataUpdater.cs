/*
 * Loads the emp table into a DataSet, sets the first row's DEPTNO to 40, and saves that change
 * through commands built from the adapter's select.
 */
using System;
using System.Data;
using Oracle.DataAccess.Client;

namespace DataSetUpdate {
	class EmployeeDataUpdater {
		[STAThread]
		static void Main(string[] args) {
			DataSet Myds = new DataSet();
			OracleDataAdapter myda = new OracleDataAdapter("select * from emp","data source=orcl.example;user id=scott;password=<password>");
			myda.MissingSchemaAction = MissingSchemaAction.Add;
			myda.Fill(Myds,"emp");
			// The select has no ORDER BY, so the row changed depends on the order the database
			// returns.
			Myds.Tables[0].Rows[0]["DEPTNO"]=40;
			DataColumn[] PK=new DataColumn[1];
			PK[0]=Myds.Tables[0].Columns[0];
			Myds.Tables[0].PrimaryKey = PK;
			OracleCommandBuilder cb=new OracleCommandBuilder(myda);
			myda.SelectCommand.Connection.Open();
			myda.Update(Myds,"emp");
			myda.SelectCommand.Connection.Close();

		}
	}
}
