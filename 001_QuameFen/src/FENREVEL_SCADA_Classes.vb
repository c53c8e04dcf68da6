' Defines the message classes that carry remote SCADA hosting data, trend parameter lookups, alarm
' updates and system errors between parts of the program. Each class has both the Serializable and
' ProtoContract attributes. Protobuf-net encodes only the properties tagged with ProtoMember, and
' the tag number is what identifies each value on the wire. Eleven of the fifteen classes put a
' Version number at tag 1. Several classes nest GUID_And_Bytes or GUID_And_Bytes_Force_Old arrays
' to carry many keyed byte payloads in one message. The only logic is in the UserName and
' EncryptedPassword wrappers, which create the nested U_EP credential object on first use.
Imports System.ServiceModel
Imports ProtoBuf

''' <summary>
''' Serializable makes runtime serializers work on the private fields, while protobuf-net works on
''' the ProtoMember tags. Renaming a private field affects only the first path, and renumbering a
''' tag affects only the second.
''' </summary>
<Serializable()> <ProtoContract()>
Friend Class Update_Web_Alarm_Data
    Private _Version As Short
    ''' <summary>
    ''' Holds the credentials sent with an alarm update. The UserName and EncryptedPassword
    ''' properties further down read and write this object's members, so the credentials are encoded
    ''' only through tag 2.
    ''' </summary>
    Private _UEP As U_EP
    Private _NetworkNode As String
    Private _RequestType As String
    Private _AlarmID As String
    Private _Comment As String

    ''' <summary>
    ''' Tag numbers in this class run from 1 to 6 and must stay fixed. A peer that reads tag 5 as
    ''' AlarmID would get the Comment text if the tags were swapped.
    ''' </summary>
    <ProtoMember(1)>
    Friend Property Version As Short
        Set(value As Short)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property UEP As U_EP
        Set(value As U_EP)
            _UEP = value
        End Set
        Get
            Return _UEP
        End Get
    End Property
    <ProtoMember(3)>
    Friend Property NetworkNode As String
        Set(value As String)
            _NetworkNode = value
        End Set
        Get
            Return _NetworkNode
        End Get
    End Property
    <ProtoMember(4)>
    Friend Property RequestType As String
        Set(value As String)
            _RequestType = value
        End Set
        Get
            Return _RequestType
        End Get
    End Property
    <ProtoMember(5)>
    Friend Property AlarmID As String
        Set(value As String)
            _AlarmID = value
        End Set
        Get
            Return _AlarmID
        End Get
    End Property
    <ProtoMember(6)>
    Friend Property Comment As String
        Set(value As String)
            _Comment = value
        End Set
        Get
            Return _Comment
        End Get
    End Property

    ''' <summary>
    ''' Has no ProtoMember, so it adds nothing to the wire format and only forwards to UEP. If UEP
    ''' is Nothing, setting a name creates a U_EP with that name and an empty password. Otherwise
    ''' only the name on the existing object changes. Reading it when UEP is Nothing gives an empty
    ''' string rather than failing.
    ''' </summary>
    Friend Property UserName() As String
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
    End Property
    ''' <summary>
    ''' Works like UserName with the roles swapped. For example, on a fresh instance, setting
    ''' UserName to "op1" creates U_EP("op1", ""). Setting EncryptedPassword afterwards finds that
    ''' object and fills in its password, so both values end up in one U_EP whichever is set first.
    ''' </summary>
    Friend Property EncryptedPassword() As String
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
    End Property

End Class

''' <summary>
''' A two-field request: a Version and an InstanceGUID held as a String, not a System.Guid. Any text
''' is accepted, and it is not checked here.
''' </summary>
<Serializable()> <ProtoContract()>
Friend Class Request_GetRemoteSCADAHostingData
    Private _Version As Short
    Private _InstanceGUID As String

    <ProtoMember(1)>
    Friend Property Version As Short
        Set(value As Short)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property InstanceGUID As String
        Set(value As String)
            _InstanceGUID = value
        End Set
        Get
            Return _InstanceGUID
        End Get
    End Property
End Class

''' <summary>
''' A general wrapper that pairs a Version with one string, so a single text value can travel as its
''' own protobuf message.
''' </summary>
<Serializable()> <ProtoContract()>
Friend Class Version_String
    Private _Version As Short
    Private _TheString As String

    <ProtoMember(1)>
    Friend Property Version As Short
        Set(value As Short)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property TheString As String
        Set(value As String)
            _TheString = value
        End Set
        Get
            Return _TheString
        End Get
    End Property

End Class


''' <summary>
''' Pairs a GUID string with one Boolean flag. BoolVal is False until it is set.
''' </summary>
<Serializable()> <ProtoContract()>
Friend Class Version_GUID_Bool
    Private _Version As Short
    Private _GUID As String
    Private _BoolVal As Boolean


    <ProtoMember(1)>
    Friend Property Version As Short
        Set(value As Short)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property
    ''' <summary>
    ''' The brackets make GUID an escaped identifier. The property is still named GUID in code and
    ''' is encoded at tag 2.
    ''' </summary>
    <ProtoMember(2)>
    Friend Property [GUID] As String
        Set(value As String)
            Me._GUID = value
        End Set
        Get
            Return Me._GUID
        End Get
    End Property
    <ProtoMember(3)>
    Friend Property BoolVal As Boolean
        Set(value As Boolean)
            _BoolVal = value
        End Set
        Get
            Return _BoolVal
        End Get
    End Property

