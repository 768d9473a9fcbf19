Imports System.Runtime.InteropServices

''' <summary>
''' Stand-in for the two list-view messages of Windows' user32 that TORDATRAListView sends
''' (libuser32.so hands them here): answered from the list's own items.
''' </summary>
Public Class ListViewMessages
    Private Const LVM_FINDITEM As Integer = &H100D
    Private Const LVM_GETSUBITEMRECT As Integer = &H1038
    Private Const LVFI_STRING As Integer = &H2
    Private Const LVFI_PARTIAL As Integer = &H8

    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
        Dim list As ListView = TryCast(Control.FromHandle(hWnd), ListView)
        If list Is Nothing Then Return 0
        Select Case msg
            Case LVM_GETSUBITEMRECT
                ' RECT in: top = subitem index. Out: left, top, right, bottom of that subitem.
                Dim bounds As Rectangle = list.Items(wParam).SubItems(Marshal.ReadInt32(lParam, 4)).Bounds
                Marshal.Copy(New Integer() {bounds.Left, bounds.Top, bounds.Right, bounds.Bottom}, 0, lParam, 4)
                Return 1
            Case LVM_FINDITEM
                ' LVFINDINFO: flags, then the psz string pointer; the search starts after wParam.
                Dim flags As Integer = Marshal.ReadInt32(lParam)
                Dim text As String = Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(lParam, IntPtr.Size))
                For i As Integer = wParam + 1 To list.Items.Count - 1
                    Dim itemText As String = list.Items(i).Text
                    If (flags And LVFI_PARTIAL) <> 0 AndAlso itemText.StartsWith(text, StringComparison.OrdinalIgnoreCase) Then Return i
                    If (flags And LVFI_STRING) <> 0 AndAlso String.Equals(itemText, text, StringComparison.OrdinalIgnoreCase) Then Return i
                Next
                Return -1
        End Select
        Return 0
    End Function
End Class
