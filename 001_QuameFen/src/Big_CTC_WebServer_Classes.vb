' Declares the request and notification messages that carry alarm queries and alarm-broadcast
' removals, serialized with protobuf-net through ProtoContract and ProtoMember attributes. Each
' ProtoMember number is the field's identity on the wire, so the numbers must stay fixed for a
' sender and receiver to agree. Four of the classes carry a U_EP object along with priority,
' group, type and state filters. Their UserName and EncryptedPassword wrapper properties read and
' write through that object and create it on first assignment. The two Remove classes carry only
' identifiers and a flag, with no credentials.
Imports Common
Imports QuameFen.BeldaTo
Imports ProtoBuf

#Region "Alarming Objects"

''' <summary>
''' Also marked Serializable, so the same type can be used by .NET serializers other than
''' protobuf-net.
''' </summary>
<ProtoContract, Serializable()> _
Friend Class Refresh_Alarm_Log_With_User_And_Filter

    ''' <summary>
    ''' The ProtoMember numbers, not the declaration order, decide the wire field. Renumbering or
    ''' reusing a number breaks messages already exchanged with the other side.
    ''' </summary>
    <ProtoMember(1)> Friend Property Version() As Short
    ''' <summary>
    ''' Only this member is serialized for credentials. UserName and EncryptedPassword below have no
    ''' ProtoMember, so their values travel solely inside this object.
    ''' </summary>
    <ProtoMember(2)> Friend Property UEP() As U_EP
    <ProtoMember(3)> Friend Property InstanceGUID() As String
    <ProtoMember(4)> Friend Property Groups() As String()
    <ProtoMember(5)> Friend Property MinPriority() As Integer
    <ProtoMember(6)> Friend Property MaxPriority() As Integer
    <ProtoMember(7)> Friend Property AlarmTypes() As String()
    <ProtoMember(8)> Friend Property IncludeActive() As Boolean
    <ProtoMember(9)> Friend Property IncludeActiveAcked() As Boolean
    <ProtoMember(10)> Friend Property IncludeNotActive() As Boolean
    <ProtoMember(11)> Friend Property IncludeNotActiveAcked() As Boolean
    <ProtoMember(12)> Friend Property VersionForAlarmData() As Short

    ''' <summary>
    ''' The getter returns an empty string instead of failing when no U_EP exists. The setter
    ''' creates one with an empty password on first use. For example, setting UserName to "ops" and
    ''' then EncryptedPassword to "x" on a new instance builds U_EP("ops", "") and then updates its
    ''' password, leaving both values set.
    ''' </summary>
    Friend Property UserName() As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors UserName. When UEP is Nothing, setting this creates U_EP with an empty user name,
    ''' and a later UserName assignment then fills in the existing object.
    ''' </summary>
    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property

End Class

