/*
 * Drives the example programs end to end. Run calls a program's non-public static Main by
 * reflection and captures what it prints. Sql goes straight to MariaDB to reset tables before a
 * program runs and to check them afterwards. All tests share one database and the process-wide
 * current directory, which is why parallel test runs are turned off.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using CryptographyExamplesInVB;
using MySqlConnector;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// The C# parts, each through its own Main against the Oracle stand-in (ORACLE_STANDIN, with the
// schema of stubs/oracle-schema.sql loaded), in a fresh working directory.
public class PartsTests
{
    /// <summary>
    /// xUnit makes a new instance for each test, so each test starts in its own empty temporary
    /// directory; the directory is not deleted afterwards.
    /// </summary>
    public PartsTests()
    {
        var folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
        Directory.CreateDirectory(folder);
        Directory.SetCurrentDirectory(folder);
    }

    static string Run(string program)
    {
        // The assembly name is the text before the first dot, so "GetClob.ClobDemo" loads assembly
        // GetClob and takes type GetClob.ClobDemo from it.
        var type = Assembly.Load(program.Split('.')[0]).GetType(program);
        var output = new StringWriter();
        var console = Console.Out;
        // Console.Out is restored in finally, so a program that throws does not leave the console
        // redirected; its exception reaches the test wrapped in a TargetInvocationException.
        Console.SetOut(output);
        try { type.GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, new object[] { new string[0] }); }
        finally { Console.SetOut(console); }
        return output.ToString();
    }

    static object Sql(string sql, object id = null)
    {
        // Opens its own connection on each call, bypassing OracleConnection, so sql_mode=ORACLE is
        // not set and statements use MariaDB's own syntax. ExecuteScalar gives the first column of
        // the first row.
        using (var connection = new MySqlConnection(Environment.GetEnvironmentVariable("ORACLE_STANDIN")))
        {
            connection.Open();
            var command = new MySqlCommand(sql, connection);
            command.Parameters.AddWithValue("@id", id);
            return command.ExecuteScalar();
        }
    }

    /// <summary>
    /// Builds the expected text of successive Console.WriteLine calls: Lines(5, "abcde") gives "5",
    /// a newline, "abcde" and a newline.
    /// </summary>
    static string Lines(params object[] lines) => string.Concat(lines.Select(l => l + Environment.NewLine));

    [Fact]
    public void AsymmetricRoundTripReusesTheStoredKey()
    {
        new AsymmetricExample { Server = "db1", Database = "Sales", User = "report", Password = "pw", Provider = "OraOLEDB" }.Encrypt();
        Assert.True(File.Exists("c:\\AsymmetricKey.xml"));
        // Two separate fresh readers both get the same values, showing Decrypt works from what is
        // stored rather than from state in one instance.
        foreach (var reader in new[] { new AsymmetricExample(), new AsymmetricExample() })
        {
            reader.Decrypt();
            Assert.Equal(new[] { "db1", "Sales", "report", "pw", "OraOLEDB" }, new[] { reader.Server, reader.Database, reader.User, reader.Password, reader.Provider });
        }
        // Settings it can't encrypt leave the stored ones in place.
        Assert.Throws<OverflowException>(() => new AsymmetricExample { Server = "Łódź" }.Encrypt());
        Assert.ThrowsAny<System.Security.Cryptography.CryptographicException>(() => new AsymmetricExample { Server = new string('x', 200) }.Encrypt());
        var kept = new AsymmetricExample();
        kept.Decrypt();
        Assert.Equal("db1", kept.Server);
    }

    [Fact]
    public void SymmetricRoundTrip()
    {
        new SymmetricExample { Server = "db2", Database = "Stock", User = "clerk", Password = "secret", Provider = "SQLOLEDB" }.Encrypt();
        Assert.DoesNotContain("secret", File.ReadAllText("c:\\SymmetricExample.xml"));
        var reader = new SymmetricExample();
        reader.Decrypt();
        Assert.Equal(new[] { "db2", "Stock", "clerk", "secret", "SQLOLEDB" }, new[] { reader.Server, reader.Database, reader.User, reader.Password, reader.Provider });
    }

    [Fact]
    public void AnonymousBlockWritesABonusPerEmployeeSalaryPartWithoutCommission()
    {
        // Emptying bonuses first makes the count comparison exact: the program must add exactly
        // one row per employee.
        Sql("DELETE FROM app_user.bonuses");
        Assert.Equal(Lines("Finished inserting rows into bonus table"), Run("AnonymousBlock.BonusRowWriter"));
        Assert.Equal(Sql("SELECT COUNT(*) FROM app_user.emp"), Sql("SELECT COUNT(*) FROM app_user.bonuses"));
        // Employee 7499 gets 5% of 1600 salary plus 25% of 300 commission, 80 + 75 = 155. Employee
        // 7369 has no commission and gets only 5% of 800, which is 40.
        Assert.Equal(1600 * 0.05m + 300 * 0.25m, Sql("SELECT bonus FROM app_user.bonuses WHERE empno = 7499"));
        Assert.Equal(800 * 0.05m, Sql("SELECT bonus FROM app_user.bonuses WHERE empno = 7369"));
    }

    [Fact]
    public void DataSetUpdateMovesTheFirstEmployeeToDepartment40()
    {
        // Putting 7369 back in department 20 first means the check proves the program moved it.
        // COUNT(*) comes back as a long, hence 1L, and a count of one shows no other employee went
        // to department 40.
        Sql("UPDATE scott.emp SET deptno = 20 WHERE empno = 7369");
        Run("DataSetUpdate.EmployeeDataUpdater");
        Assert.Equal(40m, Sql("SELECT deptno FROM scott.emp WHERE empno = 7369"));
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM scott.emp WHERE deptno = 40"));
    }

    [Fact]
    public void SimpleDataSetCountsTheRows()
    {
        // The expected count is read from the table at test time, so the test follows whatever
        // rows the schema holds.
        Assert.Equal(Lines($"First table has {Sql("SELECT COUNT(*) FROM scott.emp")} rows"), Run("SimpleDataSet.EmployeeRowCounter"));
    }

    [Fact]
    public void GetClobCreatesItsTableAndReadsTheRowBack()
    {
        // Dropping the table and both procedures makes the program take its create path, so no
        // "already exists" line is printed.
        Sql("DROP TABLE IF EXISTS scott.thelobtab; DROP PROCEDURE IF EXISTS scott.insert_clob; DROP PROCEDURE IF EXISTS scott.get_clob");
        Assert.Equal(Lines(5, "abcde"), Run("GetClob.ClobDemo"));
    }

    [Fact]
    public void GetClobSecondRunReportsTheTableAndStillReads()
    {
        // The first run makes sure the table exists whatever state the database was in, so the
        // second run must report it.
        Run("GetClob.ClobDemo");
        Assert.Equal(Lines("Table 'thelobtab' already exists", 5, "abcde"), Run("GetClob.ClobDemo"));
    }

    // After 008 has made the table, a program that stores a file as a CLOB row.
    static object StoreClob(string program, int id, string file, string text)
    {
        // Running the table-creating program first guarantees the table. Deleting the row lets the
        // program insert it again after earlier runs.
        Run("GetClob.ClobDemo");
        Sql("DELETE FROM scott.thelobtab WHERE id = @id", id);
        File.WriteAllText(file, text);
        // An empty output means the program printed nothing, not even an error message.
        Assert.Equal("", Run(program));
        return Sql("SELECT theclob FROM scott.thelobtab WHERE id = @id", id);
    }

    [Fact]
    public void InsertWholeClobStoresTheFileAsRow2()
    {
        // 300 lines that each contain the non-ASCII é check that the whole text comes back
        // character for character.
        var text = string.Concat(Enumerable.Range(1, 300).Select(i => $"<job id=\"{i}\">Clerk é</job>\n"));
        Assert.Equal(text, StoreClob("InsertWholeClob.ClobInserter", 2, "c:\\jobsemps.xml", text));
    }

    [Fact]
    public void InsertClobInChunksWritesTheFileThroughTheLocator()
    {
        var text = string.Concat(Enumerable.Range(1, 200).Select(i => $"<emp id=\"{i}\"/>\n"));
        // Single-digit ids give 14-character lines and larger ids up to 16, about 3,100 characters
        // in all; the assert guards this premise.
        Assert.True(text.Length > 2000);
        Assert.Equal(text, StoreClob("InsertClobInChunks.ClobChunkInserter", 4, "c:\\emps.xml", text));
    }

    [Fact]
    public void InsertClobInChunksRollsBackWhenRow4Exists()
    {
        Run("GetClob.ClobDemo");
        // A row 4 added beforehand makes the program's insert fail on the primary key. Its printed
        // message is MariaDB's text, and "kept" surviving shows the existing row was left
        // untouched.
        Sql("DELETE FROM scott.thelobtab WHERE id = 4; INSERT INTO scott.thelobtab VALUES (4, 'kept')");
        File.WriteAllText("c:\\emps.xml", "<emps/>");
        Assert.Equal(Lines("Duplicate entry '4' for key 'PRIMARY'"), Run("InsertClobInChunks.ClobChunkInserter"));
        Assert.Equal("kept", Sql("SELECT theclob FROM scott.thelobtab WHERE id = 4"));
    }

    [Fact]
    public void RefCursorReaderPrintsTheErrorCodeThenBothCursors()
    {
        // The expected output is the error code 0, then three employee numbers, then three jobs,
        // in the order the program prints them.
        Assert.Equal(Lines(0, 7782, 7839, 7934, "MANAGER", "PRESIDENT", "CLERK"), Run("Refcursor_ExecReader.EmployeeRefCursorReader"));
    }

    [Fact]
    public void RefCursorNonQueryPrintsPairsFromBothCursors()
    {
        Assert.Equal(Lines("EMPNO = 7782", "JOB = MANAGER", "EMPNO = 7839", "JOB = PRESIDENT", "EMPNO = 7934", "JOB = CLERK"),
            Run("Refcursor_NonQuery.RefCursorReader"));
    }
}
