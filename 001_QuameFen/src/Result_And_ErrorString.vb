Imports ProtoBuf

''' <summary>
''' Minimal result record with a success flag and an error text under protobuf-net tags 1 and 2, the
''' same numbering the other result types in this program start with.
''' </summary>
<Serializable>
<ProtoContract>
Friend Class [Result_And_ErrorString]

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
End Class
