Imports ProtoBuf

''' <summary>
''' Request to store a FENREVEL_Value under the name in KeyName, serialized by protobuf-net with the
''' key at tag 1 and the payload as a nested message at tag 2.
''' </summary>
<Serializable>
<ProtoContract>
Friend Class [Set_Custom_Object_Value]

    Private _KeyName As String
    <ProtoMember(1)>
    Friend Property [KeyName] As String
        Get
            Return Me._KeyName
        End Get
        Set(ByVal value As String)
            Me._KeyName = value
        End Set
    End Property
    Private _FENREVELValue As FENREVEL_Value
    <ProtoMember(2)>
    Friend Property [FENREVELValue] As FENREVEL_Value
        Get 'Added for FENREVEL
            Return Me._FENREVELValue
        End Get
        Set(ByVal value As FENREVEL_Value) 'Added for FENREVEL
            Me._FENREVELValue = value
        End Set
    End Property
End Class
