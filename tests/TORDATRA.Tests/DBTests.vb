Imports TORDATRA.Data

''' <summary>
''' DB's jobs through ODBC against the SQL Server stand-in (stubs/sqlserver), whose settings
''' tests/run.sh exports; plus the connection strings and SQL text builders, which need no server.
''' </summary>
Public Class DBTests
    ''' <summary>
    ''' Reads TORDATRA_DB_ plus the given name from the environment. An unset variable comes back as
    ''' Nothing, and DB receives that value as it is.
    ''' </summary>
    Private Shared Function Setting(name As String) As String
        Return Environment.GetEnvironmentVariable("TORDATRA_DB_" & name)
    End Function

    ''' <summary>A DB on the stand-in with an empty table tordatra_test and a procedure that adds to it.</summary>
    Private Shared Function Demo() As DB
        ' The table and the procedure are each dropped before they are created, so every test
        ' starts with an empty tordatra_test whose AUTO_INCREMENT ids begin again at 1.
        ' ExecSPPassesTheParameterAndReturnsTheProcedureRows relies on that first id being 1.
        Dim db As New DB(BBDDType.MSSQL2K_ODBC, Setting("USER"), Setting("PASS"), Setting("SERVER"), Setting("NAME"))
        db.Exec("DROP TABLE IF EXISTS tordatra_test")
        db.Exec("CREATE TABLE tordatra_test (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(40), qty INT NOT NULL DEFAULT 0)")
        db.Exec("DROP PROCEDURE IF EXISTS tordatra_test_add")
        ' The procedure inserts one row and then selects every row with that name. ExecSP
        ' therefore returns the row just added, together with any earlier row of the same name.
        db.Exec("CREATE PROCEDURE tordatra_test_add(IN p_name VARCHAR(40)) BEGIN INSERT INTO tordatra_test (name) VALUES (p_name); SELECT id, name FROM tordatra_test WHERE name = p_name; END")
        Return db
    End Function

    Private Shared Function Add(db As DB, name As String) As DataSet
        ' The Hashtable maps the parameter name to its value, and that value fills the single ?
        ' placeholder of the ODBC CALL text.
        Return db.ExecSP("{CALL tordatra_test_add(?)}", New Hashtable From {{"p_name", name}})
    End Function

    <Fact> Public Sub ConnectionStringFollowsTheTypeAndNeedsItsRequiredParts()
        Dim db As New DB(BBDDType.MSSQL2K_ODBC, "u", "p", "srv", "cat")
        ' Changing only DBType on the next line changes the expected text, so the connection
        ' string is built from the current properties each time it is read.
        Assert.Equal("Driver={SQL Server};Server=srv;Database=cat;Uid=u;Pwd=p;", db.DBConnectionString)
        db.DBType = BBDDType.ORACLE_ORACLECLIENT
        Assert.Equal("user id=u;data source=srv;password=p;", db.DBConnectionString)
        ' The catalog is set before switching to Access because, for that type, the Data Source
        ' part comes from DBCatalog rather than from the server.
        db.DBCatalog = "c.mdb"
        db.DBType = BBDDType.MSACCESS_OLEDB
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=c.mdb;User Id=u;Password=p;", db.DBConnectionString)
        db.DBType = BBDDType.MSSQL2K_NET11
        db.DBPass = ""
        ' Emptying DBPass does not throw by itself. The missing part is only reported when Exec
        ' runs, as a plain Exception whose message starts with the expected text.
        Dim ex = Assert.Throws(Of Exception)(Function() db.Exec("SELECT * FROM tordatra_test"))
        Assert.StartsWith("Uno de los elementos requeridos", ex.Message)
    End Sub

    <Fact> Public Sub ExecRunsStatementsAndReturnsTheRowsOfASelect()
        Dim db = Demo()
        Add(db, "uno")
        Add(db, "dos")
        ' With ids 1 and 2, qty = qty + id turns 0 into 1 and 2, so the second row, "dos", ends up
        ' with qty 2.
        db.Exec("UPDATE tordatra_test SET qty = qty + id")
        Dim rows = db.Exec("SELECT name, qty FROM tordatra_test ORDER BY id").Tables(0).Rows
        Assert.Equal("dos", rows(1)("name"))
        Assert.Equal(2, CInt(rows(1)("qty")))
    End Sub

    <Fact> Public Sub ExecSPPassesTheParameterAndReturnsTheProcedureRows()
        Dim rows = Add(Demo(), "tres").Tables(0).Rows
        Assert.Equal("tres", rows(0)("name"))
        Assert.Equal(1, CInt(rows(0)("id")))
    End Sub

    <Fact> Public Sub TransactionalBatchRollsBackOnAFailureAndCommitsOtherwise()
        Dim db = Demo()
        Add(db, "uno")
        ' The failing SELECT makes the whole transactional batch return Nothing and undo its
        ' UPDATE. The next batch therefore starts again from qty 0 and reads 0 + 5 = 5.
        Assert.Null(db.Exec({"UPDATE tordatra_test SET qty = qty + 1", "SELECT * FROM tordatra_missing"}, True))
        Dim results = db.Exec({"UPDATE tordatra_test SET qty = qty + 5", "SELECT qty FROM tordatra_test"}, True)
        ' A batch returns one result per statement, and that includes the UPDATE, which returns no
        ' rows.
        Assert.Equal(2, results.Length)
        Assert.Equal(5, CInt(results(1).Tables(0).Rows(0)("qty")))
    End Sub

    <Fact> Public Sub BatchWithoutTransactionRunsTheRestPastAFailure()
        Dim db = Demo()
        Add(db, "uno")
        ' Without the True flag, each statement runs on its own. A failed statement leaves Nothing
        ' in its slot, and the statements after it still run, so the committed UPDATE shows as qty
        ' 1.
        Dim results = db.Exec({"UPDATE tordatra_test SET qty = qty + 1", "SELECT * FROM tordatra_missing", "SELECT qty FROM tordatra_test"})
        Assert.Equal(3, results.Length)
        Assert.Null(results(1))
        Assert.Equal(1, CInt(results(2).Tables(0).Rows(0)("qty")))
    End Sub

    <Fact> Public Sub GetInsertAndGetUpdateBuildTheStatementText()
        Dim db As New DB(BBDDType.None)
        ' Values go into the text verbatim, so a string must carry its own quotes, as 'x' does.
        ' The ArrayList of name/value pairs keeps the column order, and the exact spacing is part
        ' of what is checked.
        Assert.Equal("INSERT INTO t ( a, b )  VALUES  ( 1, 'x' ) ", db.GetInsert("t", New ArrayList From {New Object() {"a", 1}, New Object() {"b", "'x'"}}))
        Assert.Equal("UPDATE t SET  a=1", db.GetUpdate("t", New Hashtable From {{"a", 1}}))
    End Sub
End Class