End Class

''' <summary>
''' Holds TagName at tag 2 and ReferenceGroup at tag 3. Get_Trend_Parameters puts the same two
''' values at tags 4 and 5, so a payload from one class cannot be read as the other.
''' </summary>
<Serializable()> <ProtoContract()>
Friend Class Get_Trend_Point_Parameter_Names
    Private _Version As Short
    Private _TagName As String 'Either a Tag name or an Opcname
    Private _ReferenceGroup As String 'Only used for the Opc name

    <ProtoMember(1)>
    Friend Property Version As Short
        Set(value As Short)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property TagName As String
        Set(value As String)
            _TagName = value
        End Set
        Get
            Return _TagName
        End Get
    End Property
    <ProtoMember(3)>
    Friend Property ReferenceGroup As String
        Set(value As String)
            _ReferenceGroup = value
        End Set
        Get
            Return _ReferenceGroup
        End Get
    End Property

End Class

<Serializable()> <ProtoContract()>
Friend Class Get_Trend_Parameters
    Private _Version As Short
    Private _UEP As U_EP
    Private _Parameter As String 'Tag or OPC name
    Private _TagName As String 'Either a Tag name or an Opcname
    Private _ReferenceGroup As String 'Only used for the Opc name

    ''' <summary>
    ''' In this class, tag 2 is the credential object and tag 3 is Parameter. A reader that expects
    ''' Get_Trend_Point_Parameter_Names would read tag 3 as ReferenceGroup and miss the TagName
    ''' field entirely.
    ''' </summary>
    <ProtoMember(1)>
    Friend Property Version As Short
        Set(value As Short)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property

    <ProtoMember(2)>
    Friend Property UEP As U_EP
        Set(value As U_EP)
            _UEP = value
        End Set
        Get
            Return _UEP
        End Get
    End Property

    <ProtoMember(3)>
    Friend Property Parameter As String
        Set(value As String)
            _Parameter = value
        End Set
        Get
            Return _Parameter
        End Get
    End Property

    <ProtoMember(4)>
    Friend Property TagName As String
        Set(value As String)
            _TagName = value
        End Set
        Get
            Return _TagName
        End Get
    End Property
    <ProtoMember(5)>
    Friend Property ReferenceGroup As String
        Set(value As String)
            _ReferenceGroup = value
        End Set
        Get
            Return _ReferenceGroup
        End Get
    End Property

    ''' <summary>
    ''' Works the same way as the wrappers in Update_Web_Alarm_Data. The first write creates the
    ''' U_EP when it is Nothing, later writes change the existing object, and reads return an empty
    ''' string when no U_EP exists.
    ''' </summary>
    Friend Property UserName() As String
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
    End Property
    ''' <summary>
    ''' Setting this on a fresh instance creates U_EP("", value). Only a later UserName write fills
    ''' in the name.
    ''' </summary>
    Friend Property EncryptedPassword() As String
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
    End Property

End Class

