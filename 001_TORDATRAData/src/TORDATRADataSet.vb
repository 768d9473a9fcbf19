''' <summary>
''' Extends DataSet with default indexed properties that read or write one cell from a table, row
''' and column, where table and column may each be an index or a name. Name overloads turn names
''' into indexes with IndexOf and delegate to the all-integer overload, the only one that touches
''' Rows and Item. Reads swallow any failure and return Nothing, while writes rethrow.
''' </summary>
Public Class TORDATRADataSet : Inherits DataSet
    Default Public Property Data(table As Integer, row As Integer, column As Integer) As Object
        Get
            Try
                Return Tables(table).Rows(row).Item(column)
            Catch ex As Exception
                ' An unknown name reaches here as index -1, so missing and out-of-range cells both
                ' read as Nothing, while a stored database null still comes back as DBNull.Value.
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
            Try
                Tables(table).Rows(row).Item(column) = Value
            Catch ex As Exception
                Throw
            End Try
        End Set
    End Property
    Default Public Property Data(table As String, row As Integer, column As Integer) As Object
        Get
            Try
                Return Me.Data(Tables.IndexOf(table), row, column)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
            Try
                Me.Data(Tables.IndexOf(table), row, column) = Value
            Catch ex As Exception
                Throw
            End Try
        End Set
    End Property

    Default Public Property Data(table As String, row As Integer, column As String) As Object
        Get
            Try
                ' Example: Data("Orders", 0, "Qty") with no table named Orders resolves to
                ' Tables(-1), which throws before the column lookup, so the getter returns Nothing
                ' and the setter fails.
                Return Me.Data(Tables.IndexOf(table), row, Tables(Tables.IndexOf(table)).Columns.IndexOf(column))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
            Try
                Me.Data(Tables.IndexOf(table), row, Tables(Tables.IndexOf(table)).Columns.IndexOf(column)) = Value
            Catch ex As Exception
                Throw
            End Try
        End Set
    End Property

    Default Public Property Data(table As Integer, row As Integer, column As String) As Object
        Get
            Try
                Return Me.Data(table, row, Tables(table).Columns.IndexOf(column))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
            Try
                Me.Data(table, row, Tables(table).Columns.IndexOf(column)) = Value
            Catch ex As Exception
                Throw
            End Try
        End Set
    End Property
End Class
