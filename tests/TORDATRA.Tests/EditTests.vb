Imports System.Reflection

''' <summary>
''' In-place editing and BuscarItem(text, flags), through the user32 stand-in, on the Tester's list.
''' </summary>
Public Class EditTests
    ''' <summary>
    ''' OnMouseUp and OnKeyDown are Protected, so the tests reach them through reflection on
    ''' non-public instance members.
    ''' </summary>
    Private Const Instance As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>Clicks the cell with the right button as a user does (the press focuses the list and
    ''' selects the row) and returns the editor shown, or Nothing.</summary>
    Private Shared Function Edit(lv As TORDATRAListView, row As Integer, column As Integer) As Control
        ' The cell bounds are read before clicking. The click point lies 5 px inside the cell's
        ' top-left corner so that hit-testing lands on that cell.
        Dim cell = lv.Items(row).SubItems(column).Bounds
        ' OnMouseUp is raised without a preceding press, so the focus and the row selection that a
        ' press would give are set here first.
        lv.Focus()
        lv.Items(row).Selected = True
        GetType(Control).GetMethod("OnMouseUp", Instance).Invoke(lv, {New MouseEventArgs(MouseButtons.Right, 1, cell.X + 5, cell.Y + 5, 0)})
        ' The editor is taken to be the one visible child control. The result is Nothing when no
        ' editor opened, for example when EdicionIniciada cancelled, and SingleOrDefault throws if
        ' two are visible.
        Return lv.Controls.Cast(Of Control).SingleOrDefault(Function(c) c.Visible)
    End Function

    Private Shared Sub PressEnter(editor As Control)
        ' Enter goes straight to the editor's own OnKeyDown, which is where the edit is committed
        ' back to the cell.
        GetType(Control).GetMethod("OnKeyDown", Instance).Invoke(editor, {New KeyEventArgs(Keys.Enter)})
    End Sub

    ''' <summary>Opens the cell's editor, types the text into it and presses Enter.</summary>
    Private Shared Sub TypeInto(lv As TORDATRAListView, row As Integer, column As Integer, text As String)
        Dim editor = Edit(lv, row, column)
        editor.Text = text
        PressEnter(editor)
    End Sub

    Private Shared Function List(f As Form) As TORDATRAListView
        ' The Tester form's controls are looked up by their names.
        Return CType(f.Controls("TordatraListView1"), TORDATRAListView)
    End Function

    <Fact> Public Sub TextBoxAndDateTimePickerEditsGoBackIntoTheCell()
        Using f = TesterTests.Cargar()
            Dim lv = List(f)
            Dim editor = Edit(lv, 2, 1)
            Assert.IsType(Of TextBox)(editor)
            Assert.Equal("2", editor.Text)
            editor.Text = "77"
            PressEnter(editor)
            Assert.Equal("77", lv(2, 1))
            Assert.True(lv.IsModified)
            ' A committed edit marks the list as modified, and the row comes out of
            ' ToDataTable(False, True) as Modified.
            Assert.Equal(DataRowState.Modified, lv.ToDataTable(False, True).Rows(2).RowState)
            Dim picker = CType(Edit(lv, 3, 4), DateTimePicker)
            ' VB date literals are month/day/year, so this value is 2 January 2030.
            picker.Value = #1/2/2030#
            PressEnter(picker)
            Assert.Equal(#1/2/2030#, lv.CellValue(3, 4))
            ' Here an editor is left open with typed text but not committed. The next lines check
            ' that ItemsClear and a reload through Button1 leave 6 rows and no visible editor.
            Edit(lv, 1, 1).Text = "8"
            lv.ItemsClear()
            Assert.Empty(lv.Items)
            CType(f.Controls("Button1"), Button).PerformClick()
            Edit(lv, 1, 1).Text = "8"
            CType(f.Controls("Button1"), Button).PerformClick()
            Assert.Equal(6, lv.Items.Count)
            Assert.DoesNotContain(lv.Controls.Cast(Of Control), Function(c) c.Visible)
        End Using
    End Sub

    <Fact> Public Sub CancelInEdicionFinalizadaKeepsTheOldValue()
        Using f = TesterTests.Cargar()
            Dim lv = List(f)
            ' Setting Cancel while the edit finishes rejects the typed value, so the cell keeps
            ' its old text "1".
            AddHandler lv.EdicionFinalizada, Sub(s, e) e.Cancel = True
            TypeInto(lv, 1, 1, "x")
            Assert.Equal("1", lv(1, 1))
        End Using
    End Sub

    <Fact> Public Sub CancelInEdicionIniciadaOpensNoEditor()
        Using f = TesterTests.Cargar()
            Dim lv = List(f)
            ' Setting Cancel when the edit starts means no editor is shown at all.
            AddHandler lv.EdicionIniciada, Sub(s, e) e.Cancel = True
            Assert.Null(Edit(lv, 1, 1))
        End Using
    End Sub

    <Fact> Public Sub NewRowIsAcceptedOnceCells0124HoldValues()
        Using f = TesterTests.Cargar()
            Dim lv = List(f)
            ' A sort by column 1 is applied before the new row is added, and the new row still
            ' lands at index 6, after the six loaded rows.
            GetType(ListView).GetMethod("OnColumnClick", Instance).Invoke(lv, {New ColumnClickEventArgs(1)})
            CType(f.Controls("btn_Add"), Button).PerformClick()
            TypeInto(lv, 6, 0, "7")
            TypeInto(lv, 6, 1, "7")
            Dim combo = CType(Edit(lv, 6, 2), ComboBox)
            combo.SelectedItem = "C"
            PressEnter(combo)
            ' Column 0 shows formatted text rather than the raw "7" typed into it.
            Assert.Equal("7.70 €", lv(6, 0))
            Assert.Equal("C", lv.CellValue(6, 2))
            ' Once cells 0, 1 and 2 hold values, the row is still pending and shows image 2.
            ' Pressing Enter in cell 4, even without a change, completes it: the image is cleared,
            ' and ToDataTable then counts 7 rows.
            Assert.True(lv.ItemNoFinalizado)
            Assert.Equal(2, lv.Items(6).ImageIndex)
            PressEnter(Edit(lv, 6, 4))
            Assert.False(lv.ItemNoFinalizado)
            Assert.Equal(-1, lv.Items(6).ImageIndex)
            Assert.True(lv.IsModified)
            Assert.Equal(7, lv.ToDataTable().Rows.Count)
        End Using
    End Sub

    <Fact> Public Sub EditorGivenToSetColumnsCommitsAndAnIntegerKeyedRowComesOutModified()
        Using f As New Form, lv As New TORDATRAListView With {.Editable = True}, dt As New DataTable
            f.Controls.Add(lv)
            f.Show()
            dt.Columns.Add("a", GetType(Integer))
            dt.Columns.Add("b")
            dt.Rows.Add(104, "y")
            ' The editors array gives column a no editor and column b a TextBox. Column a, an
            ' Integer column, supplies each item's key.
            lv.SetColumns({"a", "b"}, {"a", "b"}, , "a", editors:={Nothing, New TextBox})
            lv.SetData(dt)
            TypeInto(lv, 0, 1, "z")
            Assert.Equal("z", lv(0, 1))
            Assert.Equal(DataRowState.Modified, lv.ToDataTable(True, True).Rows(0).RowState)
        End Using
    End Sub

    <Fact> Public Sub BuscarItemFindsByPrefixWholeTextOrColumnText()
        Using f = TesterTests.Cargar()
            Dim lv = List(f)
            ' StartsWith matches a prefix of the formatted text "1.10 €", while FullString needs
            ' the whole text, so "1" alone finds nothing.
            Assert.Equal(1, lv.BuscarItem("1.1", TORDATRAListView.FindItemFlags.StartsWith))
            Assert.Equal(-1, lv.BuscarItem("9", TORDATRAListView.FindItemFlags.StartsWith))
            Assert.Equal(1, lv.BuscarItem("1.10 €", TORDATRAListView.FindItemFlags.FullString))
            Assert.Equal(-1, lv.BuscarItem("1", TORDATRAListView.FindItemFlags.FullString))
            ' When a plain number is passed in place of a flag, that column's text is searched.
            ' The test expects exact case, since "c" finds nothing, and an Exception for column 20
            ' on this list.
            Assert.Equal(2, lv.BuscarItem("C", 2))
            Assert.Equal(-1, lv.BuscarItem("c", 2))
            Assert.Throws(Of Exception)(Function() lv.BuscarItem("C", 20))
        End Using
    End Sub
End Class
