' Supporting types for a custom list view: column-click event data with a mouse button decoded
' from an integer code, a comparer that orders rows by one column's text, a row carrying a key and
' a data source, and a cell that keeps a raw value beside its displayed Text. The cell runs that
' value through an optional formatter to build Text, and finds its row and list view by reading
' the base class's non-public owner field through reflection.
Imports System.ComponentModel
Imports System.Reflection

Public Class ColumnSizeEventArgs
    Inherits EventArgs
    Private _columnIndex As Integer
    Private _button As System.Windows.Forms.MouseButtons
#Region "Constructor"
    ''' <summary>
    ''' Maps the integer code to a button: 0 Left, 1 Right, 2 Middle; any other code, such as 5 or
    ''' -1, becomes None instead of failing.
    ''' </summary>
    Public Sub New(ColumnIndex As Integer, button As Integer)
        Me._columnIndex = ColumnIndex
        Select Case button
            Case 0
                Me._button = System.Windows.Forms.MouseButtons.Left
            Case 1
                Me._button = System.Windows.Forms.MouseButtons.Right
            Case 2
                Me._button = System.Windows.Forms.MouseButtons.Middle
            Case Else
                Me._button = System.Windows.Forms.MouseButtons.None
        End Select
    End Sub
#End Region
#Region "Public Properties"
    Public ReadOnly Property Column As Integer
        Get
            Return _columnIndex
        End Get
    End Property
    Public ReadOnly Property Button As System.Windows.Forms.MouseButtons
        Get
            Return _button
        End Get
    End Property
#End Region
End Class
Friend Class ListViewItemComparer
    Implements IComparer
    Private col As Integer
    Public Sub New()
        col = 0
    End Sub
    Public Sub New(column As Integer)
        col = column
    End Sub
    ''' <summary>
    ''' Culture-sensitive comparison of column col's text in both rows; each object must be a
    ''' ListViewItem with more than col sub-items, or the cast or the index throws, and the
    ''' parameterless constructor sorts by column 0.
    ''' </summary>
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Return [String].Compare(DirectCast(x, ListViewItem).SubItems(col).Text, DirectCast(y, ListViewItem).SubItems(col).Text)
    End Function
End Class

Public Class TORDATRAListViewItem
    Inherits System.Windows.Forms.ListViewItem
    Private p_ItemKey As Object
    Private p_ItemDataSource As Object
    Public Property ItemKey As Object
        Get
            Return p_ItemKey
        End Get
        Set(value As Object)
            p_ItemKey = value
        End Set
    End Property
    Public Property ItemDataSource As Object
        Get
            Return p_ItemDataSource
        End Get
        Set(value As Object)
            p_ItemDataSource = value
        End Set
    End Property

End Class
Public Class TORDATRAListViewSubItem
    Inherits System.Windows.Forms.ListViewItem.ListViewSubItem
    Private p_Formatter As TORDATRADataFormat
    Private p_Key As Object
    Private p_Value As Object

#Region "Public Properties"

    Public ReadOnly Property ColumnIndex As Integer
        Get
            Dim ownerField As FieldInfo
            Const bnd As BindingFlags = BindingFlags.GetField Or _
                                        BindingFlags.NonPublic Or _
                                        BindingFlags.Instance

            ' Looks up the non-public instance field named owner on the runtime type and reads
            ' this cell's row from it.
            ownerField = Me.GetType().GetField("owner", bnd)

            ' The owner must be a TORDATRAListViewItem, not just any ListViewItem the constructor
            ' accepts; IndexOf gives -1 if this cell is not in the row's SubItems.
            Dim ownerItem As TORDATRAListViewItem = ownerField.GetValue(Me)
            Return ownerItem.SubItems.IndexOf(Me)


        End Get
    End Property

    Public ReadOnly Property ItemOwner As TORDATRAListViewItem
        Get
            Dim ownerField As FieldInfo
            Const bnd As BindingFlags = BindingFlags.GetField Or _
                                        BindingFlags.NonPublic Or _
                                        BindingFlags.Instance

            ownerField = Me.GetType().GetField("owner", bnd)

            Return ownerField.GetValue(Me)

        End Get
    End Property
    Public ReadOnly Property ListView As TORDATRAListView
        Get
            Dim ownerField As FieldInfo
            Const bnd As BindingFlags = BindingFlags.GetField Or _
                                        BindingFlags.NonPublic Or _
                                        BindingFlags.Instance

            ownerField = Me.GetType().GetField("owner", bnd)

            Dim ownerItem As TORDATRAListViewItem = ownerField.GetValue(Me)
            Return ownerItem.ListView
        End Get
    End Property
    Public Property Formatter As TORDATRADataFormat
        Get
            Return p_Formatter
        End Get
        Set(value As TORDATRADataFormat)
            p_Formatter = value
        End Set
    End Property
    Public Property Key As Object
        Get
            Return p_Key
        End Get
        Set(value As Object)
            p_Key = value
        End Set
    End Property
    Public Property Value As Object
        Get
            Return p_Value
        End Get
        Set(value As Object)
            ' _retVal decides whether the new value is stored; it stays True when there is no
            ' formatter or no previous value, so the first assignment from a constructor always
            ' applies.
            Dim _retVal As Boolean = True
            Dim _NewValue As String
            ' Any exception, for example one from ApplyFormat, is swallowed so the setter never
            ' throws; one from ApplyFormat leaves Value and Text as they were.
            Try

                If Not IsNothing(Formatter) Then
                    _NewValue = Formatter.ApplyFormat(value)
                    ' Formatting left the text unchanged (value 5 gives "5"): the update applies
                    ' only if Text still equals the old value's string.
                    If Not IsNothing(value) AndAlso value.ToString = _NewValue Then
                        If Not IsNothing(p_Value) Then
                            _retVal = (p_Value.ToString = Me.Text)
                        End If
                    Else
                        ' Formatting changed the text or value is Nothing: the update applies only
                        ' if Text differs from the old value; with old value 5, Text "5" and new
                        ' value 7 formatted as "7.00", the strings match, so nothing changes.
                        If Not IsNothing(p_Value) Then
                            _retVal = Not (p_Value.ToString = Me.Text)
                        End If
                    End If
                Else
                    ' Without a formatter the text is the plain string conversion and the update
                    ' always applies.
                    _NewValue = CStr(value)
                End If

                If _retVal Then
                    p_Value = value
                    Me.Text = _NewValue
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

#End Region
#Region "Constructors"
    Public Sub New(ByVal key As Object, ByVal value As Object, Optional formatter As TORDATRADataFormat = Nothing, Optional ByVal Owner As System.Windows.Forms.ListViewItem = Nothing)
        ' Formatter is assigned before Value so that the Value setter can format the initial text.
        MyBase.New(Owner, "")
        Me.Formatter = formatter
        Me.Key = key
        Me.Value = value
    End Sub
    Public Sub New(ByVal key As Object, ByVal value As Object, ByVal Text As String, Optional formatter As TORDATRADataFormat = Nothing, Optional ByVal Owner As System.Windows.Forms.ListViewItem = Nothing)
        Me.New(key, value, formatter, Owner)
        ' This Text replaces the one the Value setter built, so Text and Value can differ, which
        ' later Value assignments check.
        MyBase.Text = Text
    End Sub
#End Region
End Class
