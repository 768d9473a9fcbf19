Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing

Public Class TORDATRAListView
#Region "CLASES PRIVADAS"
    ''' <summary>
    ''' Clase enumeradora de los mensaje de windows
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum WindowMessages As Integer
        WM_HSCROLL = &H114
        WM_NOTIFY = &H4E
        WM_VSCROLL = &H115
        WM_PAINT = &HF
    End Enum
    Private Enum HeaderNotifications As Integer
        HDN_FIRST = -300
        HDN_BEGINTRACK = -326
        HDN_ENDTRACK = -327
        HDN_DIVIDERDBLCLICK = -325
        HDN_ITEMCHANGING = -320
        HDN_GETDISPINFO = -309
        HDN_BEGINDRAG = -310
        HDN_ENDDRAG = -311
        HDN_ITEMCLICK = -302
        HDN_ITEMDBLCLICK = -303
        HDN_ITEMCHANGED = -301
        HDN_TRACK = -308
        HDN_LAST = -399
        NM_FIRST = 0
        NM_CUSTOMDRAW = -12
        NM_RCLICK = -5
        NM_RELEASEDCAPTURE = -16
    End Enum
    <StructLayout(LayoutKind.Sequential)> _
        Private Structure NMHDR
        Friend hWndFrom As IntPtr
        Friend idfrom As IntPtr
        Friend code As Integer
        Public Shared Function GetNotificationHeader(ByVal m As System.Windows.Forms.Message) As NMHDR
            ' For any other message the returned structure is all zeros, so code must not read it
            ' unless the message is a notify.
            If OCM_NOTIFY = m.Msg OrElse WindowMessages.WM_NOTIFY = m.Msg Then
                Return CType(m.GetLParam(GetType(NMHDR)), NMHDR)
            End If
            Return Nothing
        End Function
    End Structure
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure NMHEADER
        Friend hdr As NMHDR
        Friend iItem As Integer
        Friend iButton As Integer
        Friend lPtrHDItem As IntPtr
        Public Shared Function GetNotificationHeader(ByVal m As System.Windows.Forms.Message) As NMHEADER
            If OCM_NOTIFY = m.Msg OrElse WindowMessages.WM_NOTIFY = m.Msg Then
                Return CType(m.GetLParam(GetType(NMHEADER)), NMHEADER)
            End If
            Return Nothing
        End Function
    End Structure
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure LVFINDINFO
        Public flags As FindItemFlags
        Public psz As String
        Public lParam As Integer
        Public pt As Integer
        Public vkDirection As Integer
    End Structure
#End Region
#Region "CLASES PUBLICAS Y ENUMERADORES"
    ''' <summary>
    ''' Estructura que indica el número de Item Clickado, el numero de de subItem y el rectangulo correspondiente a dicho subItem
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ClickedSubItem
        Public ItemIndex As Integer
        Public SubItemIndex As Integer
        Public SubItemRectangle As RECT
    End Structure
    ''' <summary>
    ''' Estructura que indica las coordenadas de un subItem
    ''' </summary>
    ''' <remarks></remarks>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure
    ''' <summary>
    ''' Enumerador direction de Scroll
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ScrollDirection
        Horizontal = 0
        Vertical = 1
    End Enum

#End Region
#Region "Propiedades Privadas"
    Private p_ShowImages As Boolean
    Private p_AllowColumnResize As Boolean = True
    Private p_Editable As Boolean
    Private p_ItemKeyColumnName As String = ""
    Private p_IsModified As Boolean = False
#End Region 'Propiedades privadas
#Region "Atributos"
    Private _Editing As Boolean
    Private _ControlEditor As Object
    Private _SubItemEditado As ClickedSubItem
    Private _SelectedItemIndex As Integer = -1
    Private _NewItemIndex As Integer = -1
    Private _EditingItemIndex As Integer = -1
    Private _drPatron As DataRow = Nothing
    Private _hsUpdate As New Hashtable
    Private _hsDelete As New Hashtable
#End Region
#Region "Constructor"
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Formatear()
        _Editing = False

    End Sub
#End Region ' constructor
#Region "Formatear"
    ''' <summary>
    ''' Formatear : Se encarga de fijar el formato del Grid, tipo de vista, líneas de la rejilla, redimensionado de las columnas, reordenación de las columnas, si permite o no la selección de multiples items, etc
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Formatear()

        ' Reordering is turned off because the cell-rectangle code assumes display position equals
        ' column index. Single selection is used because edit and icon code read only the first
        ' selected item.
        Me.View = View.Details
        Me.GridLines = True
        Me.AllowColumnReorder = False
        Me.FullRowSelect = True
        Me.MultiSelect = False
        Me.Activation = ItemActivation.OneClick
        Me.HideSelection = False
    End Sub
#End Region
#Region "Propiedades"
    ''' <summary>
    ''' Indica o fija si se puede cambiar de tamaño las columnas con el mouse 
    ''' </summary>
    ''' <value>True o false</value>
    ''' <returns>True o false</returns>
    ''' <remarks></remarks>
    Public Property AllowColumnResize() As Boolean
        Get
            Return p_AllowColumnResize
        End Get
        Set(ByVal Value As Boolean)
            p_AllowColumnResize = Value
        End Set
    End Property

    ''' <summary>
    ''' Indica o fija cuándo se utiliza la lista de imagenes por defecto
    ''' </summary>
    ''' <value>True o False</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShowDefaultEditIcons() As Boolean
        Get
            Return p_ShowImages
        End Get
        Set(ByVal Value As Boolean)
            p_ShowImages = Value
            ' The image list is removed first, so turning the property off hides the icons.
            Me.SmallImageList = Nothing
            If p_ShowImages Then
                Me.SmallImageList = Me.ImageList1
            End If
        End Set
    End Property
    ''' <summary>
    ''' Indica o fija si Se pueden editar los elementos
    ''' </summary>
    ''' <value>False o True</value>
    ''' <returns>True o False</returns>
    ''' <remarks></remarks>
    Public Property Editable() As Boolean
        Get
            Return p_Editable
        End Get
        Set(ByVal Value As Boolean)
            p_Editable = Value
            ' Editing, icons and cell location all work on SelectedItems(0), so an editable list
            ' is kept to single selection.
            If Me.MultiSelect And Value Then
                Me.MultiSelect = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Indica o fija el contenido de texto de la celda
    ''' </summary>
    ''' <param name="fila">Item que se desea leer o fijar</param>
    ''' <param name="columna">SubItem que se desea Leer o cambiar</param>
    ''' <value>Valor de tipo String con el contenido de la celda</value>
    ''' <returns>Valor tipo Sring</returns>
    ''' <remarks></remarks>
    Default Public Property CellText(ByVal fila As Integer, ByVal columna As Integer) As String
        Get
            ' An out-of-range row or column, or a null text, returns "" instead of throwing.
            Try
                Return Me.Items(fila).SubItems(columna).Text.ToString
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            ' Setter errors are shown in a message box, not thrown, so callers get no exception.
            Try
                Me.Items(fila).SubItems(columna).Text = Value
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Indica o fija el valor de la celda
    ''' </summary>
    ''' <param name="fila">Item que se desea leer o fijar</param>
    ''' <param name="columna">SubItem que se desea leer o cambiar</param>
    ''' <value>Valor extendido que se desea almacenar</value>
    ''' <returns>Valor extendido contenido en la celda</returns>
    ''' <remarks></remarks>
    Public Property CellValue(ByVal fila As Integer, ByVal columna As Integer) As Object
        Get
            Try
                ' The cast requires cells created by this control. A plain ListViewSubItem gives
                ' Nothing.
                Return CType(Me.Items(fila).SubItems(columna), TORDATRAListViewSubItem).Value
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
            Try
                CType(Me.Items(fila).SubItems(columna), TORDATRAListViewSubItem).Value = Value
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Indica o fija el valor de la clave de la celda (valor extendido)
    ''' </summary>
    ''' <param name="fila">Item que se desea leer o fijar</param>
    ''' <param name="columna">SubItem que se desea leer o cambiar</param>
    ''' <value>Valor extendido que se desea almacenar</value>
    ''' <returns>Valor extendido contenido en la celda</returns>
    ''' <remarks></remarks>
    Public Property CellKey(ByVal fila As Integer, ByVal columna As Integer) As Object
        Get
            Try
                Return CType(Me.Items(fila).SubItems(columna), TORDATRAListViewSubItem).Key
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
            Try
                CType(Me.Items(fila).SubItems(columna), TORDATRAListViewSubItem).Key = Value
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Indica o fija el nombre de la columna que hay dentro de los datos del ListView que hacen las veces de Clave (Primary key) para cada registro
    ''' </summary>
    ''' <value>Nombre de la columna que es clave primaria</value>
    ''' <returns>Varlor de tipo String</returns>
    ''' <remarks></remarks>
    Public Property ItemKeyColumnName() As String
        Get
            Return p_ItemKeyColumnName
        End Get
        Set(ByVal Value As String)
            p_ItemKeyColumnName = Value
        End Set
    End Property
    ''' <summary>
    ''' Indica si los datos del List representan que se he modificado la datos (Se ha llamado a LimpiarHistorial)
    ''' </summary>
    ''' <value>Verdadero/Falso</value>
    ''' <returns>Verdadero/Falso</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsModified() As Boolean
        Get
            Return p_IsModified
        End Get
    End Property
    ''' <summary>
    ''' Indica el número de Item nuevo en proceso de ser finalizado
    ''' </summary>
    ''' <value>Numero del Item en proceso de tipo Integer</value>
    ''' <returns>Entero</returns>
    ''' <remarks>Si el item finalizó de editarse es decir el evento EdicionNewItemFinalizada tiene como resultado "True"  el evento pone NewItemIndex a "-1"</remarks>
    Public ReadOnly Property NewItemIndex() As Integer
        Get
            Return _NewItemIndex
        End Get
    End Property
    ''' <summary>
    ''' Indica si existe un Item en proceso de ser finalizado
    ''' </summary>
    ''' <value>True/False</value>
    ''' <returns>True/False</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ItemNoFinalizado() As Boolean
        Get
            ' True while a row added by AddNewItem has not yet been accepted through
            ' EdicionNewItemFinalizada.
            Return Not _NewItemIndex = -1
        End Get
    End Property