''' <summary>
''' Has no Version field, so Result takes tag 1. The four alarm bands are encoded as triples of
''' enabled flag, limit and out-of-range value, at tags 7 to 9, 10 to 12, 13 to 15 and 16 to 18,
''' running from HighHigh down to LowLow.
''' </summary>
<Serializable(), ProtoContract()>
Friend Class Trend_Parameters
    Private _Result As String 'Success, Partial Success, Failure
    Private _ErrorString As String 'Error description if the result was not Success
    Private _Desc As String
    Private _Units As String
    ''' <summary>
    ''' HighRange and LowRange are plain Doubles. Nothing here checks that the high value is at
    ''' least the low value, or that the limits fall between them.
    ''' </summary>
    Private _HighRange As Double
    Private _LowRange As Double

    ''' <summary>
    ''' A band's limit and out-of-range values are stored even when its enabled flag is False. Each
    ''' Boolean defaults to False, so a band is off unless the sender sets its flag.
    ''' </summary>
    Private _HighHighEnabled As Boolean
    Private _HighHighLimit As Double
    Private _HighHighOutOfRange As Double

    Private _HighEnabled As Boolean
    Private _HighLimit As Double
    Private _HighOutOfRange As Double

    Private _LowEnabled As Boolean
    Private _LowLimit As Double
    Private _LowOutOfRange As Double

    Private _LowLowEnabled As Boolean
    Private _LowLowLimit As Double
    Private _LowLowOutOfRange As Double

    <ProtoMember(1)>
    Friend Property Result() As String
        Set(value As String)
            _Result = value
        End Set
        Get
            Return _Result
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property ErrorString() As String
        Set(value As String)
            _ErrorString = value
        End Set
        Get
            Return _ErrorString
        End Get
    End Property
    <ProtoMember(3)>
    Friend Property Desc() As String
        Set(value As String)
            _Desc = value
        End Set
        Get
            Return _Desc
        End Get
    End Property

    <ProtoMember(4)>
    Friend Property Units() As String
        Set(value As String)
            _Units = value
        End Set
        Get
            Return _Units
        End Get
    End Property

    <ProtoMember(5)>
    Friend Property HighRange() As Double
        Set(value As Double)
            _HighRange = value
        End Set
        Get
            Return _HighRange
        End Get
    End Property

    <ProtoMember(6)>
    Friend Property LowRange() As Double
        Set(value As Double)
            _LowRange = value
        End Set
        Get
            Return _LowRange
        End Get
    End Property

    <ProtoMember(7)>
    Friend Property HighHighEnabled() As Boolean
        Set(value As Boolean)
            _HighHighEnabled = value
        End Set
        Get
            Return _HighHighEnabled
        End Get
    End Property
    <ProtoMember(8)>
    Friend Property HighHighLimit() As Double
        Set(value As Double)
            _HighHighLimit = value
        End Set
        Get
            Return _HighHighLimit
        End Get
    End Property
    <ProtoMember(9)>
    Friend Property HighHighOutOfRange() As Double
        Set(value As Double)
            _HighHighOutOfRange = value
        End Set
        Get
            Return _HighHighOutOfRange
        End Get
    End Property

    <ProtoMember(10)>
    Friend Property HighEnabled() As Boolean
        Set(value As Boolean)
            _HighEnabled = value
        End Set
        Get
            Return _HighEnabled
        End Get
    End Property
    <ProtoMember(11)>
    Friend Property HighLimit() As Double
        Set(value As Double)
            _HighLimit = value
        End Set
        Get
            Return _HighLimit
        End Get
    End Property
    <ProtoMember(12)>
    Friend Property HighOutOfRange() As Double
        Set(value As Double)
            _HighOutOfRange = value
        End Set
        Get
            Return _HighOutOfRange
        End Get
    End Property

    <ProtoMember(13)>
    Friend Property LowEnabled() As Boolean
        Set(value As Boolean)
            _LowEnabled = value
        End Set
        Get
            Return _LowEnabled
        End Get
    End Property
    <ProtoMember(14)>
    Friend Property LowLimit() As Double
        Set(value As Double)
            _LowLimit = value
        End Set
        Get
            Return _LowLimit
        End Get
    End Property
    <ProtoMember(15)>
    Friend Property LowOutOfRange() As Double
        Set(value As Double)
            _LowOutOfRange = value
        End Set
        Get
            Return _LowOutOfRange
        End Get
    End Property

    <ProtoMember(16)>
    Friend Property LowLowEnabled() As Boolean
        Set(value As Boolean)
            _LowLowEnabled = value
        End Set
        Get
            Return _LowLowEnabled
        End Get
    End Property
    <ProtoMember(17)>
    Friend Property LowLowLimit() As Double
        Set(value As Double)
            _LowLowLimit = value
        End Set
        Get
            Return _LowLowLimit
        End Get
    End Property
    <ProtoMember(18)>
    Friend Property LowLowOutOfRange() As Double
        Set(value As Double)
            _LowLowOutOfRange = value
        End Set
        Get
            Return _LowLowOutOfRange
        End Get
    End Property

End Class


''' <summary>
''' Returns a Version, an Integer whose bits are stored as-is, and an array of
''' GUID_And_Bytes_Force_Old records.
''' </summary>
<Serializable(), ProtoContract()>
Friend Class Response_GetRemoteSCADAHostingData
    Private _Version As Short
    Private _IntegerOfBits As Integer
    ''' <summary>
    ''' An array stays Nothing until it is assigned. When protobuf-net writes an empty array, it
    ''' writes no elements, so a receiver may get Nothing rather than a zero-length array. Check for
    ''' Nothing before looping.
    ''' </summary>
    Private _GUIDBytesForceOld() As GUID_And_Bytes_Force_Old

    <ProtoMember(1)>
    Friend Property Version() As Short
        Set(value As Short)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property IntegerOfBits() As Integer
        Set(value As Integer)
            _IntegerOfBits = value
        End Set
        Get
            Return _IntegerOfBits
        End Get
    End Property
    <ProtoMember(3)>
    Friend Property GUIDBytesForceOld() As GUID_And_Bytes_Force_Old()
        Set(value As GUID_And_Bytes_Force_Old())
            _GUIDBytesForceOld = value
        End Set
        Get
            Return _GUIDBytesForceOld
        End Get
    End Property
