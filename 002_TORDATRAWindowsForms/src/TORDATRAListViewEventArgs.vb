' Event data for editing in the list view: it carries an editor object, the clicked sub-item info
' and a finalization flag, all set by the constructor, plus a Cancel flag that a handler can set
' for the code that raised the event to read back.
Imports System.ComponentModel

Public Class TORDATRAListViewEventArgs
    Inherits EventArgs
    Private mEditor As Object
    Private mSubItemInfo As TORDATRAListView.ClickedSubItem
    Private mFinalizacion As Boolean
    Private mCancel As Boolean

    Public Property Editor() As Object
        Get
            Return mEditor
        End Get
        Set(value As Object)
            mEditor = value
        End Set
    End Property
    Public Property SubItemInfo() As TORDATRAListView.ClickedSubItem
        Get
            Return mSubItemInfo
        End Get
        Set(value As TORDATRAListView.ClickedSubItem)
            mSubItemInfo = value
        End Set
    End Property
    Public Property Finalizacion() As Boolean
        Get
            Return mFinalizacion
        End Get
        Set(value As Boolean)
            mFinalizacion = value
        End Set
    End Property

    Public Property Cancel() As Boolean
        Get
            Return mCancel
        End Get
        Set(value As Boolean)
            mCancel = value
        End Set
    End Property

    Public Sub New(ByVal Editor As Object, ByVal SubItemInfo As TORDATRAListView.ClickedSubItem, ByVal Finalizacion As Boolean)
        Me.Editor = Editor
        Me.SubItemInfo = SubItemInfo
        Me.Finalizacion = Finalizacion
        ' Cancel is not a constructor argument, so every new instance starts uncancelled and it
        ' changes only when a handler sets it.
        Me.Cancel = False
    End Sub


End Class
