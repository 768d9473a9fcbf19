' On load, lists the DataTable assigned to Data in the list view, appends an "Estado" column
' holding each row's RowState, and shows any exception's message in a message box.
Imports TORDATRA.Windows.Forms

Public Class ExportData
    ''' <summary>
    ''' Must be assigned before the form loads.
    ''' </summary>
    Public Data As New DataTable

    Private Sub ExportData_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim keys = From col As DataColumn In Data.Columns Select col.ColumnName

        Dim columnas = keys.ToArray

        Try


            Me.TordatraListView1.SetColumns(columnas, columnas, Nothing, "", Nothing, Nothing, Nothing)
            Me.TordatraListView1.SetData(Data)
            Me.TordatraListView1.AddColumn("Estado", 100)

            Dim row As DataRow


            For Each item As TORDATRAListViewItem In Me.TordatraListView1.Items

                row = item.ItemDataSource
                ' Index columnas.Length is used as the Estado cell; with three table columns it is
                ' subitem 3.
                item.SubItems(columnas.Length).Text = row.RowState.ToString()

            Next


        Catch ex As Exception

            MessageBox.Show(ex.Message)

        End Try

    End Sub
End Class