#End Region
#Region "Eventos Públicos"
    Public Event ColumnsResized(ByVal sender As Object, ByVal e As ColumnSizeEventArgs)
    Public Event Scroll(ByVal sender As Object, ByVal Direction As ScrollDirection, ByVal mensaje As String)
    Public Event EdicionIniciada(ByVal sender As Object, ByVal e As TORDATRAListViewEventArgs)
    Public Event EdicionFinalizada(ByVal sender As Object, ByVal e As TORDATRAListViewEventArgs)
    ''' <summary>
    ''' Evento que indica una vez Finalizada la edición de una nuevo item (se pulsó la flecha arriba o abajo o se cambio de item seleccionado) si se pasó o no el foco y puede por tanto ser finalizada la nueva línea
    ''' </summary>
    ''' <param name="Finalizada">Si es TRUE se finalizo la línea y si es false no continua su edición en el mismo punto</param>
    ''' <remarks></remarks>
    Public Event EdicionNewItemFinalizada(ByVal sender As Object, ByRef Finalizada As Boolean)

#End Region
#Region "Métodos Públicos"
    ''' <summary>
    ''' Borra todos los datos del listView (Columnas, nª de item, y propiedades del ListView) No borra formatos
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub Clear()
        If _Editing Then FinalizarEdicion(False)
        MyBase.Clear()
        ItemKeyColumnName = ""
    End Sub
    ''' <summary>
    ''' Crea las columnas del ListView
    ''' </summary>
    ''' <param name="columnsTexts">Puede ser un simple valor o un array de cadenas, si es un array cada cadena es el texto que aparecerá en cada columna independientemente a null</param>
    ''' <param name="valueColumnNames">Nombre de las columnas del datatable que contendran el valor real de las celdas. Si es un array debe ser un valor por cada columna a null</param>
    ''' <param name="keyColumnNames">Nombre de la columna del datatable que contendrá la clave del valor si existe a null</param>
    ''' <param name="itemKeyColumnName">Nombre de la columna o ""</param>
    ''' <param name="widthPercents"></param>
    ''' <param name="hAligns"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetColumns(ByVal columnsTexts As String(), ByVal valueColumnNames As String(), Optional ByVal keyColumnNames As String() = Nothing, Optional ByVal itemKeyColumnName As String = "", Optional ByVal widthPercents As Integer() = Nothing, Optional ByVal hAligns As HorizontalAlignment() = Nothing, Optional ByVal editors As Control() = Nothing) As Integer
        ' Null optional arrays are replaced by arrays of Nothing, one per column title, so the
        ' per-index reads below stay in range.
        Dim stText As String = ""
        Dim stValue As String
        Dim stKey As String
        Dim oColH As TORDATRAColumnHeader
        If IsNothing(valueColumnNames) Then ReDim valueColumnNames(columnsTexts.Length - 1)
        If IsNothing(hAligns) Then ReDim hAligns(columnsTexts.Length - 1)
        If IsNothing(editors) Then ReDim editors(columnsTexts.Length - 1)
        Me.SuspendLayout()

        ' Clear also empties ItemKeyColumnName, so the key column is set after it.
        Me.Clear()
        Try
            Me.ItemKeyColumnName = itemKeyColumnName
            'Crea las columnas
            If columnsTexts.Length = valueColumnNames.Length Then
                For i As Integer = 0 To columnsTexts.Length - 1
                    stText = columnsTexts(i)
                    stValue = valueColumnNames(i)
                    stKey = Nothing
                    If Not IsNothing(keyColumnNames) Then stKey = keyColumnNames(i)
                    oColH = New TORDATRAColumnHeader(stText)
                    If Not IsNothing(valueColumnNames(i)) Then oColH.ValueColumnName = valueColumnNames(i)
                    If Not IsNothing(stKey) Then oColH.KeyColumnName = stKey
                    oColH.TextAlign = HorizontalAlignment.Left
                    Me.Columns.Add(oColH)
                    If Not IsNothing(editors(i)) Then Me.AddEditor(i, editors(i))
                Next
                If Not hAligns Is Nothing Then Me.SetColumnsHAligns(hAligns)
                If Not widthPercents Is Nothing Then Me.SetColumnsWidths(widthPercents)
                Me.ResumeLayout()
                Return columnsTexts.Length
            Else
                ' Column titles and value column names must have the same length. Otherwise no
                ' columns are created and an exception is thrown.
                Throw New Exception("SETCOLUMNS : No todos los parametros tienen la misma cantidad de datos")
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Establece el ancho de las columnas en porcentaje
    ''' </summary>
    ''' <param name="widthsPercents"></param>
    ''' <remarks></remarks>
    Public Sub SetColumnsWidths(ByVal widthsPercents As Integer())
        Dim haciaAtras As Boolean = False
        ' WndProc vetoes HDN_ITEMCHANGING while AllowColumnResize is False. That would also block
        ' the widths set here, so resizing is allowed for the duration of this call and then
        ' restored.
        If Not Me.AllowColumnResize Then
            Me.AllowColumnResize = True
            haciaAtras = True
        End If
        Dim longTotal As Integer
        longTotal = Me.Width
        If Me.BorderStyle = BorderStyle.FixedSingle Then longTotal = Me.Width - 2
        If Me.BorderStyle = BorderStyle.Fixed3D Then longTotal = Me.Width - 4

        Dim longUsada As Integer = 0
        Dim limit As Integer
        limit = Me.Columns.Count - 1
        ' Percentages beyond the column count are ignored. Columns beyond the array keep their
        ' width.
        If limit > widthsPercents.Length - 1 Then limit = widthsPercents.Length - 1
        For i As Integer = 0 To limit
            If widthsPercents(i) > -1 And widthsPercents(i) < 101 Then
                ' Percentages outside 0 to 100 are skipped, and that column keeps its width.
                ' Example: width 500 with Fixed3D gives 496. Percentages 33, 33, 34 give 164, 164
                ' and 169, which is 497 in total.
                Me.Columns(i).Width = longTotal * widthsPercents(i) / 100
                longUsada = longUsada + Me.Columns(i).Width
            End If
        Next

        ' The rounding surplus or shortfall goes onto the last column, as in the 497 example,
        ' where the last column drops to 168. This happens only when the array covered every
        ' column.
        If (longUsada <> longTotal) And limit = Me.Columns.Count - 1 Then
            Me.Columns(Me.Columns.Count - 1).Width = Me.Columns(Me.Columns.Count - 1).Width - (longUsada - longTotal)
        End If
        Me.MantenerColumnas(Not HasVerticalScroll(Me))
        If haciaAtras Then
            Me.AllowColumnResize = False
        End If
    End Sub
    ''' <summary>
    ''' Fija la posición del texto en horizontal Izquierda/Derecha/Centro
    ''' </summary>
    ''' <param name="HAlign">Array de valores Hcentro,Hizquierda,Hderecha</param>
    ''' <remarks></remarks>
    Public Sub SetColumnsHAligns(ByVal HAlign() As HorizontalAlignment)
        Dim numCol As Integer
        numCol = Me.Columns.Count
        If HAlign.Length < numCol Then numCol = HAlign.Length
        For i As Integer = 0 To numCol - 1
            Me.Columns(i).TextAlign = HAlign(i)
        Next

    End Sub
    ''' <summary>
    ''' Fija la posición del texto en horizontal Izquierda/Derecha/Centro
    ''' </summary>
    ''' <param name="HAlign">Cadena de Valores "I" "D" o "C"</param>
    ''' <remarks>Los Valores se separan por comas</remarks>
    Public Sub SetColumnsHAligns(ByVal HAlign As String)
        Dim numCol As Integer
        Dim valores() As String
        numCol = Me.Columns.Count
        valores = Split(HAlign, ",")
        If valores.Length < numCol Then numCol = valores.Length
        Dim stValor As String
        For i As Integer = 0 To numCol - 1
            stValor = valores(i).Trim.ToUpper
            If stValor = "D" Then
                Me.Columns(i).TextAlign = HorizontalAlignment.Right
            ElseIf stValor = "C" Then
                Me.Columns(i).TextAlign = HorizontalAlignment.Center
            ElseIf stValor = "I" Then
                Me.Columns(i).TextAlign = HorizontalAlignment.Left
            End If

        Next

    End Sub
    ''' <summary>
    ''' Añade una columna que se sitúa a la derecha de la última columna
    ''' </summary>
    ''' <param name="columnaTexto">Texto que se visualizara en la columna</param>
    ''' <param name="ancho">Ancho en pixels de la columna independientemente de la proporción con que se establecieron las columnas iniciales</param>
    ''' <returns>Devuelve el numero de columna</returns>
    ''' <remarks></remarks>
    Public Function AddColumn(ByVal columnaTexto As String, Optional ByVal ancho As Integer = 0) As Integer
        Dim teniaVScroll As Boolean = HasVerticalScroll(Me)
        Dim col As New TORDATRAColumnHeader(columnaTexto, ancho)
        Me.SuspendLayout()
        Me.Columns.Add(col)
        For i As Integer = 0 To Me.Items.Count - 1
            Me.Items.Item(i).SubItems.Add("")
        Next
        Me.MantenerColumnas(teniaVScroll)
        Me.ResumeLayout()
        Return Me.Columns.Count - 1
    End Function
    Private Sub MantenerColumnas(ByVal teniaVScroll As Boolean)
        Dim tieneVScroll As Boolean = HasVerticalScroll(Me)
        Dim tieneHScroll As Boolean = HasHorizontalScroll(Me)

        Dim longUsada As Integer
        Dim longTotal As Integer
        longTotal = Me.Width
        longUsada = 0
        Dim anchoBarra As Integer = SystemInformation.VerticalScrollBarWidth
        If Me.BorderStyle = BorderStyle.FixedSingle Then longTotal = Me.Width - 2
        If Me.BorderStyle = BorderStyle.Fixed3D Then longTotal = Me.Width - 4
        For i As Integer = 0 To Me.Columns.Count - 1
            longUsada = longUsada + Me.Columns(i).Width
        Next
        ' This only acts when the vertical bar has just appeared or gone. Only the last column is
        ' resized. Example: total 496, bar 17, columns summing to 490. If the bar appears, the
        ' last column shrinks by 11 so the sum is 479 and no horizontal bar shows. If the bar goes
        ' and the sum is in 463 to 479, the last column widens to fill 496.
        If tieneVScroll <> teniaVScroll Then
            If tieneVScroll And longUsada <= longTotal And longUsada > longTotal - anchoBarra Then
                Me.Columns(Me.Columns.Count - 1).Width = longTotal - anchoBarra - (longUsada - Me.Columns(Me.Columns.Count - 1).Width)
            End If
            If Not tieneVScroll And longUsada <= longTotal - anchoBarra And longUsada > longTotal - (2 * anchoBarra) Then
                Me.Columns(Me.Columns.Count - 1).Width = longTotal - (longUsada - Me.Columns(Me.Columns.Count - 1).Width)
            End If
        End If

    End Sub
    Public Sub AjustarColumnas()
        Me.MantenerColumnas(Not HasVerticalScroll(Me))
    End Sub
    ''' <summary>
    ''' Toma los datos de un DataTable y los carga en el listView
    ''' </summary>
    ''' <param name="tabla"></param>
    ''' <remarks></remarks>
    Public Sub SetData(ByVal tabla As DataTable)
        If Not IsNothing(tabla) Then
            Dim val As Object
            Dim key As Object
            Dim numRows As Integer
            Dim teniaVScroll As Boolean
            Dim itm As TORDATRAListViewItem()
            Dim oItmSubM As TORDATRAListViewSubItem
            Dim oItmSubs() As TORDATRAListViewSubItem
            Dim rowAux As DataRow
            Dim oColhAux As TORDATRAColumnHeader

            numRows = tabla.Rows.Count
            teniaVScroll = HasVerticalScroll(Me)
            'Crear cada elemento
            ReDim itm(numRows - 1)
            oItmSubM = Nothing
            ' One slot per column after the first, because SubItems(0) is the item's own text.
            ' Example: 4 columns need 3 extra subitems.
            ReDim oItmSubs(Me.Columns.Count - 2)
            Dim i As Integer

            ' Loading new data resets the modified flag. Only later finished edits set it again.
            p_IsModified = False
            Try
                Me.SuspendLayout()
                Me.ItemsClear()
                If tabla.Rows.Count > 0 Then
                    For i = 0 To numRows - 1
                        rowAux = tabla.Rows(i)
                        ' The same array is reused for every row. It is cleared so a column
                        ' without a value does not inherit the previous row's subitem.
                        Array.Clear(oItmSubs, 0, oItmSubs.Length)
                        itm(i) = New TORDATRAListViewItem()
                        If Not ItemKeyColumnName = "" Then
                            ' The current version of a deleted row cannot be read, so deleted rows
                            ' show their Original values. They still appear in the list.
                            If Not rowAux.RowState = DataRowState.Deleted Then
                                itm(i).ItemKey = rowAux(ItemKeyColumnName)
                            Else
                                itm(i).ItemKey = rowAux(ItemKeyColumnName, DataRowVersion.Original)
                            End If
                        End If
                        For j As Integer = 0 To Me.Columns.Count - 1
                            oColhAux = CType(Me.Columns(j), TORDATRAColumnHeader)
                            key = Nothing
                            val = Nothing

                            If Not oColhAux.ValueColumnName = "" Then
                                If Not rowAux.RowState = DataRowState.Deleted Then
                                    val = rowAux(oColhAux.ValueColumnName)
                                Else
                                    val = rowAux(oColhAux.ValueColumnName, DataRowVersion.Original)
                                End If
                            End If

                            If Not oColhAux.KeyColumnName = "" Then
                                If Not rowAux.RowState = DataRowState.Deleted Then
                                    key = rowAux(oColhAux.KeyColumnName)
                                Else
                                    key = rowAux(oColhAux.KeyColumnName, DataRowVersion.Original)
                                End If
                            End If

                            If j = 0 Then
                                oItmSubM = New TORDATRAListViewSubItem(key, val, oColhAux.Formatter, itm(i))
                            Else
                                oItmSubs(j - 1) = New TORDATRAListViewSubItem(key, val, oColhAux.Formatter, itm(i))
                            End If

                        Next
                        ' Replacing subitem 0 rather than adding keeps the item at exactly one
                        ' subitem per column.
                        itm(i).SubItems(0) = oItmSubM
                        itm(i).SubItems.AddRange(oItmSubs)
                        itm(i).ItemDataSource = rowAux
                    Next
                    Me.Items.AddRange(itm)
                    ' The first row is selected and given the selection image after loading. A
                    ' table with no rows leaves nothing selected.
                    Me.Items(0).ImageIndex = 0
                    Me.Items(0).Selected = True
                    _SelectedItemIndex = 0
                    Me.MantenerColumnas(teniaVScroll)
                Else
                    _SelectedItemIndex = -1
                End If
                Me.ResumeLayout()

            Catch ex As Exception
                Throw ex
            End Try
        Else
            _SelectedItemIndex = -1
        End If

    End Sub
    Public Sub SetData(ByVal dsDatos As DataSet, ByVal TableIndex As Integer)
        Try
            ' A missing table index or name leaves the current items in place and only clears the
            ' selection index.
            If dsDatos.Tables.Count > TableIndex Then
                If Not IsNothing(dsDatos.Tables(TableIndex)) Then
                    SetData(dsDatos.Tables.Item(TableIndex))
                Else
                    _SelectedItemIndex = -1
                End If
            Else
                _SelectedItemIndex = -1
            End If
        Catch ex As Exception
            Throw (ex)
        End Try
    End Sub
    Public Sub SetData(ByVal dsDatos As DataSet, ByVal TableName As String)
        Try
            If dsDatos.Tables.Contains(TableName) Then
                If Not IsNothing(dsDatos.Tables(TableName)) Then
                    SetData(dsDatos.Tables.Item(TableName))
                Else
                    _SelectedItemIndex = -1
                End If
            Else
                _SelectedItemIndex = -1
            End If
        Catch ex As Exception
            Throw (ex)
        End Try
    End Sub
    ''' <summary>
    ''' Toma los datos de un DataView y los carga en el listView
    ''' </summary>
    ''' <param name="dtvDatos"></param>
    ''' <remarks></remarks>
    Public Sub SetData(ByVal dtvDatos As DataView)

        If Not IsNothing(dtvDatos) Then
            Dim tabAux As DataTable
            ' The rows visible through the view, in view order, are copied into a clone of the
            ' table. The list then reflects the view's filter and sort. The copies are new rows in
            ' Added state, so ItemDataSource points to the copy, not the source row.
            tabAux = dtvDatos.Table.Clone
            Dim codC As Collections.IEnumerator
            codC = dtvDatos.GetEnumerator
            While codC.MoveNext
                tabAux.Rows.Add(CType(codC.Current, DataRowView).Row.ItemArray)
            End While
            SetData(tabAux)
        End If
    End Sub
    ''' <summary>
    ''' Añade o actualiza el valor de un Item del grid con un array de datos como cadena (Se separan por comas si hay mas de un dato)
    ''' </summary>
    ''' <param name="Data">Cadena de valores que se separan por comas que se asignaran a cada SubItem (Columna) consecutivamente</param>
    ''' <param name="ItemIndex">Indice del Item</param>
    ''' <remarks>No se pueden modificar los datos del bind y se perderían los datos que no se escribieran. No debe utilizarse si se tiene los datos en un DataTable</remarks>
    Public Sub SetItemData(ByVal Data As String, Optional ByVal ItemIndex As Integer = -1)
        Dim datos() As String
        ' "|" takes priority over ",", so values may contain commas when "|" separates them.
        ' Example: "A|B,C" gives {"A", "B,C"}.
        If InStr(Data, "|", CompareMethod.Text) > 0 Then
            datos = Split(Data, "|")
        Else
            datos = Split(Data, ",")
        End If
        Me.SetItemData(datos, ItemIndex)
    End Sub
    ''' <summary>
    ''' Añade o actualiza el valor de un Item del grid con un array de datos (Un array de cadenas de texto a los subItems (Columnas))
    ''' Si No se indica el Itemindex se Añade un nuevo Item al final de la Lista 
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <param name="ItemIndex"></param>
    ''' <remarks>No se pueden modificar los datos del bind y se perderían los datos que no se escribieran. No debe utilizarse si se tiene los datos en un DataTable</remarks>
    Public Sub SetItemData(ByVal Data() As Object, Optional ByVal ItemIndex As Integer = -1)
        Dim teniaVScroll As Boolean = HasVerticalScroll(Me)
        Dim subI() As TORDATRAListViewSubItem
        ReDim subI(Me.Columns.Count - 1)
        Dim header As TORDATRAColumnHeader
        Dim itmNew As TORDATRAListViewItem
        ' With an index, the existing item is rewritten in place. Without one, a new item is
        ' appended. Columns beyond the data length get no value.
        If ItemIndex > -1 Then
            itmNew = CType(Me.Items(ItemIndex), TORDATRAListViewItem)
        Else
            itmNew = New TORDATRAListViewItem()
        End If
        itmNew.SubItems.Clear()

        header = CType(Me.Columns(0), TORDATRAColumnHeader)
        itmNew.SubItems(0) = New TORDATRAListViewSubItem(Nothing, Data(0), header.Formatter, itmNew)
        For i As Integer = 1 To Me.Columns.Count - 1
            If i <= Data.Length - 1 Then
                header = CType(Me.Columns(i), TORDATRAColumnHeader)
                subI(i) = New TORDATRAListViewSubItem(Nothing, Data(i), header.Formatter, itmNew)
            End If
        Next
        itmNew.SubItems.AddRange(subI)
        If ItemIndex = -1 Then Me.Items.Add(itmNew)
        Me.MantenerColumnas(teniaVScroll)
    End Sub
    ''' <summary>
    ''' Añade o actualiza el valor de un Item del grid con un DataRow 
    ''' Si No se indica el Itemindex se Añade un nuevo Item al final de la Lista 
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <param name="ItemIndex"></param>
    ''' <remarks>No se pueden modificar los datos del bind y se perderían los datos que no se escribieran. No debe utilizarse si se tiene los datos en un DataTable</remarks>
    Public Sub SetItemData(ByVal Data As DataRow, Optional ByVal ItemIndex As Integer = -1)

        Dim teniaVScroll As Boolean = HasVerticalScroll(Me)
        Dim subI() As TORDATRAListViewSubItem
        ReDim subI(Me.Columns.Count - 1)
        Dim header As TORDATRAColumnHeader
        Dim itmNew As TORDATRAListViewItem
        If ItemIndex > -1 Then
            itmNew = CType(Me.Items(ItemIndex), TORDATRAListViewItem)
        Else
            itmNew = New TORDATRAListViewItem()
        End If
        itmNew.SubItems.Clear()
        header = CType(Me.Columns(0), TORDATRAColumnHeader)
        ' getRowObj yields Nothing for an empty or unknown column name, so columns not bound to
        ' the row stay empty.
        itmNew.SubItems(0) = New TORDATRAListViewSubItem(getRowObj(Data, header.KeyColumnName), getRowObj(Data, header.ValueColumnName), header.Formatter, itmNew)
        For i As Integer = 1 To Me.Columns.Count - 1
            header = CType(Me.Columns(i), TORDATRAColumnHeader)
            subI(i) = New TORDATRAListViewSubItem(getRowObj(Data, header.KeyColumnName), getRowObj(Data, header.ValueColumnName), header.Formatter, itmNew)
        Next
        itmNew.SubItems.AddRange(subI)
        If ItemIndex = -1 Then Me.Items.Add(itmNew)
        Me.MantenerColumnas(teniaVScroll)
    End Sub
    ''' <summary>
    ''' Añade un nuevo item vacío para introducción de datos
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddNewItem(Optional ByVal finalizado As Boolean = False)
        ' Only one pending new row may exist at a time. With finalizado True, the row is appended
        ' but not marked pending, so it counts as a finished row.
        If Me.Editable And _NewItemIndex = -1 Then
            Dim teniaVScroll As Boolean = HasVerticalScroll(Me)
            Dim itmNew As New TORDATRAListViewItem()
            Dim header As TORDATRAColumnHeader
            itmNew.ImageIndex = 2
            header = CType(Me.Columns(0), TORDATRAColumnHeader)
            itmNew.SubItems(0) = New TORDATRAListViewSubItem(Nothing, Nothing, header.Formatter, itmNew)

            For i As Integer = 1 To Me.Columns.Count - 1
                header = CType(Me.Columns(i), TORDATRAColumnHeader)
                itmNew.SubItems.Add(New TORDATRAListViewSubItem(Nothing, Nothing, header.Formatter, itmNew))
            Next
            ' A header click's sorter would insert the row in sorted place; without it the row is appended.
            Me.ListViewItemSorter = Nothing
            Me.Items.Add(itmNew)
            ' New rows are always appended, so the pending index is the last position. ToDataTable
            ' and DeleteItem depend on this.
            If Not finalizado Then _NewItemIndex = Me.Items.Count - 1
            itmNew.Selected = True
            Me.MantenerColumnas(teniaVScroll)
        End If
    End Sub
    ''' <summary>
    ''' Borra un Item del Grid
    ''' </summary>
    ''' <param name="index">Número de Item</param>
    ''' <remarks></remarks>
    Public Sub DeleteItem(ByVal index As Integer)

        ' Deletion is ignored while a cell is being edited, because the edit holds the row index.
        If Not _Editing Then
            Dim teniaVScroll As Boolean = HasVerticalScroll(Me)
            If Not ItemKeyColumnName = "" Then
                ' The pending new row has no stored counterpart, so it is removed without going
                ' into the deletion trace.
                If _NewItemIndex > -1 And index = _NewItemIndex Then
                    Me.Items.Remove(Me.Items(index))
                    _NewItemIndex = -1
                Else
                    ' Removal happens only when the deletion was traced, so the saved change set
                    ' and the list stay in step.
                    If TraceDeletion(index) Then
                        Me.Items.Remove(Me.Items(index))
                        ' Any row deleted other than the pending new row lies before it, since new
                        ' rows are appended last. The pending index therefore moves down by one.
                        If _NewItemIndex > -1 Then _NewItemIndex = _NewItemIndex - 1
                    End If
                End If
            Else
                Me.Items.Remove(Me.Items(index))
                If _NewItemIndex > -1 And index = _NewItemIndex Then
                    _NewItemIndex = -1
                Else
                    If _NewItemIndex > -1 Then _NewItemIndex = _NewItemIndex - 1
                End If
            End If
            ' Deleting clears the remembered selection, so the next selection change does not
            ' restore an icon on a shifted index.
            _SelectedItemIndex = -1
            Me.MantenerColumnas(teniaVScroll)
        End If
    End Sub
    ''' <summary>
    ''' Vacia los items del Grid
    ''' </summary>
    ''' <remarks>No elimina la estructura de columnas</remarks>
    Public Sub ItemsClear()
        Dim teniaVScroll As Boolean = HasVerticalScroll(Me)
        If _Editing Then FinalizarEdicion(False)
        Me.Items.Clear()
        ' Clearing the items also drops any pending new row and the remembered selection.
        _NewItemIndex = -1
        _SelectedItemIndex = -1
        Me.MantenerColumnas(teniaVScroll)
    End Sub
    ''' <summary>
    ''' Cambia las propiedades de una celda (Valor concreto en un item y en una columna)
    ''' </summary>
    ''' <param name="fila">Numero de item</param>
    ''' <param name="columna">Número de columna</param>
    ''' <param name="fuente">Tipo de fuente de la celda</param>
    ''' <param name="Forecolor">Color de la letra</param>
    ''' <param name="Backcolor">Color de fondo</param>
    ''' <remarks></remarks>
    Public Sub SetFormato(ByVal fila As Integer, ByVal columna As Integer, ByVal fuente As Font, ByVal Forecolor As System.Drawing.Color, ByVal Backcolor As System.Drawing.Color)
        Try
            ' Subitem formats only show when the item stops using its own style for subitems.
            Me.Items.Item(fila).UseItemStyleForSubItems = False
            Me.Items.Item(fila).SubItems(columna).Font = fuente
            Me.Items.Item(fila).SubItems(columna).ForeColor = Forecolor
            Me.Items.Item(fila).SubItems(columna).BackColor = Backcolor
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Cambia las propiedades de todas las celdas (Valor concreto en un item y en una columna)
    ''' </summary>
    ''' <param name="fila">Numero de item</param>
    ''' <param name="Fuente">Tipo de fuente de la celda</param>
    ''' <param name="Forecolor">Color de la letra</param>
    ''' <param name="Backcolor">Color de fondo</param>
    ''' <remarks></remarks>
    Public Sub SetFormato(ByVal fila As Integer, ByVal Fuente As Font, ByVal Forecolor As System.Drawing.Color, ByVal Backcolor As System.Drawing.Color)
        Try
            ' Restores whole-row styling, which overrides any per-cell format set earlier.
            Me.Items.Item(fila).UseItemStyleForSubItems = True
            Me.Items.Item(fila).Font = Fuente
            Me.Items.Item(fila).ForeColor = Forecolor
            Me.Items.Item(fila).BackColor = Backcolor
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Añade un editor para una columna 
    ''' </summary>
    ''' <param name="key">Clave de referencia de la columna si es una cadena el nombre de la columna o su indice si es un Número</param>
    ''' <param name="valueIn"></param>
    ''' <remarks></remarks>
    Public Sub AddEditor(ByVal key As Object, ByVal valueIn As Object, Optional ByVal valuePropertyName As String = "Text", Optional ByVal keyPropertyName As String = "")
        Dim ol As TORDATRAColumnHeader
        ' key is a column name or an index. The column must have been created as a
        ' TORDATRAColumnHeader.
        ol = CType(Me.Columns(key), TORDATRAColumnHeader)

        ol.Editor = valueIn
        ol.EditorValuePropertyName = valuePropertyName
        ol.EditorKeyPropertyName = keyPropertyName
        ' Leaving the editor commits its value, the same as finishing the edit.
        AddHandler ol.EditorAbandonado, AddressOf AbandonoEditor

    End Sub
