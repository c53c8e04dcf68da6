' Reports a result as a protobuf-net contract made of a success flag, an error string, a list of
' header column names and an array of Alarm_Data_Raw records.
Imports ProtoBuf
<System.Serializable()>
<ProtoContract()>
Class Get_All_Alarms_Response

    Private _Success As Boolean
    <ProtoMemberAttribute(1)>
    Friend Property Success() As Boolean
        Get
            Return _Success
        End Get
        Set(ByVal value As Boolean)
            _Success = value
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

    ''' <summary>
    ''' Nothing ties the count or order of HeaderColumns to the properties of Alarm_Data_Raw. An
    ''' empty array comes back as Nothing after a protobuf round trip.
    ''' </summary>
    Private _HeaderColumns As String()
    <ProtoMemberAttribute(3)>
    Friend Property HeaderColumns() As String()
        Get
            Return _HeaderColumns
        End Get
        Set(ByVal value As String())
            _HeaderColumns = value
        End Set
    End Property

    Private _Alarms As Alarm_Data_Raw()
    <ProtoMemberAttribute(4)>
    Friend Property Alarms() As Alarm_Data_Raw()
        Get
            Return _Alarms
        End Get
        Set(ByVal value As Alarm_Data_Raw())
            _Alarms = value
        End Set
    End Property

End Class
