' Test form that loads a TORDATRAListView from an eight-column, six-row DataTable, formats the
' first column through a delegate, and attaches editors to some columns. The other buttons resize
' columns, add, delete and export rows, all working on the columns and data that Button1 loads.
' The new-item handler treats a new row as finished only when the columns that have editors hold
' values.
Imports TORDATRA.Windows.Forms

Public Class Form1

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim dt As New DataTable
        Dim f As TORDATRADataFormat
        Dim combo As New ComboBox
        dt.Columns.Add("Columna1")
        dt.Columns.Add("Columna2")
        dt.Columns.Add("Columna3")
        dt.Columns.Add("Columna4")
        dt.Columns.Add("Columna5")
        dt.Columns.Add("Columna6")
        dt.Columns.Add("Columna7")
        dt.Columns.Add("Columna8")
        ' Six rows for i from 0 to 5, where Chr(65 + i) gives "A" to "F", the same letters the
        ' combo editor offers, so each stored letter is one of its items.
        For i = 0 To 5
            dt.Rows.Add(i, i, Chr(65 + i), i, Today.Date, "q", "w", "e")
        Next

        Me.TordatraListView1.Editable = True

        Me.TordatraListView1.SetColumns(Split("COL 1,COL 2,COL 3,COL 4,COL 5,COL 6,COL 7,COL 8", ","),
                                   Split("Columna1,Columna2,Columna3,Columna4,Columna5,Columna6,Columna7,Columna8", ","),
                                   , "COLumna1", New Integer() {15, 10, 15, 10, 25, 8, 8, 9})

        ' The first header gets a formatter whose DataTransformer is tenpercent, so the values in
        ' column one go through it.
        Dim head As TORDATRAColumnHeader = Me.TordatraListView1.Columns(0)
        f = New TORDATRADataFormat
        f.DataTransformer = AddressOf tenpercent
        head.Formatter = f

        ' Only columns 0, 1, 2 and 4 get editors, and columns 3, 5, 6 and 7 get none.
        Me.TordatraListView1.AddEditor(0, New TextBox)
        Me.TordatraListView1.AddEditor(1, New TextBox)
        combo.Items.Add("A")
        combo.Items.Add("B")
        combo.Items.Add("C")
        combo.Items.Add("D")
        combo.Items.Add("E")
        combo.Items.Add("F")
        combo.DropDownStyle = ComboBoxStyle.DropDownList
        ' Selecting index 0 makes the DropDownList start on "A" instead of showing no selection.
        combo.SelectedIndex = 0

        Me.TordatraListView1.AddEditor(2, combo)
        ' The date column's editor is a DateTimePicker, and the extra argument names its "Value"
        ' property, which the TextBox and ComboBox editors do not pass.
        Me.TordatraListView1.AddEditor(4, New System.Windows.Forms.DateTimePicker, "Value")

        Me.TordatraListView1.SetData(dt)

    End Sub

    Public Function tenpercent(ByVal numero As Object) As String
        ' For example, 5 gives 5 * 1.1 = 5.5, formatted as "5.50 €". A value that CDbl cannot
        ' convert throws.
        Return Format(CDbl(numero) * 1.1, "#0.00") & " €"
    End Function
  

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.TordatraListView1.AjustarColumnas()
    End Sub

    Private Sub btn_export_Click(sender As Object, e As EventArgs) Handles btn_export.Click
        Dim dt = Me.TordatraListView1.ToDataTable()
        Dim f As New ExportData
        f.Data = dt
        f.ShowDialog()
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        f.Dispose()
    End Sub

    Private Sub btn_Add_Click(sender As Object, e As EventArgs) Handles btn_Add.Click
        Me.TordatraListView1.AddNewItem()
    End Sub

    Private Sub btn_delete_Click(sender As Object, e As EventArgs) Handles btn_delete.Click
        If Me.TordatraListView1.SelectedItems.Count > 0 Then
            ' Only the first selected item is deleted, and nothing happens when no item is
            ' selected.
            Me.TordatraListView1.DeleteItem(Me.TordatraListView1.SelectedItems(0).Index)
        End If
    End Sub

    Private Sub TordatraListView1_EdicionIniciada(sender As Object, e As TORDATRAListViewEventArgs) Handles TordatraListView1.EdicionIniciada

    End Sub

    Private Sub TordatraListView1_EdicionFinalizada(sender As Object, e As TORDATRAListViewEventArgs) Handles TordatraListView1.EdicionFinalizada

    End Sub

    Private Sub TordatraListView1_EdicionNewItemFinalizada(sender As Object, ByRef Finalizada As Boolean) Handles TordatraListView1.EdicionNewItemFinalizada
        Dim lv = DirectCast(sender, TORDATRAListView)
        Dim it As TORDATRAListViewItem = lv.Items(lv.NewItemIndex)
        ' All four checks run, because And does not short-circuit. A new row whose column 2 is
        ' still Nothing leaves Finalizada False.
        Finalizada = Not IsNothing(CType(it.SubItems(0), TORDATRAListViewSubItem).Value) And _
                     Not IsNothing(CType(it.SubItems(1), TORDATRAListViewSubItem).Value) And _
                     Not IsNothing(CType(it.SubItems(2), TORDATRAListViewSubItem).Value) And _
                     Not IsNothing(CType(it.SubItems(4), TORDATRAListViewSubItem).Value)
    End Sub
End Class