#End Region
#Region "Eventos Privados"

    Private Sub AbandonoEditor(ByVal Columna As TORDATRAColumnHeader, ByVal Editor As Object)
        Me.FinalizarEdicion(False)
    End Sub
#End Region
#Region "Métodos Privados"
    ''' <summary>
    ''' Positions the editor over the cell being edited. If the cell's top has moved above the
    ''' header line (15 with a header, 1 without), the edit is cancelled without copying the value
    ''' back.
    ''' </summary>
    Private Sub ColocarControl()
        _ControlEditor.top = _SubItemEditado.SubItemRectangle.top - 2
        _ControlEditor.left = _SubItemEditado.SubItemRectangle.left + 1

        _ControlEditor.width = Me.Columns(_SubItemEditado.SubItemIndex).Width - 1
        _ControlEditor.Height = _SubItemEditado.SubItemRectangle.bottom - 1 - _SubItemEditado.SubItemRectangle.top

        ' In the first column the item image takes space on the left, so the editor is moved right
        ' and narrowed by LVCF_IMAGE pixels.
        If p_ShowImages And _SubItemEditado.SubItemIndex = 0 Then
            _ControlEditor.left = _ControlEditor.left + _
             LVCF_IMAGE
            _ControlEditor.width = _ControlEditor.width - LVCF_IMAGE
        End If
        Dim po As Integer
        If Me.HeaderStyle = ColumnHeaderStyle.None Then
            po = 1
        Else
            po = 15
        End If
        If _SubItemEditado.SubItemRectangle.top < po Then

            ' Passing True cancels, so a cell scrolled out of view loses the value being typed.
            FinalizarEdicion(True)
        End If
    End Sub
    ''' <summary>
    ''' Raises EdicionFinalizada before copying the editor value back, so a handler can set Cancel
    ''' and keep the list's value. The event fires even when cancelada is True. In that case nothing
    ''' is copied whatever the handler says.
    ''' </summary>
    Private Sub FinalizarEdicion(ByVal cancelada As Boolean)
        ' Recoger los datos del control y trasladarlo a la lista
        Dim evt2 As New TORDATRAListViewEventArgs(_ControlEditor, _SubItemEditado, True)
        RaiseEvent EdicionFinalizada(Me, evt2)
        If Not cancelada And Not evt2.Cancel Then
            Me.ValorEditorToLista()
        End If

        _Editing = False
        If Not _ControlEditor Is Nothing Then
            _ControlEditor.visible = False
            _ControlEditor = Nothing
        End If
        Dim Finalizada As Boolean
        ' An edit on an existing row counts as a change at once, unless it was cancelled. An edit on
        ' the pending new row asks the handler through the ByRef Finalizada. If it stays False, the
        ' row keeps image 2 and remains pending.
        If _SubItemEditado.ItemIndex <> _NewItemIndex Then
            'CAMBIAR EL ICONO DEL ITEM EDITADO
            Me.Items(_SubItemEditado.ItemIndex).ImageIndex = -1
            p_IsModified = p_IsModified Or Not cancelada
            If Not ItemKeyColumnName = "" And Not cancelada Then
                ' Only rows with an ItemKey can be traced for updates. Without a key column, edits
                ' change only the list.
                TraceEdition(_SubItemEditado.ItemIndex)
            End If
        Else
            Finalizada = False
            RaiseEvent EdicionNewItemFinalizada(Me, Finalizada)
            If Finalizada Then
                Me.Items(_SubItemEditado.ItemIndex).ImageIndex = -1
                p_IsModified = True
                _NewItemIndex = -1
            Else
                Me.Items(_SubItemEditado.ItemIndex).ImageIndex = 2
            End If

        End If

    End Sub
    ''' <summary>
    ''' Reflection reads or writes the property names set through AddEditor. Any failure, such as a
    ''' missing property or an incompatible type, is swallowed. The editor then keeps its previous
    ''' value.
    ''' </summary>
    Private Sub ValorListaToEditor()
        Dim ColH As TORDATRAColumnHeader = Nothing
        Dim Valor As Object = Nothing
        Dim Key As Object = Nothing
        Try


            ColH = CType(Me.Columns(_SubItemEditado.SubItemIndex), TORDATRAColumnHeader)

            ' Value and key are transferred separately. Each needs both a data column name and an
            ' editor property name.
            If Not ColH.ValueColumnName = "" And Not ColH.EditorValuePropertyName = "" Then
                Valor = CType(Me.Items(_SubItemEditado.ItemIndex).SubItems(_SubItemEditado.SubItemIndex), TORDATRAListViewSubItem).Value
                _ControlEditor.GetType.GetProperty(ColH.EditorValuePropertyName).SetValue(_ControlEditor, Valor, Nothing)
            End If
            If Not ColH.KeyColumnName = "" And Not ColH.EditorKeyPropertyName = "" Then
                Key = CType(Me.Items(_SubItemEditado.ItemIndex).SubItems(_SubItemEditado.SubItemIndex), TORDATRAListViewSubItem).Key
                _ControlEditor.GetType.GetProperty(ColH.EditorKeyPropertyName).SetValue(_ControlEditor, Key, Nothing)
            End If
        Catch ex As Exception


        End Try
    End Sub
    ''' <summary>
    ''' The reverse of ValorListaToEditor. Failures are swallowed, so the cell keeps its old value.
    ''' </summary>
    Private Sub ValorEditorToLista()
        Dim ColH As TORDATRAColumnHeader = Nothing, subM As TORDATRAListViewSubItem = Nothing
        Dim Valor As Object = Nothing
        Dim Key As Object = Nothing
        Try
            ColH = CType(Me.Columns(_SubItemEditado.SubItemIndex), TORDATRAColumnHeader)
            subM = CType(Me.Items(_SubItemEditado.ItemIndex).SubItems(_SubItemEditado.SubItemIndex), TORDATRAListViewSubItem)
            If Not ColH.ValueColumnName = "" And Not ColH.EditorValuePropertyName = "" Then
                subM.Value = _ControlEditor.GetType.GetProperty(ColH.EditorValuePropertyName).GetValue(_ControlEditor, Nothing)
            End If
            If Not ColH.KeyColumnName = "" And Not ColH.EditorKeyPropertyName = "" Then
                subM.Key = _ControlEditor.GetType.GetProperty(ColH.EditorKeyPropertyName).GetValue(_ControlEditor, Nothing)
            End If

        Catch ex As Exception


        End Try
    End Sub
    ''' <summary>
    ''' A column resize moves the edited cell's edges, so the editor follows the new rectangle
    ''' before listeners are told.
    ''' </summary>
    Protected Overridable Sub OnColumnHeaderResized(ByVal e As ColumnSizeEventArgs)
        If _Editing Then
            _SubItemEditado.SubItemRectangle = GetListViewSubItemRect(Me, _SubItemEditado.ItemIndex, _SubItemEditado.SubItemIndex)
            ColocarControl()
        End If
        RaiseEvent ColumnsResized(Me, e)
    End Sub
    ''' <summary>
    ''' Scrolling moves the edited cell, so its rectangle is fetched again and the editor is
    ''' repositioned. That may cancel the edit if the cell went under the header.
    ''' </summary>
    Protected Overridable Sub OnScroll(ByVal m As System.Windows.Forms.Message, ByVal direction As ScrollDirection)
        If _Editing Then
            _SubItemEditado.SubItemRectangle = GetListViewSubItemRect(Me, _SubItemEditado.ItemIndex, _SubItemEditado.SubItemIndex)
            ColocarControl()
        End If
        RaiseEvent Scroll(Me, direction, "")
    End Sub
