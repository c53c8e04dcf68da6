Imports ProtoBuf

''' <summary>
''' Result record for a plain string read, with Success and ErrorString at tags 1 and 2 as in
''' Result_And_ErrorString, plus the text value at tag 3.
''' </summary>
<Serializable>
<ProtoContract>
Friend Class [Result_Value_String]

    Private _Success As Boolean
    <ProtoMember(1)>
    Friend Property [Success] As Boolean
        Get
            Return Me._Success
        End Get
        Set(ByVal value As Boolean)
            Me._Success = value
        End Set
    End Property
    Private _ErrorString As String
    <ProtoMember(2)>
    Friend Property ErrorString As String
        Get
            Return Me._ErrorString
        End Get
        Set(ByVal value As String)
            Me._ErrorString = value
        End Set
    End Property
    Private _Value As String
    ''' <summary>
    ''' A Nothing Value is omitted when serialized and reads back as Nothing, not as an empty
    ''' string, so callers should check for both.
    ''' </summary>
    <ProtoMember(3)>
    Friend Property [Value] As String
        Get
            Return Me._Value
        End Get
        Set(ByVal value As String)
            Me._Value = value
        End Set
    End Property

End Class
