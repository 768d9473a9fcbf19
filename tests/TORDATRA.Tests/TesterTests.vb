''' <summary>
''' The Tester's own jobs, driven through its buttons as a user clicks them.
''' </summary>
Public Class TesterTests
    ''' <summary>
    ''' The invariant culture makes formatted texts such as "0.00 €" use a dot. The form is shown
    ''' before Button1 loads the six rows. EditTests use this same helper.
    ''' </summary>
    Friend Shared Function Cargar() As TORDATRATester.Form1
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dim f As New TORDATRATester.Form1
        f.Show()
        CType(f.Controls("Button1"), Button).PerformClick()
        Return f
    End Function

    <Fact> Public Sub CargarShowsFormattedTextAndKeepsRawValues()
        Using f = Cargar()
            Dim lv = CType(f.Controls("TordatraListView1"), TORDATRAListView)
            CType(f.Controls("btn_Add"), Button).PerformClick()
            ' Reloading after btn_Add adds a pending row drops that row, leaving the 8 columns and
            ' 6 loaded rows.
            CType(f.Controls("Button1"), Button).PerformClick()
            Assert.Equal(8, lv.Columns.Count)
            Assert.Equal(6, lv.Items.Count)
            ' CellText gives the formatted text, while CellValue keeps the raw value, here the
            ' string "5".
            Assert.Equal("0.00 €", lv.CellText(0, 0))
            Assert.Equal("5.50 €", lv.CellText(5, 0))
            Assert.Equal("5", lv.CellValue(5, 0))
            Assert.Equal("F", lv.CellText(5, 2))
        End Using
    End Sub

    <Fact> Public Sub Button2FillsTheWidthWithTheLastColumn()
        Using f = Cargar()
            Dim lv = CType(f.Controls("TordatraListView1"), TORDATRAListView)
            ' The expected total is Width minus 4, matching the way column widths are shared.
            ' Column 7 is first narrowed by the scroll bar width plus 1, so Button2 has to widen
            ' the last column to fill the gap.
            Dim total = lv.Width - 4
            lv.Columns(7).Width -= SystemInformation.VerticalScrollBarWidth + 1
            CType(f.Controls("Button2"), Button).PerformClick()
            Assert.Equal(total, lv.Columns.Cast(Of ColumnHeader).Sum(Function(c) c.Width))
        End Using
    End Sub

    <Fact> Public Sub ExportListsEachRowWithItsState()
        Using f = Cargar(), export As New TORDATRATester.ExportData
            ' ExportData is handed the list's table before it is shown. Its last column, Estado,
            ' shows each row's RowState, and every row loaded by the Tester comes out Added.
            export.Data = CType(f.Controls("TordatraListView1"), TORDATRAListView).ToDataTable()
            export.Show()
            Dim lv = CType(export.Controls("TordatraListView1"), TORDATRAListView)
            Dim estado = lv.Columns.Count - 1
            Assert.Equal("Estado", lv.Columns(estado).Text)
            Assert.Equal(6, lv.Items.Count)
            Assert.All(lv.Items.Cast(Of ListViewItem), Sub(i) Assert.Equal("Added", i.SubItems(estado).Text))
        End Using
    End Sub

    <Fact> Public Sub DeleteRemovesTheLastAMiddleAndAPendingRow()
        Using f = Cargar()
            Dim lv = CType(f.Controls("TordatraListView1"), TORDATRAListView)
            Dim delete = CType(f.Controls("btn_delete"), Button)
            ' Deleting the last row and then a middle one leaves 4 rows, so btn_Add puts the
            ' pending row at index 4. Delete then removes that pending row without it being
            ' selected.
            lv.Items(5).Selected = True
            delete.PerformClick()
            lv.Items(2).Selected = True
            delete.PerformClick()
            CType(f.Controls("btn_Add"), Button).PerformClick()
            Assert.Equal(4, lv.NewItemIndex)
            delete.PerformClick()
            Assert.Equal({"0", "1", "3", "4"}, lv.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray())
            Assert.False(lv.ItemNoFinalizado)
            Dim onMouseUp = GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' The right click falls in the empty area below the rows, where there is no cell to
            ' edit, so no editor appears.
            onMouseUp.Invoke(lv, {New MouseEventArgs(MouseButtons.Right, 1, 5, lv.ClientSize.Height - 5, 0)})
            Assert.DoesNotContain(lv.Controls.Cast(Of Control), Function(c) c.Visible)
        End Using
    End Sub
End Class