#End Region
#Region "Control de eventos"
    Private Sub TORDATRAListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles Me.ColumnClick
        ' Sorting is blocked during an edit or while a new row is pending. Both store row indexes
        ' (_SubItemEditado, _NewItemIndex) that a sort would make point at other rows.
        If Not _Editing And _NewItemIndex = -1 Then
            Me.SuspendLayout()
            Me.ListViewItemSorter = New ListViewItemComparer(e.Column)
            Me.Sort()
            Me.ResumeLayout()
            If Me.SelectedItems.Count > 0 Then Me.EnsureVisible(Me.SelectedItems(0).Index)
        End If
    End Sub
    Private Sub TORDATRAListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SelectedIndexChanged
        Dim evt As New MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, 0, 0, 0)
        TORDATRAListView_MouseUp(sender, evt)
    End Sub
    ''' <summary>
    ''' Every selection change also comes through here with MouseButtons.None. That closes any open
    ''' edit and updates the icons, but only a single right click can start a new edit. The right
    ''' click requires Editable.
    ''' </summary>
    Private Sub TORDATRAListView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Me.SuspendLayout()
        If _Editing Then
            FinalizarEdicion(False)
        End If
        If Me.ShowDefaultEditIcons Then
            Me.SetItemImage()
        End If
        Dim control As TORDATRAColumnHeader
        If e.Clicks = 1 AndAlso e.Button = System.Windows.Forms.MouseButtons.Right AndAlso Me.Editable Then
            Dim evtAux As TORDATRAListViewEventArgs
            If _Editing Then FinalizarEdicion(False)
            _SubItemEditado = GetListViewSubItem(Me, New Point(e.X, e.Y))
            If _SubItemEditado.SubItemIndex <> -1 AndAlso _SubItemEditado.ItemIndex <> Me.SelectedItems(0).Index Then
                Me.SelectedItems(0).ImageIndex = -1
                Me.Items(_SubItemEditado.ItemIndex).Selected = True
            End If
            If _SubItemEditado.SubItemIndex <> -1 Then
                control = CType(Me.Columns(_SubItemEditado.SubItemIndex), TORDATRAColumnHeader)
                If Not IsNothing(control.Editor) Then
                    ' _Editing is set before EdicionIniciada so handlers see the edit in progress.
                    ' If the start is cancelled, both the flag and the editor reference are
                    ' cleared.
                    _Editing = True
                    ' An editor with no container is placed inside the list, so its coordinates
                    ' are relative to the list's client area.
                    If IsNothing(control.Editor.Container) Then
                        Me.Controls.Add(control.Editor)
                    End If
                    _ControlEditor = control.Editor
                    evtAux = New TORDATRAListViewEventArgs(_ControlEditor, _SubItemEditado, False)
                    RaiseEvent EdicionIniciada(Me, evtAux)
                    _Editing = True
                    If Not evtAux.Cancel Then
                        Me.Items(_SubItemEditado.ItemIndex).ImageIndex = 1
                        Me.ColocarControl()
                        _ControlEditor.Visible = True
                        ' Taken out and added again once shown: Mono does not draw a child that
                        ' was added hidden and shown later.
                        Me.Controls.Remove(control.Editor)
                        Me.Controls.Add(control.Editor)
                        ' The value is loaded after the editor is positioned and shown, and before
                        ' focus, so the editor opens holding the cell's current value.
                        Me.ValorListaToEditor()
                        _ControlEditor.focus()
                    Else
                        _ControlEditor = Nothing
                        _Editing = False
                    End If
                End If
            End If
        End If
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Image indexes used by the list: 0 marks the selected row, 1 a row under edit, and 2 the
    ''' pending new row. Leaving a row clears its image, unless it is the pending new row, which
    ''' keeps 2.
    ''' </summary>
    Private Sub SetItemImage()
        If Me.SelectedItems.Count > 0 Then
            If _SelectedItemIndex > -1 Then
                If _SelectedItemIndex = _NewItemIndex Then
                    Me.Items(_SelectedItemIndex).ImageIndex = 2
                Else
                    Me.Items(_SelectedItemIndex).ImageIndex = -1
                End If
            End If
            If Me.SelectedItems(0).Index = _NewItemIndex Then
                If _SelectedItemIndex > -1 Then
                    Me.Items(_SelectedItemIndex).ImageIndex = -1
                End If
                Me.SelectedItems(0).ImageIndex = 2
            Else
                Me.SelectedItems(0).ImageIndex = 0
            End If
            _SelectedItemIndex = Me.SelectedItems(0).Index
            Me.Items(_SelectedItemIndex).EnsureVisible()
        Else
            If _SelectedItemIndex > -1 Then
                Dim Ite As TORDATRAListViewItem
                For Each Ite In Me.Items
                    If Ite.ImageIndex = 0 Then
                        Ite.ImageIndex = -1
                    End If
                Next
            End If
        End If
        Me.Refresh()
    End Sub
