Imports TORDATRA.Data

''' <summary>
''' TORDATRA.Data in short: a table, rows added through a stored procedure with a parameter, a
''' transactional batch, and the rows read back into a TORDATRADataSet. Settings: the arguments
''' server user password database, or else the TORDATRA_DB_* environment variables that
''' stubs/sqlserver/server.sh exports.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim setting = Function(i As Integer, name As String) If(args.Length > i, args(i), Environment.GetEnvironmentVariable("TORDATRA_DB_" & name))
        Dim db As New DB(BBDDType.MSSQL2K_ODBC, setting(1, "USER"), setting(2, "PASS"), setting(0, "SERVER"), setting(3, "NAME"))

        db.Exec("DROP TABLE IF EXISTS tordatra_demo")
        db.Exec("CREATE TABLE tordatra_demo (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(40), qty INT NOT NULL DEFAULT 0)")
        db.Exec("DROP PROCEDURE IF EXISTS tordatra_demo_add")
        db.Exec("CREATE PROCEDURE tordatra_demo_add(IN p_name VARCHAR(40)) BEGIN INSERT INTO tordatra_demo (name) VALUES (p_name); SELECT id, name FROM tordatra_demo WHERE name = p_name; END")

        For Each name In {"uno", "dos", "tres"}
            Dim added = db.ExecSP("{CALL tordatra_demo_add(?)}", New Hashtable From {{"p_name", name}})
            Console.WriteLine("ExecSP tordatra_demo_add: id {0}, name {1}", added.Tables(0).Rows(0)("id"), added.Tables(0).Rows(0)("name"))
        Next

        Dim batch = db.Exec({"UPDATE tordatra_demo SET qty = qty + id", "SELECT SUM(qty) AS total FROM tordatra_demo"}, True)
        Console.WriteLine("Transactional batch: {0} results, total qty {1}", batch.Length, batch(1).Tables(0).Rows(0)("total"))
        Dim failed = db.Exec({"DELETE FROM tordatra_demo", "SELECT * FROM tordatra_missing"}, True)
        Console.WriteLine("Failing batch rolled back: {0}", failed Is Nothing)

        Dim ds As New TORDATRADataSet
        ds.Merge(db.Exec("SELECT id, name, qty FROM tordatra_demo ORDER BY id"))
        For row As Integer = 0 To ds.Tables("Table").Rows.Count - 1
            Console.WriteLine("Row {0}: id {1}, name {2}, qty {3}", row, ds("Table", row, "id"), ds("Table", row, "name"), ds("Table", row, "qty"))
        Next
    End Sub
End Module
