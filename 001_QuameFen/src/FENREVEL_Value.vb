Imports System.Runtime.Serialization.Formatters.Binary
Imports ProtoBuf

''' <summary>
''' Stores one arbitrary value in exactly one typed property, chosen by DataTypeAsInt, so
''' protobuf-net can carry it. The ProtoMember numbers are the wire field ids and must stay stable.
''' The numeric codes shared by the constructor and GetValue must also stay in step.
''' </summary>
<Serializable>
<ProtoContract>
Friend Class FENREVEL_Value
    ''' <summary>
    ''' GetValue checks this first. It is set for a Nothing input, and also when every encoding
    ''' attempt in the constructor fails.
    ''' </summary>
    <ProtoMember(1)>
    Friend Property Value_IsNull As Boolean
    ''' <summary>
    ''' The codes are 1 to 12 and 25 for scalars, 13 to 24 for one-dimensional typed arrays, 100 for
    ''' a JSON-encoded Object array, 101 for BinaryFormatter bytes, and 0 for any other type encoded
    ''' as JSON.
    ''' </summary>
    <ProtoMember(2)>
    Friend Property DataTypeAsInt As Short
    ''' <summary>
    ''' Nesting depth seen in a top-level Object array: 0 means the value was not one, 1 means a
    ''' flat array, and 2 means at least one element was itself an Object array. GetValue uses this
    ''' depth to rebuild nested arrays from JSON.
    ''' </summary>
    <ProtoMember(3)>
    Friend Property AnArray As Short
    <ProtoMember(4)>
    Friend Property Value_Double As Double
    <ProtoMember(5)>
    Friend Property Value_Single As Single
    <ProtoMember(6)>
    Friend Property Value_Bool As Boolean
    <ProtoMember(7)>
    Friend Property Value_SByte As SByte
    <ProtoMember(8)>
    Friend Property Value_Byte As Byte
    <ProtoMember(9)>
    Friend Property Value_Int16 As Int16
    <ProtoMember(10)>
    Friend Property Value_UInt16 As UInt16
    <ProtoMember(11)>
    Friend Property Value_Int32 As Int32
    <ProtoMember(12)>
    Friend Property Value_UInt32 As UInt32
    <ProtoMember(13)>
    Friend Property Value_Int64 As Int64
    <ProtoMember(14)>
    Friend Property Value_UInt64 As UInt64
    <ProtoMember(15)>
    Friend Property Value_String As String
    ''' <summary>
    ''' Shared by two encodings, holding either UTF-8 JSON text or BinaryFormatter output depending
    ''' on DataTypeAsInt. It is distinct from Value_ByteArray, which holds a Byte() value directly
    ''' under code 17.
    ''' </summary>
    <ProtoMember(16)>
    Friend Property Value_Bytes As Byte()
    <ProtoMember(17)>
    Friend Property Value_DoubleArray As Double()
    <ProtoMember(18)>
    Friend Property Value_SingleArray As Single()
    <ProtoMember(19)>
    Friend Property Value_BoolArray As Boolean()
    <ProtoMember(20)>
    Friend Property Value_SByteArray As SByte()
    <ProtoMember(21)>
    Friend Property Value_ByteArray As Byte()
    <ProtoMember(22)>
    Friend Property Value_Int16Array As Int16()
    <ProtoMember(23)>
    Friend Property Value_UInt16Array As UInt16()
    <ProtoMember(24)>
    Friend Property Value_Int32Array As Int32()
    <ProtoMember(25)>
    Friend Property Value_UInt32Array As UInt32()
    <ProtoMember(26)>
    Friend Property Value_Int64Array As Int64()
    <ProtoMember(27)>
    Friend Property Value_UInt64Array As UInt64()
    <ProtoMember(28)>
    Friend Property Value_StringArray As String()
    <ProtoMember(29)>
    Friend Property Value_Date As Date

    ''' <summary>
    ''' Parameterless constructor for deserializers. With every field at its default, GetValue takes
    ''' the code 0 path and returns Nothing, because decoding the empty Value_Bytes fails inside its
    ''' Try.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Routes the value to one storage slot. Scalars are matched by TypeCode, and typed arrays by
    ''' their exact type name. Object arrays are scanned and sent to JSON or binary. Any other type
    ''' goes to JSON, with BinaryFormatter as the fallback. The assignments from Object rely on
    ''' Visual Basic late-bound conversion.
    ''' </summary>
    Public Sub New(value As Object)
        If value Is Nothing Then
            Value_IsNull = True
            Exit Sub
        End If

        ' These flags decide the encoding once the Select ends: JsonSerialized ends at the JSON
        ' step, and Serialized ends at the binary step.
        Dim Serialized As Boolean = False
        Dim JsonSerialized As Boolean = False
        Try
            Select Case Type.GetTypeCode(value.GetType)
                Case TypeCode.Double
                    DataTypeAsInt = 1
                    Value_Double = value
                Case TypeCode.Single
                    DataTypeAsInt = 2
                    Value_Single = value
                Case TypeCode.Boolean
                    DataTypeAsInt = 3
                    Value_Bool = value
                Case TypeCode.SByte
                    DataTypeAsInt = 4
                    Value_SByte = value
                Case TypeCode.Byte
                    DataTypeAsInt = 5
                    Value_Byte = value
                Case TypeCode.Int16
                    DataTypeAsInt = 6
                    Value_Int16 = value
                Case TypeCode.UInt16
                    DataTypeAsInt = 7
                    Value_UInt16 = value
                Case TypeCode.Int32
                    DataTypeAsInt = 8
                    Value_Int32 = value
                Case TypeCode.UInt32
                    DataTypeAsInt = 9
                    Value_UInt32 = value
                Case TypeCode.Int64
                    DataTypeAsInt = 10
                    Value_Int64 = value
                Case TypeCode.UInt64
                    DataTypeAsInt = 11
                    Value_UInt64 = value
                Case TypeCode.String
                    DataTypeAsInt = 12
                    Value_String = value
                Case TypeCode.DateTime
                    DataTypeAsInt = 25
                    Value_Date = value
                ' Type names are compared as strings, so only one-dimensional arrays of these
                ' exact element types match. For example, "System.Double[,]" or a List falls
                ' through to the JSON path.
                Case Else 'Array,HashTable, LIST et cetera
                    Select Case value.GetType.ToString
                        Case "System.Double[]"
                            DataTypeAsInt = 13
                            Value_DoubleArray = value
                            Exit Sub
                        Case "System.Single[]"
                            DataTypeAsInt = 14
                            Value_SingleArray = value
                            Exit Sub
                        Case "System.Boolean[]"
                            DataTypeAsInt = 15
                            Value_BoolArray = value
                            Exit Sub
                        Case "System.SByte[]"
                            DataTypeAsInt = 16
                            Value_SByteArray = value
                            Exit Sub
                        Case "System.Byte[]"
                            DataTypeAsInt = 17
                            Value_ByteArray = value
                            Exit Sub
                        Case "System.Int16[]"
                            DataTypeAsInt = 18
                            Value_Int16Array = value
                            Exit Sub
                        Case "System.UInt16[]"
                            DataTypeAsInt = 19
                            Value_UInt16Array = value
                            Exit Sub
                        Case "System.Int32[]"
                            DataTypeAsInt = 20
                            Value_Int32Array = value
                            Exit Sub
                        Case "System.UInt32[]"
                            DataTypeAsInt = 21
                            Value_UInt32Array = value
                            Exit Sub
                        Case "System.Int64[]"
                            DataTypeAsInt = 22
                            Value_Int64Array = value
                            Exit Sub
                        Case "System.UInt64[]"
                            DataTypeAsInt = 23
                            Value_UInt64Array = value
                            Exit Sub
                        Case "System.String[]"
                            DataTypeAsInt = 24
                            Value_StringArray = value
                            ' Value_StringArray refers to the caller's own array, so each null
                            ' entry becomes "" in the caller's array as well.
                            For i As Integer = 0 To Value_StringArray.Length - 1 'Filter out any NULLS! 
                                If Value_StringArray(i) Is Nothing Then Value_StringArray(i) = ""
                            Next
                            Exit Sub
                        ' Chooses between JSON and binary. Nested Object arrays up to two levels
                        ' deep go to JSON, while any other kind of array inside forces the binary
                        ' path.
                        Case "System.Object[]" 'Odd mix of datatypes 
                            AnArray = 1
                            DataTypeAsInt = 100 'So we set it to a favourite data type 
                            For Each InArray In CType(value, Object()) 'Scan first level items in array.
                                ' An element that is an array but not an Object array, for example
                                ' an Integer(), sends the whole value to the binary path.
                                If IsArray(InArray) Then 'Got to serialize to keep track of all datatypes. 
                                    If InArray.GetType.ToString = "System.Object[]" Then
                                        ' This is recorded so GetValue knows to turn nested JSON
                                        ' arrays back into Object arrays. For example, {1, "a",
                                        ' New Object() {2, "b"}} gets AnArray 2 and is encoded as
                                        ' JSON.
                                        AnArray = 2
                                        For Each InArray2 In CType(InArray, Object()) 'Scan second level items in array.
                                            ' Any array found at the second level sets Serialized,
                                            ' and the whole value then goes to BinaryFormatter.
                                            If IsArray(InArray2) Then
                                                Serialized = True
                                                Exit For 'Third dimension arrays (or more) are not supported
                                            End If
                                        Next
                                    Else
                                        Serialized = True
                                    End If
                                    If Serialized = True Then
                                        ' Exit Try skips the JSON step and goes straight to the
                                        ' binary block below.
                                        Exit Try
                                    End If
                                End If
                            Next
                            If Serialized = True Then Exit Try 'Let's end it!
                            JsonSerialized = True 'Mixed array is serialized primitive datatypes only so must be able to serialize with Json
                        Case Else
                            ' Serialized is still False here, so every type not handled above,
                            ' such as Decimal, Char or a collection, is encoded as JSON with
                            ' DataTypeAsInt left at 0.
                            If Not Serialized Then JsonSerialized = True
                    End Select
            End Select

            If JsonSerialized Then
                ' DataTypeAsInt stays at 100 for a mixed array or 0 otherwise. GetValue relies on
                ' this to reach its JSON branch.
                Value_Bytes = Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(value))
                Exit Sub
            End If

        Catch
            ' Any failed conversion above, or a JSON serialization error, ends up on the binary
            ' path instead.
            Serialized = True
        End Try

        If Serialized Then
            Try
                Dim BinaryFormatter As New BinaryFormatter
                Dim MemoryStream As New IO.MemoryStream
                ' BinaryFormatter writes the whole object graph to the stream. The code is set
                ' only after Serialize returns, so a throw leaves the earlier code in place and
                ' the Catch marks the value as null.
                BinaryFormatter.Serialize(MemoryStream, value)
                Value_Bytes = MemoryStream.ToArray
                DataTypeAsInt = 101
            Catch
                Value_IsNull = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reverses the constructor by returning the field that matches DataTypeAsInt. Code 101 is
    ''' deserialized through a restricting binder, and codes 0 and 100 are rebuilt from JSON.
    ''' Decoding failures in those last two branches return Nothing rather than throwing.
    ''' </summary>
    Friend Function GetValue() As Object
        'Parse
        If Value_IsNull Then Return Nothing
        Select Case DataTypeAsInt
            Case 1
                Return Value_Double
            Case 2
                Return Value_Single
            Case 3
                Return Value_Bool
            Case 4
                Return Value_SByte
            Case 5
                Return Value_Byte
            Case 6
                Return Value_Int16
            Case 7
                Return Value_UInt16
            Case 8
                Return Value_Int32
            Case 9
                Return Value_UInt32
            Case 10
                Return Value_Int64
            Case 11
                Return Value_UInt64
            Case 12
                Return Value_String
            Case 13
                Return Value_DoubleArray
            Case 14
                Return Value_SingleArray
            Case 15
                Return Value_BoolArray
            Case 16
                Return Value_SByteArray
            Case 17
                Return Value_ByteArray
            Case 18
                Return Value_Int16Array
            Case 19
                Return Value_UInt16Array
            Case 20
                Return Value_Int32Array
            Case 21
                Return Value_UInt32Array
            Case 22
                Return Value_Int64Array
            Case 23
                Return Value_UInt64Array
            Case 24
                Return Value_StringArray
            Case 25
                Return Value_Date
            Case 101 'Serialized non primitive value.
                Try
                    Dim BinaryFormatter As New BinaryFormatter
                    ' The binder rejects any type in the stream whose innermost element type is
                    ' not allowed, so non-primitive graphs come back as Nothing through the Catch.
                    BinaryFormatter.Binder = New PrimitiveOnlyBinder
                    Dim MemoryStream As New IO.MemoryStream(Value_Bytes)
                    MemoryStream.Position = 0
                    Return BinaryFormatter.Deserialize(MemoryStream)
                Catch
                    Return Nothing
                End Try
            Case Else 'Mixed array as json probably 
                ' AnArray above 0 means the constructor saw a top-level Object array, so the JSON
                ' text is a JSON array and parses to a JArray.
                If AnArray > 0 Then
                    Dim JSONArray = CType(Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(System.Text.Encoding.UTF8.GetString(Value_Bytes)), Newtonsoft.Json.Linq.JArray)
                    If AnArray > 1 Then
                        ' For nested content, the top level is converted to Object() first.
                        ' Entries that are still JArray are then converted one by one, so that,
                        ' for example, [1,"a",[2,"b"]] becomes an Object array whose third entry
                        ' is itself an Object array.
                        Dim PreArray() As Object = CType(JSONArray, Newtonsoft.Json.Linq.JToken).ToObject(GetType(Object()))
                        ' PostArray has the same length as PreArray. A Nothing entry is skipped
                        ' and stays Nothing.
                        Dim PostArray(PreArray.Length - 1) As Object
                        For i = 0 To PreArray.Length - 1
                            Try
                                If PreArray(i) IsNot Nothing Then
                                    PreArray(i).GetType.ToString()
                                    If PreArray(i).GetType.ToString() = "Newtonsoft.Json.Linq.JArray" Then
                                        ' With AnArray above 2, a nested JArray is unpacked one
                                        ' level further, converting each JArray entry inside it to
                                        ' Object().
                                        If AnArray > 2 Then
                                            Dim PreArray2() As Object = PreArray(i).ToObject(GetType(Object()))
                                            Dim PostArray2(PreArray2.Length - 1) As Object
                                            For j = 0 To PreArray2.Length - 1
                                                Try
                                                    If PreArray2(j) IsNot Nothing Then
                                                        PreArray2(i).GetType.ToString()
                                                        If PreArray2(j).GetType.ToString() = "Newtonsoft.Json.Linq.JArray" Then
                                                            Dim JsonToArray2 = CType(PreArray2(j), Newtonsoft.Json.Linq.JArray)
                                                            PostArray2(j) = CType(JsonToArray2, Newtonsoft.Json.Linq.JToken).ToObject(GetType(Object()))
                                                        Else
                                                            PostArray2(j) = PreArray2(j)
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                    PostArray2(j) = PreArray(j)
                                                End Try
                                            Next
                                            PostArray(i) = PostArray2
                                        Else
                                            ' At two levels, the nested JArray is converted
                                            ' directly into an Object array.
                                            Dim JsonToArray = CType(PreArray(i), Newtonsoft.Json.Linq.JArray)
                                            PostArray(i) = CType(JsonToArray, Newtonsoft.Json.Linq.JToken).ToObject(GetType(Object()))
                                        End If
                                    Else
                                        PostArray(i) = PreArray(i)
                                    End If
                                End If
                            Catch ex As Exception
                                ' If converting an entry throws, the raw element from PreArray is
                                ' kept instead.
                                PostArray(i) = PreArray(i)
                            End Try
                        Next
                        Return PostArray
                    End If
                    ' A flat array (AnArray 1) needs only the top-level conversion to Object().
                    Return CType(JSONArray, Newtonsoft.Json.Linq.JToken).ToObject(GetType(Object()))
                Else
                    Try
                        ' A value that was not an Object array comes back as whatever Newtonsoft
                        ' produces for Object, which for a JSON object or array is a JToken rather
                        ' than the original type.
                        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(System.Text.Encoding.UTF8.GetString(Value_Bytes))
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End If
        End Select
    End Function

    ''' <summary>
    ''' BinaryFormatter asks this binder for each type named in the stream. It strips array ranks,
    ''' for example Int32()() down to Int32, and allows only primitives, String, Date, Decimal and
    ''' Object. Any other type, or a name that does not resolve, makes Deserialize throw.
    ''' </summary>
    Private Class PrimitiveOnlyBinder
        Inherits System.Runtime.Serialization.SerializationBinder
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            ' Passing False makes Type.GetType return Nothing instead of throwing when the name
            ' cannot be resolved. A Nothing result then falls through to the exception below.
            Dim T As Type = Type.GetType(typeName & ", " & assemblyName, False)
            Dim E As Type = T
            While E IsNot Nothing AndAlso E.IsArray
                E = E.GetElementType
            End While
            If E IsNot Nothing AndAlso (E.IsPrimitive OrElse E Is GetType(String) OrElse E Is GetType(Date) OrElse E Is GetType(Decimal) OrElse E Is GetType(Object)) Then Return T
            Throw New System.Runtime.Serialization.SerializationException("Type not allowed: " & typeName)
        End Function
    End Class
End Class
