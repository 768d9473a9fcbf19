''' <summary>
''' Turns a cell value into display text. When a DataTransformer delegate is set, it replaces Type
''' and CustomFormat entirely. Otherwise Type picks a conversion (CDate, CDbl or CLng, or ToString)
''' before Visual Basic's Format applies CustomFormat. Any exception from a conversion, the format
''' or the transformer falls back to the value's ToString, so bad input shows raw text instead of
''' throwing.
''' </summary>
Public Class TORDATRADataFormat
    Public Enum DataType
        FechaHora
        Numerico
        Texto
    End Enum
    ''' <summary>
    ''' A new instance is Texto with an empty format.
    ''' </summary>
    Private _Type As DataType = DataType.Texto
    Private _CustomFormat As String = ""
    Public Sub New()

    End Sub
    Public Sub New(CustomFormat As String)
        Me.CustomFormat = CustomFormat
    End Sub
    Public Property Type() As DataType
        Get
            Return _Type
        End Get
        Set(ByVal value As DataType)
            _Type = value
        End Set
    End Property
    Public Property CustomFormat() As String
        Get
            Return _CustomFormat
        End Get
        Set(ByVal value As String)
            _CustomFormat = value
        End Set
    End Property
    Public Delegate Function TORDATRADataTransformerDelegate(ByVal OriginalValue As Object) As String
    Private p_dataTransformer As TORDATRADataTransformerDelegate
    Public Property DataTransformer() As TORDATRADataTransformerDelegate
        Get
            Return p_dataTransformer
        End Get
        Set(ByVal value As TORDATRADataTransformerDelegate)
            p_dataTransformer = value
        End Set
    End Property
    ''' <summary>
    ''' With Numerico and CustomFormat "0.00", the value 12 goes through CLng and comes out as
    ''' "12.00".
    ''' </summary>
    Public Function ApplyFormat(OriginalText As Object) As String
        Try
            If Not IsNothing(DataTransformer) Then
                Return ApplyTransform(OriginalText)
            Else
                Select Case Type
                    Case DataType.FechaHora
                        ' A value CDate cannot read, such as "abc", throws here and ends in the
                        ' Catch, which returns "abc".
                        Return Format(CDate(OriginalText), CustomFormat)
                    Case DataType.Numerico
                        If IsNumeric(OriginalText) Then
                            ' Double is used only when the text holds the culture's decimal
                            ' separator; with "." as separator, "3.75" goes through CDbl and "12"
                            ' through CLng.
                            If InStr(CStr(OriginalText), Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator) > 0 And Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator.Length > 0 Then
                                Return Format(CDbl(OriginalText), CustomFormat)
                            Else
                                Return Format(CLng(OriginalText), CustomFormat)
                            End If
                        Else
                            ' Non-numeric input reaches CLng and throws, so the Catch returns the
                            ' original text unchanged.
                            Return Format(CLng(OriginalText), CustomFormat)
                        End If
                    Case DataType.Texto
                        Return Format(OriginalText.ToString, CustomFormat)
                    Case Else
                        Return Format(OriginalText.ToString, CustomFormat)
                End Select
            End If
        Catch ex As Exception
            ' This is the single fallback for every branch above.
            Return OriginalText.ToString
        End Try
    End Function
    ''' <summary>
    ''' Callable on its own, but DataTransformer must be set; a missing delegate throws inside the
    ''' Try and returns the value's ToString.
    ''' </summary>
    Public Function ApplyTransform(OriginalValue As Object) As String
        Try
            Return DataTransformer(OriginalValue)
        Catch ex As Exception
            Return OriginalValue.ToString
        End Try
    End Function
End Class
