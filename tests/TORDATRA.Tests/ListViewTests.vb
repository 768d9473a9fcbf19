Imports System.Drawing
Imports System.Reflection

''' <summary>
''' TORDATRAListView's columns, loading, formats, rows by hand, new rows, deletion, export and sort.
''' </summary>
Public Class ListViewTests
    ''' <summary>
    ''' The id column is typed Integer, so values read back from it compare as Integer rather than
    ''' as text.
    ''' </summary>
    Private Shared Function Table() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("name")
        dt.Columns.Add("code")
        dt.Rows.Add(1, "uno", "U")
        dt.Rows.Add(2, "dos", "D")
        dt.Rows.Add(3, "tres", "T")
        Return dt
    End Function

    ''' <summary>
    ''' The first array holds the headers and the second the data field names. keys optionally names
    ''' a key field for each column, and itemKey names the field whose value each item keeps as its
    ''' ItemKey.
    ''' </summary>
    Private Shared Function List(Optional keys As String() = Nothing, Optional itemKey As String = "") As TORDATRAListView
        Dim lv As New TORDATRAListView
        lv.SetColumns({"Id", "Nombre"}, {"id", "name"}, keys, itemKey)
        Return lv
    End Function

    Private Shared Function Texts(lv As TORDATRAListView, column As Integer) As String()
        ' Returns the text of one column for every item, in display order.
        Return lv.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(column).Text).ToArray()
    End Function

    <Fact> Public Sub SetColumnsRefusesArraysOfDifferentLengths()
        Dim lv As New TORDATRAListView
        ' The mismatch is refused before any column is added, so Columns stays empty.
        Assert.Throws(Of Exception)(Function() lv.SetColumns({"a", "b"}, {"a"}))
        Assert.Equal(0, lv.Columns.Count)
    End Sub

    <Fact> Public Sub SetColumnsWidthsSharesTheWidthAndEvensTheLastColumn()
        Dim lv As New TORDATRAListView With {.Width = 500}
        lv.SetColumns({"a", "b", "c"}, Nothing, widthPercents:={33, 33, 34})
        ' The expected widths sum to 496, four less than Width. The first two match 33% of 496
        ' rounded (163.68 to 164), and the last column takes the remainder, 496 − 328 = 168,
        ' rather than 34% of 496, which would round to 169.
        Assert.Equal({164, 164, 168}, lv.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Width).ToArray())
    End Sub

    <Fact> Public Sub SetColumnsHAlignsTakesAnArrayOrLetters()
        Dim lv As New TORDATRAListView
        lv.SetColumns({"a", "b", "c"}, Nothing)
        ' When the array is shorter than the column count, column 2 keeps its default Left
        ' alignment.
        lv.SetColumnsHAligns({HorizontalAlignment.Left, HorizontalAlignment.Right})
        Assert.Equal(HorizontalAlignment.Right, lv.Columns(1).TextAlign)
        Assert.Equal(HorizontalAlignment.Left, lv.Columns(2).TextAlign)
        ' Letters are separated by commas, and surrounding spaces and case do not matter: c gives
        ' Center and D gives Right.
        lv.SetColumnsHAligns("I, c ,D")
        Assert.Equal(HorizontalAlignment.Center, lv.Columns(1).TextAlign)
        Assert.Equal(HorizontalAlignment.Right, lv.Columns(2).TextAlign)
    End Sub

    <Fact> Public Sub AddColumnGivesEveryRowAnEmptyCell()
        Dim lv = List()
        lv.SetData(Table())
        ' AddColumn returns the index of the new column, here 2, and every existing row receives
        ' an empty cell in it.
        Assert.Equal(2, lv.AddColumn("Extra", 50))
        Assert.Equal({"", "", ""}, Texts(lv, 2))
    End Sub

    <Fact> Public Sub SetDataFillsValuesCellKeysAndItemKeysAndShowsDeletedRowsOriginals()
        Dim dt = Table()
        ' After AcceptChanges, Delete marks row 0 as Deleted rather than removing it. SetData
        ' still shows that row, using its original values.
        dt.AcceptChanges()
        dt.Rows(0).Delete()
        Dim lv = List({Nothing, "code"}, "id")
        lv.SetData(dt)
        Assert.Equal({"uno", "dos", "tres"}, Texts(lv, 1))
        ' Column 1's key comes from the code field, the ItemKey comes from id, and CellValue keeps
        ' the Integer 2. After loading, the first item is selected.
        Assert.Equal("D", lv.CellKey(1, 1))
        Assert.Equal(1, CType(lv.Items(0), TORDATRAListViewItem).ItemKey)
        Assert.Equal(2, lv.CellValue(1, 0))
        Assert.True(lv.Items(0).Selected)
    End Sub

    <Fact> Public Sub SetDataFromADataSetFindsTheTableByIndexOrName()
        Dim ds As New DataSet
        ds.Tables.Add(Table())
        ds.Tables(0).TableName = "t"
        Dim lv = List()
        lv.SetData(ds, 0)
        Assert.Equal(3, lv.Items.Count)
        ds.Tables(0).Rows.RemoveAt(0)
        lv.SetData(ds, "t")
        Assert.Equal({"dos", "tres"}, Texts(lv, 1))
        ' An unknown table name or an out-of-range index leaves the list as it was (2 items)
        ' without throwing.
        lv.SetData(ds, "otra")
        lv.SetData(ds, 4)
        Assert.Equal(2, lv.Items.Count)
    End Sub

    <Fact> Public Sub SetDataFromADataViewShowsItsFilterAndSort()
        Dim lv = List()
        ' The rows follow the view's filter and sort, not the underlying table's order.
        lv.SetData(New DataView(Table(), "id > 1", "name DESC", DataViewRowState.CurrentRows))
        Assert.Equal({"tres", "dos"}, Texts(lv, 1))
    End Sub

    <Fact> Public Sub DataFormatFormatsByTypeOrTransformerAndFallsBackToTheRawText()
        ' The culture is pinned so that numbers format with a dot. It is switched to es-ES only
        ' briefly further down and then restored.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Threading.Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.InvariantCulture
        Assert.Equal("2024-03-05", New TORDATRADataFormat("yyyy-MM-dd") With {.Type = TORDATRADataFormat.DataType.FechaHora}.ApplyFormat(#3/5/2024#))
        Dim numero As New TORDATRADataFormat("0.0") With {.Type = TORDATRADataFormat.DataType.Numerico}
        ' A Numerico format parses numeric strings before formatting them, so "12" becomes "12.0".
        ' Text that is not a number, and any value given to a format without a pattern, is
        ' returned raw.
        Assert.Equal("2.5", numero.ApplyFormat("2.5"))
        Assert.Equal("12.0", numero.ApplyFormat("12"))
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Assert.Equal("2,5", numero.ApplyFormat(2.5D))
        Threading.Thread.CurrentThread.CurrentCulture = culture
        Assert.Equal("abc", numero.ApplyFormat("abc"))
        Assert.Equal("abc", New TORDATRADataFormat().ApplyFormat("abc"))
        ' The transformer doubles 4 to "8". For "x", CInt fails and ApplyFormat falls back to the
        ' raw text.
        Dim transformer As New TORDATRADataFormat With {.DataTransformer = Function(v) CStr(CInt(v) * 2)}
        Assert.Equal("8", transformer.ApplyFormat(4))
        Assert.Equal("x", transformer.ApplyFormat("x"))
    End Sub

    <Fact> Public Sub SubItemValueChangesTheTextOnlyWhileItShowsTheFormattedValue()
        ' The cell's Text starts as the transformed value and follows later changes to Value.
        Dim cell As New TORDATRAListViewSubItem(Nothing, 3, New TORDATRADataFormat With {.DataTransformer = Function(v) v & "!"})
        Assert.Equal("3!", cell.Text)
        cell.Value = 4
        Assert.Equal("4!", cell.Text)
        ' Once Text is set by hand to something other than the formatted value, the test expects
        ' Value to read 4, not the 5 assigned next.
        cell.Text = "4"
        cell.Value = 5
        Assert.Equal(4, cell.Value)
    End Sub

    <Fact> Public Sub SetItemDataAppendsOrRewritesRowsFromTextArraysAndDataRows()
        Dim lv = List()
        ' Cells are split on commas unless a pipe is present, in which case the pipe splits and
        ' "y,z" stays whole. A DataRow is appended, and an Object array given with index 0
        ' rewrites row 0.
        lv.SetItemData("a,b")
        lv.SetItemData("x|y,z")
        lv.SetItemData(Table().Rows(2))
        lv.SetItemData(New Object() {"p", "q"}, 0)
        Assert.Equal({"p", "x", "3"}, Texts(lv, 0))
        Assert.Equal({"q", "y,z", "tres"}, Texts(lv, 1))
        ' CellValue keeps the Integer 3 taken from the DataRow, while the cell shows "3".
        Assert.Equal(3, lv.CellValue(2, 0))
        lv.CellValue(0, 1) = 7
        lv.CellKey(0, 1) = "k"
        Assert.Equal("7", lv(0, 1))
        Assert.Equal("k", lv.CellKey(0, 1))
        ' The indexer returns "" for a row that does not exist, here row 9.
        Assert.Equal("", lv(9, 0))
    End Sub

    <Fact> Public Sub SetFormatoStylesACellOrTheWholeRow()
        Dim lv = List()
        lv.SetData(Table())
        ' Styling one cell turns UseItemStyleForSubItems off, and styling the whole row turns it
        ' back on.
        lv.SetFormato(0, 1, lv.Font, Color.Red, Color.Yellow)
        Assert.False(lv.Items(0).UseItemStyleForSubItems)
        Assert.Equal(Color.Red, lv.Items(0).SubItems(1).ForeColor)
        lv.SetFormato(0, lv.Font, Color.Blue, Color.White)
        Assert.True(lv.Items(0).UseItemStyleForSubItems)
        Assert.Equal(Color.Blue, lv.Items(0).ForeColor)
    End Sub

    <Fact> Public Sub AddNewItemKeepsOnePendingRowOnlyWhileEditableAndDeletingItUntracesIt()
        Dim lv = List(, "id")
        lv.SetData(Table())
        ' AddNewItem does nothing while Editable is False. Once Editable is True, a second call
        ' keeps the single pending row at index 3, and ToDataTable leaves that pending row out.
        lv.AddNewItem()
        Assert.Equal(3, lv.Items.Count)
        lv.Editable = True
        lv.AddNewItem()
        lv.AddNewItem()
        Assert.Equal(4, lv.Items.Count)
        Assert.Equal(3, lv.NewItemIndex)
        Assert.Equal(3, lv.ToDataTable().Rows.Count)
        ' Deleting the pending row clears the pending state and leaves no changes in the history
        ' table.
        lv.DeleteItem(3)
        Assert.False(lv.ItemNoFinalizado)
        Assert.Equal(3, lv.Items.Count)
        Assert.Null(lv.ToDataTable(False, True).GetChanges())
    End Sub

    <Fact> Public Sub ToDataTableWithHistoryGivesDeletedRowsByKeyAndAddedRowsWithoutKey()
        Dim lv = List(, "id")
        lv.SetData(Table())
        lv.DeleteItem(0)
        lv.SetItemData("9,nuevo")
        ' With both flags True, ToDataTable adds columns with the _Text and _ItemKey suffixes. The
        ' deleted row keeps ItemKey 1 in its Original version, the row from SetItemData comes out
        ' Added, and the two remaining loaded rows come out Unchanged.
        Dim dt = lv.ToDataTable(True, True)
        Assert.Equal("tres", dt.Rows(1)("name_Text"))
        Dim deleted = dt.Rows.Cast(Of DataRow).Single(Function(r) r.RowState = DataRowState.Deleted)
        Assert.Equal(1, deleted("id_ItemKey", DataRowVersion.Original))
        Dim added = dt.Rows.Cast(Of DataRow).Single(Function(r) r.RowState = DataRowState.Added)
        Assert.Equal("nuevo", added("name"))
        Assert.Equal(2, dt.Rows.Cast(Of DataRow).Count(Function(r) r.RowState = DataRowState.Unchanged))
    End Sub

    <Fact> Public Sub ColumnClickSortsByTextButNotWhileARowIsPending()
        Dim lv = List()
        ' CreateControl gives the list a handle before the sorting clicks that follow.
        lv.CreateControl()
        lv.SetData(Table())
        Dim onColumnClick = GetType(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        lv.Editable = True
        lv.AddNewItem()
        ' While a row is pending, the click leaves the order untouched. After that row is deleted,
        ' the same click sorts by text in ascending order.
        onColumnClick.Invoke(lv, {New ColumnClickEventArgs(1)})
        Assert.Equal({"uno", "dos", "tres", ""}, Texts(lv, 1))
        lv.DeleteItem(3)
        onColumnClick.Invoke(lv, {New ColumnClickEventArgs(1)})
        Assert.Equal({"dos", "tres", "uno"}, Texts(lv, 1))
    End Sub

    <Fact> Public Sub HeaderTrackStartIsRefusedWhileAllowColumnResizeIsFalse()
        Dim lv = List()
        lv.CreateControl()
        lv.AllowColumnResize = False
        ' NMHDR as Windows lays it out in this process: hwndFrom, idFrom, then code HDN_BEGINTRACK.
        Dim nmhdr = Runtime.InteropServices.Marshal.AllocHGlobal(IntPtr.Size * 3)
        Runtime.InteropServices.Marshal.WriteIntPtr(nmhdr, lv.Handle)
        Runtime.InteropServices.Marshal.WriteIntPtr(nmhdr, IntPtr.Size, IntPtr.Zero)
        Runtime.InteropServices.Marshal.WriteInt32(nmhdr, IntPtr.Size * 2, -326)
        Dim args = New Object() {Message.Create(lv.Handle, &H4E, IntPtr.Zero, nmhdr)}
        ' WndProc is invoked directly with the boxed Message so that the Result it sets can be
        ' read back from args. The test expects 1, which refuses the column-resize track.
        GetType(TORDATRAListView).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lv, args)
        Runtime.InteropServices.Marshal.FreeHGlobal(nmhdr)
        Assert.Equal(New IntPtr(1), CType(args(0), Message).Result)
    End Sub

    <Fact> Public Sub DataSetCellsByTableRowAndColumnIndexOrName()
        Dim ds As New TORDATRA.Data.TORDATRADataSet
        Dim t = ds.Tables.Add("t")
        t.Columns.Add("n", GetType(Integer))
        t.Columns.Add("s")
        t.Rows.Add(1, DBNull.Value)
        ' Cells are addressed by table, then row, then column, each by index or by name. An
        ' unknown table, row or column on read gives Nothing.
        Assert.Equal(1, ds(0, 0, 0))
        Assert.Equal(DBNull.Value, ds("t", 0, "s"))
        Assert.Null(ds("x", 0, 0))
        Assert.Null(ds(0, 5, 0))
        Assert.Null(ds(0, 0, "zz"))
        ' Writes are not checked in the same way as reads: a wrong value type raises an
        ' ArgumentException and a bad table index raises an IndexOutOfRangeException, and the
        ' value 5 written first stays in place.
        ds("t", 0, 0) = 5
        Assert.ThrowsAny(Of ArgumentException)(Sub() ds(0, 0, "n") = "not a number")
        Assert.ThrowsAny(Of IndexOutOfRangeException)(Sub() ds(3, 0, 0) = 1)
        Assert.Equal(5, ds("t", 0, "n"))
    End Sub
End Class