#End Region
#Region "Métodos de Obtención de datos"

    ''' <summary>
    ''' Any lookup failure, including an empty or unknown column name or a deleted row, yields
    ''' Nothing instead of an exception.
    ''' </summary>
    Private Function getRowObj(ByVal row As DataRow, ByVal key As Object) As Object
        Try
            Return row.Item(key)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
#Region "Traza de los cambios en el listview"
    ''' <summary>
    ''' Hashtable.Add throws on a key already traced for deletion. This function then returns False,
    ''' and DeleteItem leaves the item in the list. Items with no ItemKey are removed without being
    ''' traced.
    ''' </summary>
    Private Function TraceDeletion(ByVal index As Integer) As Boolean
        Try
            Dim objITem As Object
            objITem = CType(Me.Items(index), TORDATRAListViewItem).ItemKey
            If Not IsNothing(objITem) Then
                _hsDelete.Add(objITem, Nothing)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    Private Function TraceEdition(ByVal index As Integer) As Boolean
        Try
            Dim objITem As Object
            objITem = CType(Me.Items(index), TORDATRAListViewItem).ItemKey
            ' A key is recorded once. The pending new row is never traced as an update, because it
            ' has no stored counterpart yet.
            If Not IsNothing(objITem) AndAlso Not _hsUpdate.Contains(objITem) And Not _NewItemIndex = index Then
                _hsUpdate.Add(objITem, Nothing)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region
#Region "Traza de los cambios en el listview"
    ''' <summary>
    ''' Genera un DataTable 
    ''' </summary>
    ''' <param name="withTextColumn"></param>
    ''' <param name="withHistory"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToDataTable(Optional ByVal withTextColumn As Boolean = False, Optional ByVal withHistory As Boolean = False) As DataTable
        Dim dr As DataRow
        Dim dt As DataTable
        Dim key As Object
        Dim COLH As TORDATRAColumnHeader
        Dim NoItemEndEdited As Integer = 1
        Try
            'Si Hay un nuevo item 
            If Not _NewItemIndex = -1 Then
                NoItemEndEdited = 2
            End If
            dt = GetDataTableStructure(withTextColumn)

            ' Sorting is refused while a new item is pending, and AddNewItem always appends. So
            ' the unfinished row is the last one, and lowering the bound by one more leaves it out
            ' of the table.
            For i As Integer = 0 To Me.Items.Count - NoItemEndEdited
                key = CType(Me.Items(i), TORDATRAListViewItem).ItemKey
                dr = dt.NewRow
                For j As Integer = 0 To Me.Columns.Count - 1
                    COLH = CType(Me.Columns(j), TORDATRAColumnHeader)
                    If Not COLH.ValueColumnName = "" Then
                        If dt.Columns.Contains(COLH.ValueColumnName) Then
                            dr(COLH.ValueColumnName) = Me.CellValue(i, j)
                            If withTextColumn Then
                                dr(COLH.ValueColumnName + "_Text") = Me.CellText(i, j)
                            End If
                        End If
                    End If
                    'Solo Carga la columna Key si existe en el DataTable
                    If Not COLH.KeyColumnName = "" Then
                        If dt.Columns.Contains(COLH.KeyColumnName) Then
                            dr(COLH.KeyColumnName) = Me.CellKey(i, j)
                        End If
                    End If
                Next
                If Not ItemKeyColumnName = "" Then
                    If dt.Columns.Contains(Me.ItemKeyColumnName + "_ItemKey") Then
                        dr(Me.ItemKeyColumnName + "_ItemKey") = key
                    End If
                End If
                dt.Rows.Add(dr)
            Next
            If withHistory Then
                SetHistory(dt)
            End If
            Return dt
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function GetDataTableStructure(ByVal addTextColumn As Boolean) As DataTable
        Dim COLH As TORDATRAColumnHeader
        Dim dt As New DataTable
        If Not ItemKeyColumnName = "" Then
            If Not dt.Columns.Contains(ItemKeyColumnName + "_ItemKey") Then
                dt.Columns.Add(ItemKeyColumnName + "_ItemKey", GetType(Object))
            End If
        End If
        For j As Integer = 0 To Me.Columns.Count - 1
            COLH = CType(Me.Columns(j), TORDATRAColumnHeader)
            If Not COLH.ValueColumnName = "" Then
                If Not dt.Columns.Contains(COLH.ValueColumnName) Then
                    dt.Columns.Add(COLH.ValueColumnName)
                    If addTextColumn Then
                        dt.Columns.Add(COLH.ValueColumnName + "_Text")
                    End If
                End If
            End If
            If Not COLH.KeyColumnName = "" Then
                If Not dt.Columns.Contains(COLH.KeyColumnName) Then
                    dt.Columns.Add(COLH.KeyColumnName)

                End If
            End If

        Next
        Return dt
    End Function
    ''' <summary>
    ''' Turns the flat table into a change set. Rows built from the list stay Unchanged unless their
    ''' key is in the edit trace. Each traced deletion gets an extra row whose key survives in the
    ''' Original version. Rows without a key become Added. This only runs when ItemKeyColumnName is
    ''' set, because every step matches rows on the "_ItemKey" column.
    ''' </summary>
    Private Sub SetHistory(ByVal table As DataTable)
        If Not ItemKeyColumnName = "" Then
            Dim tamOri As Integer = table.Rows.Count
            'AÑADIR LOS NUEVOS BORRADOS
            Dim drNew As DataRow
            For Each key As Object In _hsDelete.Keys
                drNew = table.NewRow
                drNew(Me.ItemKeyColumnName + "_ItemKey") = key
                table.Rows.Add(drNew)
            Next
            ' AcceptChanges marks every row Unchanged, including the extra deletion rows. The
            ' deletion rows therefore keep their key as the Original version after they are
            ' deleted, instead of being dropped as never-committed Added rows.
            table.AcceptChanges()
            'BORRAR LOS ANTIGUOS QUE NO SIRVEN
            For j As Integer = table.Rows.Count - 1 To tamOri Step -1
                table.DefaultView.Delete(j)
            Next
            'Caso de los no cambiados ni insertados marcarlos como cambiados
            Dim drs() As DataRow
            ' Select returns current rows only, so the rows just deleted are not marked as
            ' modified here.
            drs = table.Select(ItemKeyColumnName + "_ItemKey is not null")
            For Each cur As DataRow In drs
                If _hsUpdate.Contains(cur(Me.ItemKeyColumnName + "_ItemKey")) Then
                    cur.SetModified()
                End If
            Next
            'Obtener las nuevas filas
            drs = table.Select(ItemKeyColumnName + "_ItemKey is null")
            For Each cur As DataRow In drs
                cur.SetAdded()
            Next
        End If


    End Sub