End Class

''' <summary>
''' Matches GUID_And_Bytes at tags 1 and 2 and adds ForceOld at tag 3. A GUID_And_Bytes payload read
''' into this class gives ForceOld as False. Reading this class as GUID_And_Bytes skips tag 3, which
''' protobuf-net ignores as an unknown field.
''' </summary>
<Serializable(), ProtoContract()>
Friend Class GUID_And_Bytes_Force_Old
    Private _GUID As String
    ''' <summary>
    ''' The byte array is stored by reference. A caller that changes the array after assigning it
    ''' also changes what this object later encodes.
    ''' </summary>
    Private _DataAsBytes() As Byte
    Private _ForceOld As Boolean
    <ProtoMember(1)>
    Friend Property [GUID]() As String
        Set(value As String)
            Me._GUID = value
        End Set
        Get
            Return Me._GUID
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property DataAsBytes() As Byte()
        Set(value As Byte())
            _DataAsBytes = value
        End Set
        Get
            Return _DataAsBytes
        End Get
    End Property
    <ProtoMember(3)>
    Friend Property ForceOld() As Boolean
        Set(value As Boolean)
            _ForceOld = value
        End Set
        Get
            Return _ForceOld
        End Get
    End Property

End Class


''' <summary>
''' The basic keyed payload: a GUID string with an opaque byte array. It is nested in arrays by
''' Request_SetRemoteSCADAHostingData, Ver_GUID_And_Bytes and UDI_Values.
''' </summary>
<Serializable(), ProtoContract()>
Friend Class GUID_And_Bytes
    Private _GUID As String
    Private _DataAsBytes() As Byte
    <ProtoMember(1)>
    Friend Property [GUID]() As String
        Set(value As String)
            Me._GUID = value
        End Set
        Get
            Return Me._GUID
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property DataAsBytes() As Byte()
        Set(value As Byte())
            _DataAsBytes = value
        End Set
        Get
            Return _DataAsBytes
        End Get
    End Property
End Class

''' <summary>
''' Has the same tags and types as Ver_GUID_And_Bytes, Version at 1 and a GUID_And_Bytes array at 2.
''' The bytes of either class read back correctly as the other.
''' </summary>
<Serializable(), ProtoContract()>
Friend Class Request_SetRemoteSCADAHostingData
    Private _Version As Short
    Private _GUIDAndBytes() As GUID_And_Bytes
    <ProtoMember(1)>
    Friend Property Version() As Short
        Set(value As Short)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property GUIDAndBytes() As GUID_And_Bytes()
        Set(value As GUID_And_Bytes())
            _GUIDAndBytes = value
        End Set
        Get
            Return _GUIDAndBytes
        End Get
    End Property
End Class

''' <summary>
''' Its field layout matches Request_SetRemoteSCADAHostingData tag for tag, so the two must be
''' changed together if they are to stay interchangeable.
''' </summary>
<Serializable(), ProtoContract()>
Friend Class Ver_GUID_And_Bytes
    Private _Version As Short
    Private _GUIDAndBytes() As GUID_And_Bytes
    <ProtoMember(1)>
    Friend Property Version() As Short
        Set(value As Short)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property GUIDAndBytes() As GUID_And_Bytes()
        Set(value As GUID_And_Bytes())
            _GUIDAndBytes = value
        End Set
        Get
            Return _GUIDAndBytes
        End Get
    End Property
End Class

''' <summary>
''' Puts StartInstanceGUID at tag 2, which moves the GUID_And_Bytes array to tag 3. Unlike
''' Ver_GUID_And_Bytes, its payload does not share that class's layout.
''' </summary>
<Serializable(), ProtoContract()>
Friend Class UDI_Values
    Private _Version As Short
    Private _StartInstanceGUID As String
    Private _GUIDAndBytes() As GUID_And_Bytes
    <ProtoMember(1)>
    Friend Property Version() As Short
        Set(value As Short)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property StartInstanceGUID() As String
        Set(value As String)
            _StartInstanceGUID = value
        End Set
        Get
            Return _StartInstanceGUID
        End Get
    End Property
    <ProtoMember(3)>
    Friend Property GUIDAndBytes() As GUID_And_Bytes()
        Set(value As GUID_And_Bytes())
            _GUIDAndBytes = value
        End Set
        Get
            Return _GUIDAndBytes
        End Get
    End Property
End Class

<Serializable(), ProtoContract()>
Friend Class Version_And_Bytes
    ''' <summary>
    ''' Version is an Integer here, while it is a Short in the other classes. Protobuf encodes both
    ''' as variable-length integers, but a value above 32767 cannot be held by a Short field if this
    ''' payload is read by a Short-versioned class.
    ''' </summary>
    Private _Version As Integer
    Private _DataAsBytes() As Byte
    <ProtoMember(1)>
    Friend Property Version() As Integer
        Set(value As Integer)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property DataAsBytes() As Byte()
        Set(value As Byte())
            _DataAsBytes = value
        End Set
        Get
            Return _DataAsBytes
        End Get
    End Property
