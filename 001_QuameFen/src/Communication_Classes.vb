' Defines the message types that the program exchanges through protobuf-net contracts, and that
' are also marked for .NET serialization. Most of them are property bags with no logic. Request
' types carry a Version plus query parameters, and result types pair a Success flag with an
' ErrorString and a payload. The one piece of behaviour is in Get_Web_Trend_Data, where the user
' name and password accessors read from and write into a single UEP object, and only that object
' goes on the wire.
Imports FENREVEL_DriverLibrary
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports BeldaTo

''' <summary>
''' Each ProtoMember number is the field's wire tag. Renumbering or reusing a tag makes peers built
''' against the old numbering misread the field, so a new member should take the next unused number,
''' here 13.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_Web_Trend_Data
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    ''' <summary>
    ''' UEP is the only serialized place for credentials. UserName and EncryptedPassword below carry
    ''' no ProtoMember, so they travel only through UEP.
    ''' </summary>
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>
    ''' The getter returns "" rather than Nothing when UEP is absent. The setter creates UEP on
    ''' first use, passing the value and an empty string. For example, setting UserName to "a" on a
    ''' new object builds U_EP("a", ""), and a later EncryptedPassword assignment updates that same
    ''' instance. Either property can therefore be set first without losing the other.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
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
    ''' Mirrors UserName. When UEP is missing, the setter builds it with an empty string first and
    ''' the value second, which keeps both accessors reading from one object.
    ''' </summary>
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property RequestType As String
    ''' <summary>
    ''' ChartInstanceGUID, SampleRate and TimeFrame also appear in Get_Chart_Data, but under tags 2
    ''' to 4 there instead of 4 to 6. Copying between the two types has to go by property name, not
    ''' by tag number.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)> Friend Property ChartInstanceGUID As String
    <ProtoBuf.ProtoMember(5)> Friend Property SampleRate As Double
    <ProtoBuf.ProtoMember(6)> Friend Property TimeFrame As Double
    ''' <summary>
    ''' TagNames, HistoryTagNames and HistoryStatProcessing are separate arrays under separate tags,
    ''' so filling one does not fill the others.
    ''' </summary>
    <ProtoBuf.ProtoMember(7)> Friend Property TagNames() As String()
    <ProtoBuf.ProtoMember(8)> Friend Property HistoryStartDate As DateTime
    <ProtoBuf.ProtoMember(9)> Friend Property HistoryEndDate As DateTime
    <ProtoBuf.ProtoMember(10)> Friend Property HistoryTagNames() As String()
    <ProtoBuf.ProtoMember(11)> Friend Property ReturnAllDataWithTimes As Boolean
    <ProtoBuf.ProtoMember(12)> Friend Property HistoryStatProcessing() As String()
End Class
''' <summary>
''' Carries only the outcome flag and error text, with no data payload.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_Web_Trend_Data_Result
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_Chart_Data
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property ChartInstanceGUID As String
    <ProtoBuf.ProtoMember(3)> Friend Property SampleRate As Double
    <ProtoBuf.ProtoMember(4)> Friend Property TimeFrame As Double
    <ProtoBuf.ProtoMember(5)> Friend Property FromGetWebTrendData As Boolean
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Chart_Data
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property Version As Short
    ''' <summary>
    ''' Each row is its own Array_of_FENREVEL_Values object, so the result is an array of row
    ''' objects rather than one flat array.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property RowsOfFENREVELValues() As Array_of_FENREVEL_Values()
    <ProtoBuf.ProtoMember(4)> Friend Property TimeStampIsUTC As Boolean
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class System_Status
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)> Friend Property theStrings() As String()
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_Tag_Names_From_Tag_IDs_Result
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
    ''' <summary>
    ''' Wraps each inner string array in Strings_Array because protobuf-net cannot encode a jagged
    ''' String()() directly.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property ArrayOfStringArrays() As Strings_Array()
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Strings_Array
    <ProtoBuf.ProtoMember(1)> Friend Property Strings() As String()
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Strings_Result
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)> Friend Property theStrings() As String()
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Strings_2_Result
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)> Friend Property Strings1() As String()
    <ProtoBuf.ProtoMember(4)> Friend Property Strings2() As String()
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Version_Runtime_License
    ''' <summary>
    ''' This Version is an Integer, while the request types above use Short, so the two kinds of
    ''' Version are not directly interchangeable.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Integer
    <ProtoBuf.ProtoMember(2)> Friend Property Runtime As Boolean
    <ProtoBuf.ProtoMember(3)> Friend Property LicenseString As String
    <ProtoBuf.ProtoMember(4)> Friend Property MtcExpirationString As String
    <ProtoBuf.ProtoMember(5)> Friend Property NetCore As Boolean
    <ProtoBuf.ProtoMember(6)> Friend Property WinOS As Boolean
    <ProtoBuf.ProtoMember(7)> Friend Property LinuxOS As Boolean
    <ProtoBuf.ProtoMember(8)> Friend Property AssemblyVersion As String
    <ProtoBuf.ProtoMember(9)> Friend Property BaseDirectory As String
    <ProtoBuf.ProtoMember(10)> Friend Property EnableActiveDirectory As Boolean
    <ProtoBuf.ProtoMember(11)> Friend Property ActiveDirectoryEntry As String
    <ProtoBuf.ProtoMember(12)> Friend Property ActiveDirectoryFilter As String
    <ProtoBuf.ProtoMember(13)> Friend Property ConfigFileDirectory As String
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Runtime_Stopped_License
    <ProtoBuf.ProtoMember(1)> Friend Property Runtime As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property Stopped As Boolean
    <ProtoBuf.ProtoMember(3)> Friend Property LicenseString As String
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Service_Status_And_Error_Status
    ''' <summary>
    ''' Tags 1 to 4 hold the same names and types here and in both Status_Error_And_Tag classes
    ''' below.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)> Friend Property Runtime As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property LicenseString As String
    <ProtoBuf.ProtoMember(3)> Friend Property SystemErrorHasOccurredAndNotRead As Boolean
    <ProtoBuf.ProtoMember(4)> Friend Property SystemErrorExists As Boolean
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Status_Error_And_TagNVQTs
    ''' <summary>
    ''' Matches the status class above on tags 1 to 4 and on GroupNQs at tag 6. It differs from
    ''' Status_Error_And_TagNQs only in the element type at tag 5.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)> Friend Property Runtime As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property LicenseString As String
    <ProtoBuf.ProtoMember(3)> Friend Property SystemErrorHasOccurredAndNotRead As Boolean
    <ProtoBuf.ProtoMember(4)> Friend Property SystemErrorExists As Boolean
    <ProtoBuf.ProtoMember(5)> Friend Property TagNVQTs() As TagNVQT()
    <ProtoBuf.ProtoMember(6)> Friend Property GroupNQs() As GroupNQ()
End Class
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Status_Error_And_TagNQs
    <ProtoBuf.ProtoMember(1)> Friend Property Runtime As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property LicenseString As String
    <ProtoBuf.ProtoMember(3)> Friend Property SystemErrorHasOccurredAndNotRead As Boolean
    <ProtoBuf.ProtoMember(4)> Friend Property SystemErrorExists As Boolean
    ''' <summary>
    ''' Tag 5 holds TagNQ elements here, where the sibling class holds TagNVQT. A change to either
    ''' class must keep this tag meaning the same thing for both sides of the exchange.
    ''' </summary>
    <ProtoBuf.ProtoMember(5)> Friend Property TagNQs() As TagNQ()
    <ProtoBuf.ProtoMember(6)> Friend Property GroupNQs() As GroupNQ()
End Class
