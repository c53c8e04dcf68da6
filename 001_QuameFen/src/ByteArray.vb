' Wraps one byte array as protobuf field 1 so it can be an array element.
Imports ProtoBuf
<Serializable()>
<ProtoContract>
Friend Class ByteArray

    <ProtoMember(1)>
    Friend Property DataAsBytes As Byte()

    ''' <summary>
    ''' A parameterless constructor lets the serializer create instances when reading.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal TheByteArray() As Byte)
        DataAsBytes = TheByteArray
    End Sub

End Class