#End Region
#Region "Impresión"
    Private _Titulo As String
    Private _SubTitulo As String
    Private _Pie As String
    Private _CopyRight As String
    Private _Pagina As String
    Private _BmpLogo As Bitmap
    Private _LineasXPagina As Integer
    Private _HasPie As Boolean = False
    Private _NumPaginas As Integer
    Private _ItemIni As Integer
    Private _PagActual As Integer

    Public Sub ToPrinter(ByVal txtTitulo As String, ByVal txtSubTitulo As String, ByVal logo As Bitmap, ByVal txtCopyRight As String, ByVal txtPagina As String, Optional ByVal txtPie As String = "")
        Try


            ' PrintDocument para imprimir documentos
            Dim pd As New PrintDocument
            ' PrintDialog para mostrar el diálogo de impresión
            Dim dp As New PrintDialog()
            ' PageSetupDialog para mostrar el diálogo de configuración de página
            Dim psd As New PageSetupDialog
            ' PrintPreviewDialog para mostrar el diálogo de vista previa
            Dim ppd As New PrintPreviewDialog
            '--DEFINIENDO HANDLERS DE EVENTOS
            AddHandler pd.PrintPage, AddressOf ImprimirPagina
            AddHandler pd.BeginPrint, AddressOf ImprimirDocumento


            '--CONFIGURANDO EL DOCUMENTO
            _Titulo = txtTitulo
            _SubTitulo = txtSubTitulo
            _BmpLogo = logo
            _CopyRight = txtCopyRight
            _Pagina = txtPagina
            _HasPie = Not txtPie = ""
            ' The footer text adds 2 to the rows per page: 31 instead of 29.
            _LineasXPagina = 29
            If _HasPie Then
                _Pie = txtPie
                _LineasXPagina = 31
            End If


            '--CONFIGURANDO LA CLASE DIÁLOGO DE IMPRESIÓN
            dp.Document = pd
            dp.AllowPrintToFile = False
            ' Preview opens only when the print dialog is accepted. Page numbering restarts in
            ' BeginPrint each time the document is rendered.
            If dp.ShowDialog = DialogResult.OK Then
                '--CONFIGURANDO LA CLASE PARA CONFIGURAR IMPRESIÓN
                psd.Document = pd
                psd.PageSettings.Landscape = True
                '--CONFIGURANDO LA CLASE PARA VISTA PREVIA DE IMPRESIÓN
                ' Mono's print dialog leaves a status controller on the document, and its preview
                ' only installs its own controller when none is set.
                pd.PrintController = New StandardPrintController()
                ppd.Document = pd
                ppd.StartPosition = FormStartPosition.CenterScreen
                ppd.WindowState = FormWindowState.Maximized
                ppd.ShowDialog(Me)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Private Sub ImprimirDocumento(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        ' Pages are items divided by lines per page, rounded up. Example: 40 or 58 items at 29 lines
        ' give 2 pages. An empty list gives 0 pages, and nothing is drawn.
        _NumPaginas = (Me.Items.Count + _LineasXPagina - 1) \ _LineasXPagina
        If Me.Items.Count = 0 Then
            _NumPaginas = 0
        End If
        _ItemIni = 0
        _PagActual = 1
    End Sub
    Private Sub ImprimirPagina(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Dim pd As PrintDocument = DirectCast(sender, PrintDocument)
        Dim g As Graphics = e.Graphics
        Dim FTitulo As New Font(Me.Font.FontFamily, 16, FontStyle.Bold Or FontStyle.Underline, GraphicsUnit.Point)
        Dim FSubTitulo As New Font(Me.Font.FontFamily, 14, FontStyle.Bold, GraphicsUnit.Point)
        Dim FCuerpo As New Font(Me.Font.FontFamily, 12, FontStyle.Regular, GraphicsUnit.Point)
        Dim FPieMenor As New Font(Me.Font.FontFamily, 8, FontStyle.Regular, GraphicsUnit.Point)
        Dim FPie As New Font(Me.Font.FontFamily, 8, FontStyle.Bold, GraphicsUnit.Point)


        Dim espaciador As Integer = 5
        Dim espItems As Integer = 0
        Dim itemFin As Integer
        Dim margenIzq As Integer = e.PageSettings.Bounds.X
        Dim margenDer As Integer = margenIzq + e.PageSettings.Bounds.Width

        Dim pagX As Integer = e.PageSettings.Bounds.Width
        Dim pagY As Integer = e.PageSettings.Bounds.Height
        Dim espaciadorLineasItem As Integer = 3
        Dim espaciadorItems As Integer = 0
        Dim brush As New SolidBrush(Color.Black)
        Dim brushInvert As New SolidBrush(Color.White)
        Dim lapicero As New Pen(Color.Black)
        Dim lapicero2 As New Pen(Color.Gray)
        Dim subTotal As Integer = 0
        Dim altoItem As Integer = 0
        Dim comienzoX As Integer = 30
        If _PagActual <= _NumPaginas And Me.Items.Count > 0 Then
            altoItem = 0
            Dim comienzoY As Integer = 30
            Dim sSize As SizeF
            sSize = g.MeasureString(_Titulo, FTitulo)

            g.DrawString(_Titulo, FTitulo, brush, (pagX - sSize.Width) / 2, CSng(comienzoY))
            g.DrawString(Format(Date.Today, "dd/MM/yyyy"), FPieMenor, brush, pagX - comienzoX - 10 - g.MeasureString(Format(Date.Today, "dd/MM/yyyy"), FPieMenor).Width, CSng(comienzoY))
            comienzoY = comienzoY + sSize.Height + 10
            sSize = g.MeasureString(_SubTitulo, FSubTitulo)
            g.DrawString(_SubTitulo, FSubTitulo, brush, (pagX - sSize.Width) / 2, CSng(comienzoY))
            'CABECERAS
            comienzoY = comienzoY + sSize.Height + 10
            g.DrawImage(_BmpLogo, comienzoX, 15, 214, 75)
            Dim AnchosC() As Integer
            ReDim AnchosC(Me.Columns.Count)


            For i As Integer = 0 To Me.Columns.Count - 1
                subTotal = subTotal + Me.Columns.Item(i).Width
            Next
            ' Printed column widths keep the screen proportions, rounded to whole percent of the
            ' printable width. Example: page 1100 gives 1025. Columns 100 and 300 give a subtotal
            ' of 398, so column 0 gets 25%, which is 256.
            Dim totXp As Integer = pagX - comienzoX * 2 - 15
            subTotal = subTotal - Me.Columns.Count

            For i As Integer = 0 To Me.Columns.Count - 1
                AnchosC(i) = CInt(totXp * CInt(Me.Columns.Item(i).Width * 100 / subTotal) / 100)
                ' Header height comes from the first column with a non-empty title.
                If (Not Me.Columns.Item(i).Text = "") And altoItem = 0 Then
                    sSize = g.MeasureString(Me.Columns.Item(i).Text, FCuerpo)
                    altoItem = sSize.Height + espaciador * 2
                End If
            Next
            Dim desp As Integer = comienzoX
            For i As Integer = 0 To Me.Columns.Count - 1
                sSize = g.MeasureString(Me.Columns.Item(i).Text, FCuerpo)
                ' Zero-width columns are left out of the printout, and the next column starts at
                ' the same x.
                If AnchosC(i) > 0 Then
                    g.FillRectangle(brush, desp, comienzoY, AnchosC(i), altoItem)
                    g.DrawRectangle(lapicero2, desp, comienzoY, AnchosC(i), altoItem)
                    g.DrawString(Me.Columns.Item(i).Text, FCuerpo, brushInvert, CSng(desp + (AnchosC(i) / 2) - (sSize.Width / 2)), comienzoY + espaciador)
                    desp = desp + AnchosC(i)
                End If

            Next
            'ITEMS
            comienzoY = comienzoY + altoItem + espItems
            'PONER DEL SiZE DE LA FUENTE
            altoItem = 0
            If Items.Count > 0 Then
                ' Row height comes from the first item's first cell text in the small font. All
                ' rows use that height.
                sSize = g.MeasureString(Items.Item(0).SubItems.Item(0).Text, FPieMenor)
                altoItem = sSize.Height + espaciadorLineasItem * 2
            End If


            ' The last item on the page is capped at the last item in the list.
            itemFin = _ItemIni + _LineasXPagina - 1
            If _ItemIni + _LineasXPagina - 1 > Items.Count - 1 Then
                itemFin = Items.Count - 1
            End If
            For j As Integer = _ItemIni To itemFin
                desp = comienzoX
                For i As Integer = 0 To Me.Columns.Count - 1
                    If AnchosC(i) > 0 Then
                        Dim texto As String = Items.Item(j).SubItems.Item(i).Text
                        sSize = g.MeasureString(texto, FPieMenor)
                        g.FillRectangle(brushInvert, desp, comienzoY, AnchosC(i), altoItem)
                        g.DrawRectangle(lapicero2, desp, comienzoY, AnchosC(i), altoItem)
                        Select Case Me.Columns.Item(i).TextAlign
                            Case HorizontalAlignment.Center
                                g.DrawString(texto, FPieMenor, brush, CSng(desp + (AnchosC(i) / 2) - (sSize.Width / 2)), comienzoY + espaciadorLineasItem)
                            Case HorizontalAlignment.Left
                                g.DrawString(texto, FPieMenor, brush, desp + espaciadorLineasItem, comienzoY + espaciadorLineasItem)
                            Case HorizontalAlignment.Right
                                g.DrawString(texto, FPieMenor, brush, desp + AnchosC(i) - (sSize.Width + espaciadorLineasItem), comienzoY + espaciadorLineasItem)
                        End Select

                        desp = desp + AnchosC(i)
                    End If
                Next
                comienzoY = comienzoY + altoItem + espaciadorItems
            Next
            'PIE

            If _HasPie Then
                If _Pie = "" Then
                    _Pie = " "
                End If

                comienzoY = comienzoY + (espaciadorItems * 5) + 5
                sSize = g.MeasureString(_Pie, FPie)
                Dim txp = margenDer - (sSize.Width + comienzoX)
                g.DrawString(_Pie, FPie, brush, CSng(txp), CSng(comienzoY))
            End If

            comienzoY = pagY - (altoItem * 3) - espaciadorItems
            g.DrawString(_CopyRight & Date.Today.Year, FPieMenor, brush, 35, CSng(comienzoY))

            Dim texPag As String = (_Pagina & _PagActual & "/" & _NumPaginas)
            sSize = g.MeasureString(texPag, FPieMenor)
            g.DrawString(texPag, FPieMenor, brush, pagX - sSize.Width - 80, CSng(comienzoY))
            _PagActual = _PagActual + 1
            _ItemIni = _ItemIni + _LineasXPagina
            ' HasMorePages stays True until the computed page count is reached.
            If _PagActual > _NumPaginas Then
                e.HasMorePages = False
            Else
                e.HasMorePages = True
            End If

        End If
        For Each recurso As IDisposable In New IDisposable() {FTitulo, FSubTitulo, FCuerpo, FPieMenor, FPie, brush, brushInvert, lapicero, lapicero2}
            recurso.Dispose()
        Next
    End Sub
#End Region
#Region "Funciones Públicas"
    ''' <summary>
    ''' Busca una cadena a partir del Item Actualmente seleccionado
    ''' </summary>
    ''' <param name="cadena">Cadena a buscar</param>
    ''' <remarks></remarks>
    Public Function BuscarItem(ByVal cadena As String, ByVal modo As FindItemFlags) As Integer
        Try

            ' The start index of -1 makes the search begin at the first item. The string is
            ' matched as modo says. The result is -1 when nothing matches.
            Return FindItem(Me.Handle, cadena, modo, -1)
        Catch ex As Exception
            Throw New Exception("Error en la búsqueda de item")
        End Try
    End Function

    ''' <summary>
    ''' Busca una cadena en cualquier columna de cada linea y devuelve la primera coincidencia
    ''' </summary>
    ''' <param name="cadena">Valor a buscar</param>
    ''' <param name="columna">Columna a explorar</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuscarItem(ByVal cadena As String, ByVal columna As Integer) As Integer
        Try
            If Me.Items.Count > 0 Then
                For i As Integer = 0 To Me.Items.Count - 1
                    ' An exact, case-sensitive text comparison that returns the first matching
                    ' row. An out-of-range column is reported as a search error.
                    If Me.Items(i).SubItems(columna).Text = cadena Then Return i
                Next
                Return -1
            Else
                Return -1
            End If
        Catch ex As Exception
            Throw New Exception("Error en la búsqueda de item")
        End Try

    End Function

#End Region
#Region "Funciones Privadas"
    ''' <summary>
    ''' Flags que indican el parámetro de búsqueda 
    ''' </summary>
    ''' <remarks></remarks>
    <Flags()> Public Enum FindItemFlags As Integer
        ''' <summary>
        ''' These values match LVFI_STRING, LVFI_PARTIAL and LVFI_WRAP, so they can be written
        ''' straight into LVFINDINFO.flags.
        ''' </summary>
        FullString = &H2
        StartsWith = &H8
        ContSearching = &H20
    End Enum
    Private Const LVM_FIRST As Integer = &H1000
    Private Const LVM_FINDITEM As Integer = LVM_FIRST + 13
    Private Const LVFI_PARAM As Integer = &H1
    Private Const LVFI_STRING As Integer = &H2
    Private Const LVFI_PARTIAL As Integer = &H8
    Private Const LVFI_WRAP As Integer = &H20
    Private Const LVFI_NEARESTXY As Integer = &H40
    Private Shared Function FindItem(ByVal hWnd As IntPtr, ByVal buscar As String, ByVal flags As FindItemFlags, ByVal iStart As Integer) As Integer
        Dim lvFindInfo As LVFINDINFO = New LVFINDINFO
        lvFindInfo.flags = flags
        lvFindInfo.psz = buscar
        Return SendMessageLVFIND(hWnd, LVM_FINDITEM, iStart, lvFindInfo)
    End Function
    <DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessageLVFIND(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal iStart As Integer, ByRef plvfi As LVFINDINFO) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As RECT) As Integer
    End Function
#End Region
#Region "Overrides"
    Const WS_VSCROLL As Integer = &H200000
    Const WS_HSCROLL As Integer = &H100000
    Private Const WM_USER As Integer = &H400
    Private Const WM_NOTIFY As Integer = &H4E
    Private Const OCM_BASE As Integer = WM_USER + &H1C00
    ''' <summary>
    ''' OCM_NOTIFY is the reflected notify, &amp;H204E. It is accepted alongside WM_NOTIFY when the
    ''' header is read.
    ''' </summary>
    Private Const OCM_NOTIFY As Integer = OCM_BASE + WM_NOTIFY
    Private Const LVCF_FMT As Integer = &H1
    Private Const LVCF_IMAGE As Integer = &H10
    Private Const LVCFMT_LEFT As Integer = &H0
    Private Const LVCFMT_RIGHT As Integer = 1
    Private Const LVCFMT_IMAGE As Integer = &H800
    Private Const LVCFMT_COL_HAS_IMAGES As Integer = &H8000
    Private Const LVIF_TEXT As Integer = &H1
    Private Const LVIF_PARAM As Integer = &H4
    Private Const LVIF_STATE As Integer = &H8
    ''' <summary>
    ''' The base handler runs first. If it throws, the rest of the message handling is skipped for
    ''' that message. Header notifications reach the list as WM_NOTIFY, because the header is its
    ''' child window.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim evt As NMHDR
        Dim nmh As NMHEADER
        Dim handledEvent As Boolean
        Try

            MyBase.WndProc(m)
        Catch ex As Exception
            Exit Sub
        End Try

        If m.Msg = WindowMessages.WM_HSCROLL Then
            OnScroll(m, ScrollDirection.Horizontal)
        End If
        If m.Msg = WindowMessages.WM_VSCROLL Then
            OnScroll(m, ScrollDirection.Vertical)
        End If

        If m.Msg = WindowMessages.WM_NOTIFY Then
            evt = NMHDR.GetNotificationHeader(m)
            nmh = NMHEADER.GetNotificationHeader(m)
            handledEvent = False
            Select Case evt.code
                Case HeaderNotifications.HDN_BEGINDRAG
                Case HeaderNotifications.HDN_BEGINTRACK
                    ' A result of 1 to HDN_BEGINTRACK stops the user from starting a drag-resize.
                    If Not AllowColumnResize Then
                        m.Result = New System.IntPtr(1)
                    End If
                Case HeaderNotifications.HDN_ENDDRAG
                Case HeaderNotifications.HDN_DIVIDERDBLCLICK
                    If AllowColumnResize And Not handledEvent Then
                        Me.OnColumnHeaderResized(New ColumnSizeEventArgs(nmh.iItem, nmh.iButton))
                    Else
                        m.Result = New System.IntPtr(1)
                    End If
                Case HeaderNotifications.HDN_ITEMCHANGED
                Case HeaderNotifications.HDN_ITEMCHANGING
                    ' A result of 1 to HDN_ITEMCHANGING vetoes the header change. When resizing is
                    ' allowed, the open editor is moved to follow the new column width.
                    If AllowColumnResize And Not handledEvent Then
                        Me.OnColumnHeaderResized(New ColumnSizeEventArgs(nmh.iItem, nmh.iButton))
                    Else
                        m.Result = New System.IntPtr(1)
                    End If
                Case HeaderNotifications.NM_RELEASEDCAPTURE
            End Select

        End If

    End Sub
#End Region
#Region "Métodos de obtención de posiciones"


    'Devuelve las coordenadas del subItem de un Item que se encuentre contenigo en un punto del objeto TORDATRAListView
    Private Function GetListViewSubItem(ByVal lv As TORDATRAListView, ByVal pt As Point) As ClickedSubItem
        Dim item As ListViewItem = lv.GetItemAt(pt.X, pt.Y)
        Dim colIdx As Integer = -1
        Dim subitem As ListViewItem.ListViewSubItem = Nothing
        Dim rc As RECT
        If item Is Nothing AndAlso lv.SelectedItems.Count > 0 Then
            item = lv.SelectedItems(0)
        End If
        If Not item Is Nothing Then
            If item.SubItems.Count = 1 Then
                Dim Ite As Rectangle
                Ite = GetItemRect(item.Index)
                rc = New RECT
                rc.top = Ite.Top
                rc.left = Ite.Left
                rc.bottom = Ite.Bottom
                rc.right = Ite.Right
                colIdx = 0
                subitem = item.SubItems(0)

            Else
                For i As Integer = 1 To item.SubItems.Count - 1
                    subitem = item.SubItems(i)
                    rc = New RECT
                    rc.top = i
                    rc.left = 0
                    ' LVM_FIRST + 56 is LVM_GETSUBITEMRECT. On input rc.top carries the subitem
                    ' index and rc.left = 0 asks for the bounds. Subitem 0 would return the whole
                    ' row, which is why the loop starts at 1.
                    SendMessage(lv.Handle, LVM_FIRST + 56, item.Index, rc)
                    ' A click to the left of subitem 1 lies in column 0. This relies on display
                    ' order matching index order, which Formatear keeps by turning off column
                    ' reordering.
                    If pt.X < rc.left Then
                        ' if the click isn't located within the header column then return the first subitem
                        subitem = item.SubItems(0)
                        colIdx = 0
                        Exit For
                    ElseIf pt.X >= rc.left And pt.X <= rc.right Then
                        colIdx = i
                        Exit For
                    End If
                    subitem = Nothing
                Next
            End If

        End If

        If subitem Is Nothing OrElse item Is Nothing Then colIdx = -1
        Dim cs As New ClickedSubItem
        If Not item Is Nothing Then cs.ItemIndex = item.Index Else cs.ItemIndex = -1
        cs.SubItemIndex = colIdx
        ' In this case rc holds subitem 1's rectangle, so column 0 is rebuilt just to its left.
        ' Example: subitem 1 at left 120 with column 0 width 120 gives column 0 from 0 to 120.
        ' With a single column, rc already came from GetItemRect and is left as is.
        If cs.SubItemIndex = 0 AndAlso item.SubItems.Count > 1 Then
            rc.left = rc.left - Me.Columns(0).Width
            rc.right = rc.left + Me.Columns(0).Width
        End If
        cs.SubItemRectangle = rc
        Return cs
    End Function
    Private Function GetListViewSubItemRect(ByVal lv As TORDATRAListView, ByVal itemIndex As Integer, ByVal subItemIndex As Integer) As RECT

        Dim itemRc As ListViewItem = lv.Items(itemIndex)
        Dim firstColumn As Boolean = False
        Dim r As Integer = 0
        ' Subitem 0 cannot be asked for directly, because the call returns the whole row. The
        ' rectangle of subitem 1 is fetched instead and shifted left by column 0's width.
        If subItemIndex = 0 Then
            firstColumn = True
            r = 1

        End If
        Dim rc As RECT = New RECT
        rc.top = subItemIndex + r
        rc.left = 0
        SendMessage(lv.Handle, LVM_FIRST + 56, itemRc.Index, rc)
        If firstColumn Then
            rc.left = rc.left - Me.Columns(0).Width
            rc.right = rc.left + Me.Columns(0).Width
        End If
        Return rc
    End Function
#End Region
#Region "Utilidades de Scroll"
    ''' <summary>
    ''' CreateParams is protected, so it is read through reflection. The answer comes from the
    ''' WS_VSCROLL bit of the window style.
    ''' </summary>
    Public Function HasVerticalScroll(ByVal Control As Control) As Boolean
        Dim pi As PropertyInfo = Control.GetType().GetProperty("CreateParams", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.GetProperty)
        Dim cp As CreateParams = pi.GetValue(Control, Nothing)
        Return (cp.Style And WS_VSCROLL) <> 0
    End Function

    ' Does it have a horizontal scrollbar?
    Public Function HasHorizontalScroll(ByVal Control As Control) As Boolean
        Dim pi As PropertyInfo = Control.GetType().GetProperty("CreateParams", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.GetProperty)
        Dim cp As CreateParams = pi.GetValue(Control, Nothing)
        Return (cp.Style And WS_HSCROLL) <> 0
    End Function

#End Region
End Class
