Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Reflection

''' <summary>
''' ToPrinter as a user runs it: the print dialog accepted, the preview left to draw its pages and
''' closed; with the printer stand-in (stubs/printer) that tests/run.sh starts.
''' </summary>
Public Class PrintTests
    ''' <summary>Runs ToPrinter on a list of the given rows and returns copies of the pages its preview drew.</summary>
    Private Shared Function PreviewPages(rows As Integer, pie As String) As Bitmap()
        Dim pages As Bitmap() = Nothing
        Using f As New Form, lv As New TORDATRAListView, timer As New Timer With {.Interval = 100}
            f.Controls.Add(lv)
            f.Show()
            lv.SetColumns({"Id", "Nombre"}, Nothing)
            For i As Integer = 1 To rows
                lv.SetItemData(i & ",fila " & i)
            Next
            AddHandler timer.Tick,
                Sub()
                    For Each open As Form In Application.OpenForms.Cast(Of Form).ToArray()
                        Dim preview = TryCast(open, PrintPreviewDialog)
                        If preview IsNot Nothing Then
                            ' The pages Mono's preview control drew, once it has drawn them.
                            Dim drawn As PreviewPageInfo() = GetType(PrintPreviewControl).GetField("page_infos", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(preview.PrintPreviewControl)
                            If drawn IsNot Nothing Then
                                pages = drawn.Select(Function(p) New Bitmap(p.Image)).ToArray()
                                preview.Close()
                            End If
                        ElseIf open.Text = "Print" AndAlso open.AcceptButton IsNot Nothing Then
                            CType(open.AcceptButton, Button).PerformClick()
                        End If
                    Next
                End Sub
            timer.Start()
            lv.ToPrinter("Titulo", "Sub", New Bitmap(214, 75), "(c) ", "Pag ", pie)
        End Using
        Return pages
    End Function

    <Fact> Public Sub PreviewDrawsThePagesWithTheBlackHeaderBar()
        Dim pages = PreviewPages(40, "")
        Assert.Equal(2, pages.Length)
        Dim page = pages(0)
        Assert.Contains(Enumerable.Range(0, page.Height), Function(y) page.GetPixel(page.Width \ 2, y).ToArgb() = Color.Black.ToArgb())
    End Sub

    <Fact> Public Sub AFooterTextFitsTwoMoreRowsOnAPage()
        Assert.Equal(3, PreviewPages(60, "").Length)
        Assert.Equal(2, PreviewPages(60, "pie").Length)
    End Sub
End Class
