Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OracleClient
Imports TORDATRA.Data.UDL
''' <summary>
''' Turns a database type plus credentials into a provider connection string. It runs SQL text,
''' statement batches and stored procedures through late-bound ADO.NET objects, and reads schema
''' metadata. The flag _ConnStringLista decides whether Exec and ExecSP may run at all.
''' </summary>
Public Class DB
#Region "Constructor"
Public Sub New(ByVal DBType As BBDDType)
    ' Goes through the DBType property, so GetConnectionString runs here with every other field
    ' still empty. For server types the flag therefore stays False until the remaining properties
    ' are set.
    Me.DBType = DBType
End Sub
Public Sub New(ByVal DBType As BBDDType, ByVal ConnectionString As String)
    ' Writes the field directly instead of using the property, so no string is generated and the
    ' string passed in is not overwritten. The DBConnectionString setter on the next line then
    ' marks it ready.
    p_DBType = DBType
    DBConnectionString = ConnectionString
End Sub
Public Sub New(ByVal DBType As BBDDType, ByVal DBUser As String, ByVal DBPass As String, ByVal DBServer As String, ByVal DBCatalog As String)
    p_DBType = DBType
    p_DBUser = DBUser
    p_DBPass = DBPass
    p_DBServer = DBServer
    p_DBCatalog = DBCatalog
    ' All four parts are stored before the string is built, so the readiness check sees the
    ' complete set at once.
    Call GetConnectionString()
End Sub
#End Region
#Region "Propiedades"
''' <summary>
''' BBDDType.None is the default. GetConnectionString matches no case for it, and the public Exec
''' methods refuse to run while it is set.
''' </summary>
Dim p_DBType As BBDDType = BBDDType.None
Public Property DBType() As BBDDType
    Get
        Return p_DBType
    End Get
    Set(ByVal Value As BBDDType)
        p_DBType = Value
        ' Every setter except DBConnectionString rebuilds the string. Changing any part after a
        ' string was supplied by hand replaces that string, or clears the ready flag if required
        ' parts are empty.
        Call GetConnectionString()
    End Set
End Property
Dim p_DBUser As String = ""
Public Property DBUser() As String
    Get
        Return p_DBUser
    End Get
    Set(ByVal Value As String)
        p_DBUser = Value
        Call GetConnectionString()
    End Set
End Property
Dim p_DBPass As String = ""
Public Property DBPass() As String
    Get
        Return p_DBPass
    End Get
    Set(ByVal Value As String)
        p_DBPass = Value
        Call GetConnectionString()
    End Set
End Property
Dim p_DBServer As String = ""
Public Property DBServer() As String
    Get
        Return p_DBServer
    End Get
    Set(ByVal Value As String)
        p_DBServer = Value
        Call GetConnectionString()
    End Set
End Property
Dim p_DBCatalog As String = ""
Public Property DBCatalog() As String
    Get
        Return p_DBCatalog
    End Get
    Set(ByVal Value As String)
        p_DBCatalog = Value
        Call GetConnectionString()
    End Set
End Property
Dim p_DBConnectionString As String = ""
''' <summary>
''' True only when a usable string exists, either built from the parts or assigned directly. Exec
''' and ExecSP check it, but GetSchema does not.
''' </summary>
Private _ConnStringLista As Boolean = False
Public Property DBConnectionString() As String
    Get
        Return p_DBConnectionString
    End Get
    Set(ByVal Value As String)
        p_DBConnectionString = Value
        ' A string assigned here is trusted as ready without checking its contents.
        _ConnStringLista = True
    End Set
End Property
#End Region
#Region "Metodos Privados"
Private Sub GetConnectionString()
    ' The flag is cleared first. If required parts are missing, p_DBConnectionString keeps its
    ' previous text but is no longer treated as ready.
    _ConnStringLista = False
    Select Case DBType
        Case BBDDType.MSSQL2K_ODBC, BBDDType.MSSQL2K_OLEDB, BBDDType.MSSQL2K_NET11
            ' Uses non-short-circuit And, so all four tests run. For example, an MSSQL type with
            ' server, catalog and user set but an empty password yields False, and no string is
            ' built.
            _ConnStringLista = DBServer <> "" And DBCatalog <> "" And DBUser <> "" And DBPass <> ""
        Case BBDDType.ORACLE_ODBC, BBDDType.ORACLE_OLEDB, BBDDType.ORACLE_NET11, BBDDType.ORACLE_ORACLECLIENT
            _ConnStringLista = DBServer <> "" And DBUser <> "" And DBPass <> ""
        Case BBDDType.MSACCESS_ODBC, BBDDType.MSACCESS_OLEDB
            ' File-based types (Access, Excel and text) need only DBCatalog, which is used as the
            ' file or folder path. Access strings still embed user and password, even when they
            ' are empty.
            _ConnStringLista = DBCatalog <> ""
        Case BBDDType.MSEXCEL_ODBC, BBDDType.MSEXCEL_OLEDB
            _ConnStringLista = DBCatalog <> ""
        Case BBDDType.MSTEXT_ODBC, BBDDType.MSTEXT_OLEDB
            _ConnStringLista = DBCatalog <> ""
    End Select
    If _ConnStringLista Then
        Select Case DBType
            Case BBDDType.MSSQL2K_ODBC
                p_DBConnectionString = "Driver={SQL Server};Server=" & DBServer & ";Database=" & DBCatalog & ";Uid=" & DBUser & ";Pwd=" & DBPass & ";"
            Case BBDDType.MSSQL2K_OLEDB
                p_DBConnectionString = "Provider=sqloledb;Data Source=" & DBServer & ";Initial Catalog=" & DBCatalog & ";User Id=" & DBUser & ";Password=" & DBPass & ";"
            Case BBDDType.MSSQL2K_NET11
                p_DBConnectionString = "Server=" & DBServer & ";Database=" & DBCatalog & ";User ID=" & DBUser & ";Password=" & DBPass & ";Trusted_Connection=False"
            Case BBDDType.ORACLE_ODBC
                p_DBConnectionString = "Driver={Microsoft ODBC Driver for Oracle};ConnectString=" & DBServer & ";Uid=" & DBUser & ";Pwd=" & DBPass & ";"
            Case BBDDType.ORACLE_OLEDB
                p_DBConnectionString = "Provider=OraOLEDB.Oracle.1;Password=" & DBPass & ";Persist Security Info=True;User ID=" & DBUser & ";Data Source=" & DBServer
            Case BBDDType.ORACLE_NET11
                p_DBConnectionString = "user id=" & DBUser & ";data source=" & DBServer & ";password=" & DBPass & ";"
            Case BBDDType.ORACLE_ORACLECLIENT
                p_DBConnectionString = "user id=" & DBUser & ";data source=" & DBServer & ";password=" & DBPass & ";"
            Case BBDDType.MSACCESS_ODBC
                p_DBConnectionString = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" & DBCatalog & ";Uid=" & DBUser & ";Pwd=" & DBPass & ";"
            Case BBDDType.MSACCESS_OLEDB
                p_DBConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBCatalog & ";User Id=" & DBUser & ";Password=" & DBPass & ";"
            Case BBDDType.MSEXCEL_ODBC
                p_DBConnectionString = "Driver={Microsoft Excel Driver (*.xls)};DriverId=790;Dbq=" & DBCatalog & ";DefaultDir=c:\;"
            Case BBDDType.MSEXCEL_OLEDB
                p_DBConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBCatalog & ";Extended Properties=""Excel 8.0; Jet OLEDB:Create System Database=True"""
            Case BBDDType.MSTEXT_ODBC
                p_DBConnectionString = "Driver={Microsoft Text Driver (*.txt; *.csv)};Dbq=" & DBCatalog & ";Extensions=asc,csv,tab,txt;"
            Case BBDDType.MSTEXT_OLEDB
                p_DBConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBCatalog & ";Extended Properties=""text;HDR=Yes;FMT=Delimited"""
        End Select
    End If
End Sub
Private Sub GetBBDDObjects(ByRef Conn As Object, ByRef Comm As Object, ByRef Adap As Object)
    Try
        ' The enum value modulo 10 is compared with the family members OdbcAPI, OleDb,
        ' Sql_Oracle_Net and Files. Each concrete type's remainder therefore selects its provider
        ' family, and the inner Select picks the exact class where a family holds several.
        Select Case DBType Mod 10
            Case BBDDType.OdbcAPI
                Conn = New OdbcConnection(DBConnectionString)
                ' The command is created with empty text and bound to the connection. Callers fill
                ' in CommandText before execution.
                Comm = New OdbcCommand("", Conn)
                ' The adapter wraps that same command as its SelectCommand, so Fill runs whatever
                ' text the caller later assigns to Comm.
                Adap = New OdbcDataAdapter(Comm)
            Case BBDDType.OleDb
                Conn = New OleDbConnection(DBConnectionString)
                Comm = New OleDbCommand("", Conn)
                Adap = New OleDbDataAdapter(Comm)
            Case BBDDType.Sql_Oracle_Net
                Select Case DBType
                    Case BBDDType.MSSQL2K_NET11
                        Conn = New SqlConnection(DBConnectionString)
                        Comm = New SqlCommand("", Conn)
                        Adap = New SqlDataAdapter(Comm)
                    Case BBDDType.ORACLE_NET11
                        Conn = New OracleConnection(DBConnectionString)
                        Comm = New OracleCommand("", Conn)
                        Adap = New OracleDataAdapter(Comm)
                End Select
            Case BBDDType.Files
                Select Case DBType
                    Case BBDDType.ORACLE_ORACLECLIENT
                End Select
        End Select
    Catch ex As Exception
        Throw
    End Try
End Sub
#End Region
#Region "Metodos Publicos"
#Region "Metodos de ejecución de sentencias SQL"
''' <summary>
''' Opens a new connection per call and always disposes it, on success and on error.
''' </summary>
Public Function Exec(ByVal Sentencia As String) As DataSet
    Dim DS As New DataSet
    Dim Conn As Object = Nothing
    Dim Comm As Object = Nothing
    Dim Adap As Object = Nothing
    If _ConnStringLista And DBType <> BBDDType.None Then
        Try
            Call GetBBDDObjects(Conn, Comm, Adap)
            ' Conn, Comm and Adap are typed Object, so these calls bind late at run time. The
            ' member names only need to exist on the provider classes.
            Comm.commandtext = Sentencia
            Conn.open()
            ' The first six characters after trimming decide the path. A statement shorter than
            ' six characters makes Substring throw, and that error is rethrown. Anything not
            ' starting with SELECT, such as a WITH query, runs through ExecuteNonQuery.
            If Sentencia.Trim.Substring(0, 6).ToUpper.Equals("SELECT") Then
                Adap.fill(DS)
            Else 'El resto de sentencias
                Comm.ExecuteNonQuery()
            End If
            If Conn.State <> ConnectionState.Closed Then Conn.close()
            Conn.dispose()
            ' For non-SELECT statements the returned DataSet is empty. Row counts from
            ' ExecuteNonQuery are discarded.
            Return DS
        Catch ex As Exception
            If Not Conn Is Nothing Then
                If Conn.State <> ConnectionState.Closed Then Conn.close()
                Conn.dispose()
            End If
            ' Failures are rethrown tagged with this Source, so callers can tell they came from
            ' this class.
            ex.Source = "Cls_MD_BBDD"
            Throw ex
        End Try
    Else
        Dim Excepcion As New Exception("Uno de los elementos requeridos de la ConnectionString está vacio")
        Excepcion.Source = "Cls_MD_BBDD"
        Throw Excepcion
    End If