''' <summary>
''' It has the same filter fields as the refresh message, but QueryString and HistoryMatchingIndex
''' shift them to field numbers 6 to 13. The two message types cannot be read as each other on the
''' wire.
''' </summary>
<ProtoContract, Serializable()> _
Friend Class History_Alarm_Data_With_Custom_Fields_And_User

    <ProtoMember(1)> Friend Property Version() As Short
    <ProtoMember(2)> Friend Property UEP() As U_EP
    <ProtoMember(3)> Friend Property InstanceGUID() As String
    <ProtoMember(4)> Friend Property QueryString() As String
    ''' <summary>
    ''' This is sent with every request in this contract and also appears in the string-dated
    ''' variant at field 6.
    ''' </summary>
    <ProtoMember(5)> Friend Property HistoryMatchingIndex() As Integer
    <ProtoMember(6)> Friend Property Groups() As String()
    <ProtoMember(7)> Friend Property MinPriority() As Integer
    <ProtoMember(8)> Friend Property MaxPriority() As Integer
    <ProtoMember(9)> Friend Property AlarmTypes() As String()
    <ProtoMember(10)> Friend Property IncludeActive() As Boolean
    <ProtoMember(11)> Friend Property IncludeActiveAcked() As Boolean
    <ProtoMember(12)> Friend Property IncludeNotActive() As Boolean
    <ProtoMember(13)> Friend Property IncludeNotActiveAcked() As Boolean
    <ProtoMember(14)> Friend Property HistoryVersion() As Short

    Friend Property UserName() As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property

End Class

''' <summary>
''' The history range is carried as two strings instead of Date values, so any parsing of the dates
''' is left to whoever handles the message.
''' </summary>
<ProtoContract, Serializable()> _
Friend Class History_Alarm_Data_With_Strings_And_User_And_Filter

    <ProtoMember(1)> Friend Property Version() As Short
    <ProtoMember(2)> Friend Property UEP() As U_EP
    <ProtoMember(3)> Friend Property InstanceGUID() As String
    <ProtoMember(4)> Friend Property StartDateAsString() As String
    <ProtoMember(5)> Friend Property EndDateAsString() As String
    <ProtoMember(6)> Friend Property HistoryMatchingIndex() As Integer
    <ProtoMember(7)> Friend Property Groups() As String()
    <ProtoMember(8)> Friend Property MinPriority() As Integer
    <ProtoMember(9)> Friend Property MaxPriority() As Integer
    <ProtoMember(10)> Friend Property AlarmTypes() As String()
    <ProtoMember(11)> Friend Property IncludeActive() As Boolean
    <ProtoMember(12)> Friend Property IncludeActiveAcked() As Boolean
    <ProtoMember(13)> Friend Property IncludeNotActive() As Boolean
    <ProtoMember(14)> Friend Property IncludeNotActiveAcked() As Boolean
    <ProtoMember(15)> Friend Property HistoryVersion() As Short

    Friend Property UserName() As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property

End Class

''' <summary>
''' It carries no U_EP, so this message has no per-user credential wrapper.
''' </summary>
<ProtoContract, Serializable()> _
Friend Class Remove_Alarm_Log_Broadcasts
    <ProtoMember(1)> Friend Property Version() As Short
    <ProtoMember(2)> Friend Property InstanceGUID() As String
    <ProtoMember(3)> Friend Property CallRefresh() As Boolean
End Class

''' <summary>
''' Two identifiers are sent separately here, one for the network node and one for the alarm. This
''' differs from the single InstanceGUID used in Remove_Alarm_Log_Broadcasts.
''' </summary>
<ProtoContract, Serializable()> _
Friend Class Remove_Alarm_Broadcasts
    <ProtoMember(1)> Friend Property Version() As Short

    <ProtoMember(2)> Friend Property NetworkNodeInstanceGUID() As String

    <ProtoMember(3)> Friend Property AlarmInstanceGUID() As String

End Class

''' <summary>
''' This is the only contract here with real Date fields and a NetworkNodes list. RequestType is a
''' free string whose allowed values are not checked in this class.
''' </summary>
<ProtoContract, Serializable()> _
Friend Class Get_Web_Alarm_Data
    <ProtoMember(1)> Friend Property Version() As Short
    <ProtoMember(2)> Friend Property UEP() As U_EP
    <ProtoMember(3)> Friend Property RequestType() As String
    <ProtoMember(4)> Friend Property InstanceGUID() As String
    <ProtoMember(5)> Friend Property Groups() As String()
    <ProtoMember(6)> Friend Property MinPriority() As Integer
    <ProtoMember(7)> Friend Property MaxPriority() As Integer
    <ProtoMember(8)> Friend Property AlarmTypes() As String()
    <ProtoMember(9)> Friend Property IncludeActive() As Boolean
    <ProtoMember(10)> Friend Property IncludeActiveAcked() As Boolean
    <ProtoMember(11)> Friend Property IncludeNotActive() As Boolean
    <ProtoMember(12)> Friend Property IncludeNotActiveAcked() As Boolean
    ''' <summary>
    ''' Date members rely on protobuf-net's built-in DateTime handling. An unset Date serializes as
    ''' its default value rather than being absent.
    ''' </summary>
    <ProtoMember(13)> Friend Property HistoryStartDate() As Date
    <ProtoMember(14)> Friend Property HistoryEndDate() As Date
    <ProtoMember(15)> Friend Property NetworkNodes() As String()

    Friend Property UserName() As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property

End Class

#End Region
