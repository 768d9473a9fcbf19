' Implements a ListView column header that carries data-binding names, an optional formatter and
' an optional in-place editor control. Assigning Editor unhooks and disposes any previous editor.
' It then hooks LostFocus and KeyDown on the new control, adds it to the owning ListView's
' controls when the header already belongs to one, and hides it. Losing focus or pressing Enter in
' the editor raises EditorAbandonado with this header and the editor, so the code handling that
' event decides what becomes of the edited value.
Imports System.Windows.Forms

Public Class TORDATRAColumnHeader
    Inherits System.Windows.Forms.ColumnHeader
    ''' <summary>
    ''' Editor is assigned through its property so its handlers get wired; a header under
    ''' construction is in no ListView yet, so the editor is not added to any control collection
    ''' here.
    ''' </summary>
    Public Sub New(Text As String, Optional Width As Integer = 100, Optional TextAlign As HorizontalAlignment = HorizontalAlignment.[Left], Optional ValueColumnName As String = "", Optional Editor As Control = Nothing)
        Me.Text = Text
        Me.Width = Width
        Me.TextAlign = TextAlign
        Me.ValueColumnName = ValueColumnName
        ' KeyColumnName has no constructor parameter and always starts empty; callers set it
        ' afterwards.
        KeyColumnName = ""
        Me.Editor = Editor
    End Sub
    Private p_KeyColumnName As String = ""
    Public Property KeyColumnName() As String
        Get
            Return p_KeyColumnName
        End Get
        Set(ByVal value As String)
            p_KeyColumnName = value
        End Set
    End Property
    Private p_ValueColumnName As String = ""
    Public Property ValueColumnName() As String
        Get
            Return p_ValueColumnName
        End Get
        Set(ByVal value As String)
            p_ValueColumnName = value
        End Set
    End Property
    Private p_Editor As Control = Nothing
    Public Property Editor() As Control
        Get
            Return p_Editor
        End Get
        Set(ByVal value As Control)
            ' The outgoing editor loses both handlers and is disposed, so the header treats any
            ' control assigned to it as its own to release on replacement.
            If Not IsNothing(p_Editor) Then
                RemoveHandler p_Editor.LostFocus, AddressOf Me.AbandonarEditor
                RemoveHandler p_Editor.KeyDown, AddressOf Me.PulsarTecla
                p_Editor.Dispose()
            End If
            p_Editor = value
            If Not IsNothing(p_Editor) Then
                AddHandler p_Editor.LostFocus, AddressOf Me.AbandonarEditor
                AddHandler p_Editor.KeyDown, AddressOf Me.PulsarTecla
                ' The control joins the ListView only when the header is already attached; in
                ' every case it starts hidden until shown for editing.
                If Not IsNothing(Me.ListView) Then Me.ListView.Controls.Add(p_Editor)
                p_Editor.Visible = False
            End If
        End Set
    End Property
    Private p_EditorKeyPropertyName As String = ""
    Public Property EditorKeyPropertyName() As String
        Get
            Return p_EditorKeyPropertyName
        End Get
        Set(ByVal value As String)
            p_EditorKeyPropertyName = value
        End Set
    End Property
    Private p_EditorValuePropertyName As String = ""
    Public Property EditorValuePropertyName() As String
        Get
            Return p_EditorValuePropertyName
        End Get
        Set(ByVal value As String)
            p_EditorValuePropertyName = value
        End Set
    End Property
    Private p_Formatter As TORDATRADataFormat
    Public Property Formatter() As TORDATRADataFormat
        Get
            Return p_Formatter
        End Get
        Set(ByVal value As TORDATRADataFormat)
            p_Formatter = value
        End Set
    End Property
    ''' <summary>
    ''' Handlers receive the editor as Object and must cast it to read the edited value through the
    ''' editor property names.
    ''' </summary>
    Public Delegate Sub EditorAbandonadoEventHandler(ByVal Columna As TORDATRAColumnHeader, ByVal Editor As Object)
    Public Event EditorAbandonado As EditorAbandonadoEventHandler
    ''' <summary>
    ''' Raised on every loss of focus, so one edit can also raise the event right after the Enter
    ''' key has raised it.
    ''' </summary>
    Private Sub AbandonarEditor(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent EditorAbandonado(Me, p_Editor)
    End Sub
    Private Sub PulsarTecla(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Only Enter ends editing from the keyboard; every other key, Escape included, raises
        ' nothing.
        If e.KeyValue = Keys.Enter Then
            RaiseEvent EditorAbandonado(Me, p_Editor)
        End If
    End Sub
End Class