End Function
''' <summary>
''' Runs every statement on one shared connection and command. The result array matches Sentencias
''' by index, and an empty array yields an empty result array.
''' </summary>
Public Function Exec(ByVal Sentencias() As String, Optional ByVal transactional As Boolean = False) As DataSet()
    Dim DSRes(Sentencias.Length - 1) As DataSet
    Dim Tran As Object = Nothing
    Dim Conn As Object = Nothing
    Dim Comm As Object = Nothing
    Dim Adap As Object = Nothing
    If _ConnStringLista And DBType <> BBDDType.None Then
        Try
            Call GetBBDDObjects(Conn, Comm, Adap)
            Conn.open()
            Comm.commandtype = CommandType.Text
            If transactional Then
                ' The transaction must start after the connection opens and be attached to the
                ' command before any statement runs.
                Tran = Conn.BeginTransaction(IsolationLevel.ReadCommitted)
                Comm.Transaction = Tran
            End If
            Dim t, total As Integer
            total = Sentencias.Length - 1
            For t = 0 To total
                ' A per-statement Try lets a non-transactional batch continue after a failure. The
                ' failed slot is left as Nothing and later statements still run.
                Try
                    DSRes(t) = New DataSet
                    Comm.commandtext = Sentencias(t)
                    If Sentencias(t).Trim.Substring(0, 6).ToUpper.Equals("SELECT") Then
                        Adap.fill(DSRes(t))
                    Else 'El resto de sentencias
                        Comm.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    DSRes(t) = Nothing
                    If transactional Then
                        ' In transactional mode the first failure rolls back everything done so
                        ' far. The whole call then returns Nothing instead of an array, so callers
                        ' must check for Nothing before indexing.
                        Tran.Rollback()
                        If Conn.State <> ConnectionState.Closed Then Conn.close()
                        Conn.dispose()
                        Tran.dispose()
                        Return Nothing
                    End If
                End Try
            Next
            ' Commit happens only after every statement succeeded, and before the connection is
            ' closed.
            If transactional Then Tran.Commit()
            If Conn.State <> ConnectionState.Closed Then Conn.close()
            Conn.dispose()
            If transactional Then Tran.dispose()
            Return DSRes
        Catch ex As Exception
            If Not Conn Is Nothing Then
                If Conn.State <> ConnectionState.Closed Then Conn.close()
                Conn.dispose()
            End If
            ex.Source = "Cls_MD_BBDD"
            Throw ex
        End Try
    Else
        Dim Excepcion As New Exception("Uno de los elementos requeridos de la ConnectionString está vacio")
        Excepcion.Source = "Cls_MD_BBDD"
        Throw Excepcion
    End If
