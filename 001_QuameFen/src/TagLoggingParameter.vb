''' <summary>
''' Stores one pairing of a field name with a tag parameter, plus a data type string, a string
''' length and an insert-only flag. Three constructors fill different subsets of these, and two of
''' them set TagParameterName from the first element of the TagParameter array, so the two stay in
''' step only when built that way.
''' </summary>
Public Class TagLoggingParameter

    Private _FieldName As String

    Public Property FieldName() As String
        Get
            Return _FieldName
        End Get
        Set(ByVal Value As String)
            _FieldName = Value
        End Set
    End Property

    Private _DataTypeString As String

    Public Property DataTypeString() As String
        Get
            Return _DataTypeString
        End Get
        Set(ByVal Value As String)
            _DataTypeString = Value
        End Set
    End Property

    Private _InsertOnly As Boolean

    Public Property InsertOnly() As Boolean
        Get
            Return _InsertOnly
        End Get
        Set(ByVal Value As Boolean)
            _InsertOnly = Value
        End Set
    End Property

    Private _StringLen As Integer

    Public Property StringLen() As Integer
        Get
            Return _StringLen
        End Get
        Set(ByVal Value As Integer)
            _StringLen = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object, but the constructors that take it index it as an array whose element 0
    ''' becomes TagParameterName.
    ''' </summary>
    Private _TagParameter As Object

    Public Property TagParameter() As Object
        Get
            Return _TagParameter
        End Get
        Set(ByVal Value As Object)
            _TagParameter = Value
        End Set
    End Property

    Private _TagParameterName As String

    Public Property TagParameterName() As String
        Get
            Return _TagParameterName
        End Get
        Set(ByVal Value As String)
            _TagParameterName = Value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every property at its default: Nothing for strings and the tag parameter, 0 and
    ''' False.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(
                  ByVal NewFieldName As String,
                  ByVal NewDataTypeString As _
                  String, ByVal NewInsertOnly As _
                  Boolean, ByVal NewStrngLen As _
                  Integer, ByVal NewTagParameter _
                  As Object)
        FieldName = NewFieldName
        DataTypeString = NewDataTypeString
        InsertOnly = NewInsertOnly
        StringLen = NewStrngLen
        TagParameter = NewTagParameter
        ' The cast throws if the value is not a String array, and a Nothing value fails on Length;
        ' an empty array yields an empty name, while {"Level","x"} yields "Level".
        If CType(NewTagParameter, String()).Length > 0 Then
            TagParameterName = NewTagParameter(0)
        Else
            TagParameterName = ""
        End If
    End Sub

    Public Sub New(
                  ByVal NewFieldName As String,
                  ByVal NewTagParameterName As String)
        FieldName = NewFieldName
        ' DataTypeString and TagParameter stay Nothing, StringLen 0 and InsertOnly False here.
        TagParameterName = NewTagParameterName
    End Sub

    Public Sub New(
                  ByVal NewFieldName As String,
                  ByVal NewDataTypeString As _
                  String, ByVal NewStrngLen As _
                  Integer, ByVal NewTagParameter _
                  As Object)
        FieldName = NewFieldName
        DataTypeString = NewDataTypeString
        StringLen = NewStrngLen
        TagParameter = NewTagParameter
        ' Unlike the five-argument constructor, there is no length check, so an empty array throws
        ' here; InsertOnly stays False.
        TagParameterName = NewTagParameter(0)
    End Sub

End Class
