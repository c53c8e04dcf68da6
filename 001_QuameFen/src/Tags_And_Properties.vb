' Packs a text result, an error string and an array of Tag_And_Properties items into one
' protobuf-net message under tags 1 to 3.
Imports ProtoBuf
<ProtoContract()>
<Serializable()>
Class Tags_And_Properties

    ''' <summary>
    ''' Result is typed String here, while Get_All_Alarms_Response uses a Boolean Success, so the
    ''' two responses carry their outcome in different forms.
    ''' </summary>
    Private _Result As String
    <ProtoMemberAttribute(1)>
    Friend Property Result() As String
        Get
            Return _Result
        End Get
        Set(ByVal value As String)
            _Result = value
        End Set
    End Property

    Private _ErrorString As String
    <ProtoMemberAttribute(2)>
    Friend Property ErrorString() As String
        Get
            Return _ErrorString
        End Get
        Set(ByVal value As String)
            _ErrorString = value
        End Set
    End Property

    Private _TagsAndProps As Tag_And_Properties()
    <ProtoMemberAttribute(3)>
    Friend Property TagsAndProps() As Tag_And_Properties()
        Get
            Return _TagsAndProps
        End Get
        Set(ByVal value As Tag_And_Properties())
            _TagsAndProps = value
        End Set
    End Property


End Class