End Function
''' <summary>
''' Calling getschema() with no arguments returns the provider's MetaDataCollections table. The
''' numeric value of DBobject is used as a row index into that table, and column 0 supplies the
''' collection name. The DBObjectType values therefore have to line up with that provider's row
''' order.
''' </summary>
Public Function GetSchema(ByVal DBobject As DBObjectType, ByVal restrictions() As String, Optional ByVal resultTableName As String = "") As DataTable
    Dim Conn As Object = Nothing
    Dim Comm As Object = Nothing
    Dim Adap As Object = Nothing
    Dim strDBobjType As String
    Try
        Call GetBBDDObjects(Conn, Comm, Adap)
        Conn.open()
        strDBobjType = CType(Conn.getschema(), DataTable).Rows(DBobject)(0)
        Dim DT As DataTable
        ' restrictions filters the chosen collection by position, as the provider defines for that
        ' collection.
        DT = Conn.getschema(strDBobjType, restrictions)
        Conn.close()
        Conn.dispose()
        If resultTableName <> "" Then
            DT.TableName = resultTableName
        End If
        Return DT
    Catch ex As Exception
        If Not Conn Is Nothing Then
            If Conn.State <> ConnectionState.Closed Then Conn.close()
            Conn.dispose()
        End If
        ' Unlike the Exec methods, any failure here returns Nothing instead of throwing.
        Return Nothing
    End Try
