''' <summary>
''' Describes one recipe field by name, type string, string length and tag parameter. The
''' four-argument constructor takes TagParameterName from element zero when the tag parameter is an
''' array, and otherwise converts it to a string. The two-argument constructor sets only the two
''' names.
''' </summary>
Public Class RecipeTagParameters
    Public Property FieldName As String
    Public Property DataTypeString As String
    Public Property StringLen As Integer
    Public Property TagParameter As Object
    Public Property TagParameterName As String

    Public Sub New()
    End Sub

    Public Sub New(NewFieldName As String, NewDataTypeString As String, NewStrngLen As Integer, NewTagParameter As Object)
        FieldName = NewFieldName
        DataTypeString = NewDataTypeString
        StringLen = NewStrngLen
        TagParameter = NewTagParameter
        If IsArray(NewTagParameter) Then
            TagParameterName = NewTagParameter(0)
        Else
            TagParameterName = CType(NewTagParameter, String)
        End If
    End Sub

    Public Sub New(NewFieldName As String, NewTagParameterName As String)
        FieldName = NewFieldName
        TagParameterName = NewTagParameterName
    End Sub
End Class