End Class

''' <summary>
''' Reports a status record. IsError tells a real error from a non-error entry. SystemType, Group
''' and Category are free strings, and MessageID is an Integer that defaults to 0 when it is not
''' set.
''' </summary>
<Serializable(), ProtoContract()>
Friend Class System_Error
    Private _IsError As Boolean
    Private _SystemType As String
    Private _Group As String
    Private _Category As String
    Private _Message As String
    Private _MessageID As Integer
    ''' <summary>
    ''' A Boolean flag stored at tag 7. Nothing in this class reads it.
    ''' </summary>
    Private _ForcePrevMessage As Boolean
    'If this was the result of updating a class, it is possible to clear the previous error, the ID of the instance is placed in the KeepInstanceID
    Private _KeepInstance As Boolean
    ''' <summary>
    ''' Set only together with KeepInstance, as the comment above it describes. It stays Nothing
    ''' when no instance is kept.
    ''' </summary>
    Private _KeepInstanceID As String

    <ProtoMember(1)>
    Friend Property IsError() As Boolean
        Set(value As Boolean)
            _IsError = value
        End Set
        Get
            Return _IsError
        End Get
    End Property
    <ProtoMember(2)>
    Friend Property SystemType() As String
        Set(value As String)
            _SystemType = value
        End Set
        Get
            Return _SystemType
        End Get
    End Property
    <ProtoMember(3)>
    Friend Property Group() As String
        Set(value As String)
            _Group = value
        End Set
        Get
            Return _Group
        End Get
    End Property
    <ProtoMember(4)>
    Friend Property Category() As String
        Set(value As String)
            _Category = value
        End Set
        Get
            Return _Category
        End Get
    End Property
    <ProtoMember(5)>
    Friend Property Message() As String
        Set(value As String)
            _Message = value
        End Set
        Get
            Return _Message
        End Get
    End Property
    <ProtoMember(6)>
    Friend Property MessageID() As Integer
        Set(value As Integer)
            _MessageID = value
        End Set
        Get
            Return _MessageID
        End Get
    End Property
    <ProtoMember(7)>
    Friend Property ForcePrevMessage() As Boolean
        Set(value As Boolean)
            _ForcePrevMessage = value
        End Set
        Get
            Return _ForcePrevMessage
        End Get
    End Property

    ''' <summary>
    ''' Tags 8 and 9 follow ForcePrevMessage at tag 7. Adding a new field means taking tag 10 or
    ''' higher, so that existing readers still decode tags 1 to 9 as before.
    ''' </summary>
    <ProtoMember(8)>
    Friend Property KeepInstance() As Boolean
        Set(value As Boolean)
            _KeepInstance = value
        End Set
        Get
            Return _KeepInstance
        End Get
    End Property
    <ProtoMember(9)>
    Friend Property KeepInstanceID() As String
        Set(value As String)
            _KeepInstanceID = value
        End Set
        Get
            Return _KeepInstanceID
        End Get
    End Property

End Class