End Function
#End Region
    Public Function ExecSP(ByVal Procedimiento As String, ByVal Parametros As Hashtable) As DataSet
        Dim DS As New DataSet
        Dim Conn As Object = Nothing
        Dim Comm As Object = Nothing
        Dim Adap As Object = Nothing
        If _ConnStringLista And DBType <> BBDDType.None Then
            Try
                Call GetBBDDObjects(Conn, Comm, Adap)
                ' Parameters are added to the same command the adapter already wraps. Fill
                ' therefore returns every result set the procedure produces, one table each.
                Comm.CommandType = CommandType.StoredProcedure
                Comm.Commandtext = Procedimiento
                Dim Param As DictionaryEntry
                ' Parameters are added in the Hashtable's enumeration order, which follows hashing
                ' rather than insertion. A Nothing Parametros throws inside the Try and is
                ' rethrown.
                For Each Param In Parametros
                    Comm.Parameters.Add(Param.Key, Param.Value)
                Next
                Conn.open()
                Adap.SelectCommand = Comm
                Adap.Fill(DS)
                If Conn.State <> ConnectionState.Closed Then Conn.close()
                Conn.dispose()
                Return DS
            Catch ex As Exception
                If Not Conn Is Nothing Then
                    If Conn.State <> ConnectionState.Closed Then Conn.close()
                    Conn.dispose()
                End If
                ex.Source = "Cls_MD_BBDD"
                Throw ex
            End Try
        Else
            Dim Excepcion As New Exception("Uno de los elementos requeridos de la ConnectionString está vacio")
            Excepcion.Source = "Cls_MD_BBDD"
            Throw Excepcion
        End If
    End Function

#Region "Métodos auxiliares para generar sentencias SQL"
    'Devuelve un Insert con los campos pasados en el ArrayList
    Public Function GetInsert(ByVal tabla As String, ByVal Campos As ArrayList) As String
        ' Each ArrayList item must be an array whose element 0 is the column name and element 1 is
        ' the value text, already quoted as SQL needs. For example, table T with {"ID","5"} and
        ' {"NAME","'Ann'"} gives "INSERT INTO T ( ID, NAME )  VALUES  ( 5, 'Ann' ) ".
        Dim CampoAux() As Object
        Dim sfields, svalues As String
        sfields = " ( "
        svalues = " ( "
        Dim t, total As Integer
        total = Campos.Count - 1
        For t = 0 To total
            CampoAux = Campos(t)
            ' A separator is added only once the text has grown past the opening " ( ", so no
            ' leading comma appears. An empty list yields "(  )" for both parts.
            If sfields <> " ( " Then sfields &= ", "
            If svalues <> " ( " Then svalues &= ", "
            sfields &= CampoAux(0)
            svalues &= CampoAux(1)
        Next
        sfields &= " ) "
        svalues &= " ) "
        Return "INSERT INTO " & tabla & sfields & " VALUES " & svalues
    End Function
    'Devuelve un Update con los campos pasados en el Hashtable
    Public Function GetUpdate(ByVal tabla As String, ByVal Campos As Hashtable) As String
        ' Keys become column names and values are pasted in unquoted. For example, table T with
        ' A=1 gives "UPDATE T SET  A=1". The statement has no WHERE clause of its own, so callers
        ' append one to limit the rows affected.
        Dim c As DictionaryEntry
        Dim dato As String = ""
        For Each c In Campos
            ' The comma goes in before each pair except the first, because dato is still empty at
            ' that point.
            If dato <> "" Then dato &= ", "
            dato = dato & " " & c.Key & "=" & c.Value
        Next
        Return "UPDATE " & tabla & " SET " & dato
    End Function
#End Region
#End Region
End Class
