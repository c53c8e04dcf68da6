Imports ProtoBuf

''' <summary>
''' This class holds the return values from a GET_ALL_TAG_NAMES request from another EP.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Result_Rows_FENREVEL_Values

    ''' <summary>
    ''' Field numbers, not property names, identify each value on the wire. Renumbering a member
    ''' or reusing a freed number breaks messages exchanged with nodes that use the other
    ''' numbering.
    ''' </summary>
    <ProtoMember(1)>
    Friend Property Result As String

    <ProtoMember(2)>
    Friend Property ErrorString As String

    ''' <summary>
    ''' Each row is wrapped in Array_of_FENREVEL_Values because protobuf-net does not serialize
    ''' an array of arrays directly.
    ''' </summary>
    <ProtoMember(3)>
    Friend Property RowsOfFENREVELValues() As Array_of_FENREVEL_Values()

    ''' <summary>
    ''' An empty array is not written to the wire, so the receiver can see Nothing here instead
    ''' of an empty array.
    ''' </summary>
    <ProtoMember(4)>
    Friend Property StringValues() As String()

    <ProtoMember(5)>
    Friend Property ReturnAsObjects As Boolean

End Class


''' <summary>
''' This class is used to make it practical to send along an array over the network.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Array_of_FENREVEL_Values

    ' Holds an array of FENREVEL_Values values.
    <ProtoMember(1)>
    Friend Property FENREVELValues As FENREVEL_Value()

    ''' <summary>
    ''' protobuf-net creates the object through this parameterless constructor before it fills
    ''' FENREVELValues, so it must stay even though its body is empty.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' This stores the caller's array itself, not a copy, so later changes to that array show
    ''' up in this wrapper.
    ''' </summary>
    Sub New(ByVal TheFENREVELValues As FENREVEL_Value())
        FENREVELValues = TheFENREVELValues
    End Sub

End Class


''' <summary>
''' This used for SET_VALUES requests from another EP to this EP.
''' The version is for the version of how the data is sent.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Set_Values

    ''' <summary>
    ''' Zero is the default for a Short and is not written to the wire. An unset Version and a
    ''' Version of 0 look the same to the receiver.
    ''' </summary>
    <ProtoMember(1)>
    Friend Property Version As Short

    ''' <summary>
    ''' UEP carries both credentials in one field. The UserName and EncryptedPassword properties
    ''' below have no ProtoMember, so the credentials travel only through this field.
    ''' </summary>
    <ProtoMember(2)>
    Friend Property UEP As U_EP

    ' Holds the array of arrays to set.
    <ProtoMember(3)>
    Friend Property RowsOfFENREVELValues() As Array_of_FENREVEL_Values()

    ''' <summary>
    ''' False is the default and is omitted on the wire, so a sender that never sets this flag
    ''' reads as False at the receiver.
    ''' </summary>
    <ProtoMember(4)>
    Friend Property FromRESTAPI As Boolean

    ''' <summary>
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property UserName As String
        Get
            ' This returns an empty string rather than failing when no credentials were set,
            ' so callers can read it without checking UEP first.
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            ' Setting the user name before any password creates UEP with an empty password. A
            ' later EncryptedPassword set then fills in that same object.
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                ' This writes into the existing UEP object, so any other reference to that
                ' object sees the new name too.
                UEP.UserName = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            ' Setting the password before any user name creates UEP with an empty user name.
            ' Either order of setting the two properties ends with both values in one U_EP.
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property

End Class

''' <summary>
''' This used for SET_VALUES requests from another EP to this EP.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Set_With_FENREVEL_Values

    <ProtoMember(1)>
    Friend Property Version As Short

    <ProtoMember(2)>
    Friend Property UEP As U_EP

    ''' <summary>
    ''' Unlike Set_Values, these values form one flat array. Field 3 holds FENREVEL_Value items
    ''' directly rather than wrapped rows.
    ''' </summary>
    <ProtoMember(3)>
    Friend Property FENREVELValues() As FENREVEL_Value()    '    This takes in an array of FENREVEL_Values.

    ''' <summary>
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property UserName As String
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
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property EncryptedPassword As String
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
''' This class holds a TransferFiles request.
''' The version is for the version of the class.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class T_F

    <ProtoMember(1)>
    Friend Property Version As Short

    <ProtoMember(2)>
    Friend Property UEP As U_EP

    ''' <summary>
    ''' Each T_F_Data carries its own Version, path and bytes, so one request can move several
    ''' files.
    ''' </summary>
    <ProtoMember(3)>
    Friend Property TFDatas() As T_F_Data()

    ''' <summary>
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property UserName As String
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
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property EncryptedPassword As String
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
''' This class is used to return the results of a transfer files request.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class T_F_Result

    ''' <summary>
    ''' Success is False when not set, so a result decoded from an empty message reads as a
    ''' failure.
    ''' </summary>
    <ProtoMember(1)>
    Friend Property Success As Boolean

    <ProtoMember(2)>
    Friend Property ErrorString As String

    ''' <summary>
    ''' The same T_F_Data type is used in both the request and the result, so its field numbers
    ''' must suit both directions.
    ''' </summary>
    <ProtoMember(3)>
    Friend Property TFDatas() As T_F_Data()

End Class


''' <summary>
''' This class holds the bytes to be transferred along with the filename and folderpath.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class T_F_Data

    ' This is the version of this class.
    <ProtoMember(1)>
    Friend Property Version As Short


    ' This lets old requests work fine with the updated functions.
    <ProtoMember(2)>
    Friend Property VersionTransfer As String

    ' This identifies whether this is a receive request or a send request.
    <ProtoMember(3)>
    Friend Property Direction As String


    ' This is the filename of the file.
    <ProtoMember(4)>
    Friend Property Filename As String

    ' This is the folderpath of the file.
    <ProtoMember(5)>
    Friend Property FolderPath As String         ' This holds the path of wherever the file should go.

    ' This holds the bytes of the file.
    <ProtoMember(6)>
    Friend Property FileBytes As Byte()

End Class



''' <summary>
''' This is used to import CSV data with sub arrays.
''' This can be used to flexibly import data into FENREVEL when the number and type of values to import can change.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class CSV_Import_With_SubArrays

    <ProtoMember(1)>
    Friend Property Version As Short

    <ProtoMember(2)>
    Friend Property UEP As U_EP

    <ProtoMember(3)>
    Friend Property CSVStrings() As String()

    ''' <summary>
    ''' Each sub array is wrapped in Array_of_Strings because protobuf-net does not serialize an
    ''' array of arrays directly.
    ''' </summary>
    <ProtoMember(4)>
    Friend Property SubStrings() As Array_of_Strings()

    ''' <summary>
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property UserName As String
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
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property EncryptedPassword As String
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
''' This class is used to make it practical to send along arrays of strings over the network.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Array_of_Strings

    ' Holds an array of strings values.
    <ProtoMember(1)>
    Friend Property StringValues() As String()
End Class


''' <summary>
''' This class is used to write a list of tag names and the values to be written to those tags.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Write_Tag_Values_With_Timestamps

    <ProtoMember(1)>
    Friend Property Version As Short

    <ProtoMember(2)>
    Friend Property UEP As U_EP

    <ProtoMember(3)>
    Friend Property TagNames() As String()

    <ProtoMember(4)>
    Friend Property FENREVELValues() As FENREVEL_Value()

    ''' <summary>
    ''' Timestamps here are Date values, while Write_Tag_Values_With_Event_Data sends them as
    ''' String. Code that moves data between the two classes must convert.
    ''' </summary>
    <ProtoMember(5)>
    Friend Property Timestamps() As Date()

    ''' <summary>
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property UserName As String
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
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property EncryptedPassword As String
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
''' This class is used to write a list of tag names and the values to be written to those tags.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Write_Tag_Values_With_Event_Data

    <ProtoMember(1)>
    Friend Property Version As Short

    <ProtoMember(2)>
    Friend Property UEP As U_EP

    <ProtoMember(3)>
    Friend Property TagNames() As String()

    <ProtoMember(4)>
    Friend Property FENREVELValues() As FENREVEL_Value()    'Array of values to write.

    ''' <summary>
    ''' The flag arrays and value arrays are separate fields. Nothing in this class checks that
    ''' their lengths match TagNames.
    ''' </summary>
    <ProtoMember(5)>
    Friend Property IncludeTimestamps() As Boolean()

    <ProtoMember(6)>
    Friend Property Timestamps() As String()

    <ProtoMember(7)>
    Friend Property IncludeEventData() As Boolean()

    <ProtoMember(8)>
    Friend Property Descriptions() As String()   'Supported Format for arg: As per Version

    <ProtoMember(9)>
    Friend Property Priorities() As Integer()   'Supported Format for arg: As per Version

    <ProtoMember(10)>
    Friend Property Groups() As String()   'Supported Format for arg: As per Version

    ''' <summary>
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property UserName As String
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
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property EncryptedPassword As String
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
''' This class handles the requests from other EPs to write string values.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Ver_User_Pass_String
    <ProtoMember(1)>
    Friend Property Version As Short

    <ProtoMember(2)>
    Friend Property UEP As U_EP

    ''' <summary>
    ''' This request carries a single string. Ver_User_Pass_String_String adds a second one as
    ''' field 4.
    ''' </summary>
    <ProtoMember(3)>
    Friend Property StringValue As String

    ''' <summary>
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property UserName As String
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
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property EncryptedPassword As String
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
''' This class handles the requests from other EPs to write string values.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Ver_User_Pass_String_String
    <ProtoMember(1)>
    Friend Property Version As Short

    <ProtoMember(2)>
    Friend Property UEP As U_EP

    <ProtoMember(3)>
    Friend Property StringValue1 As String

    <ProtoMember(4)>
    Friend Property StringValue2 As String

    ''' <summary>
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property UserName As String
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
    ''' This helps in keeping compatibility with other functions that use the user name and encrypted password separately.
    ''' </summary>
    Friend Property EncryptedPassword As String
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
''' This class holds the requests from other EPs for the sample rate of history tags.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Get_History_Sample_Rate
    ''' <summary>
    ''' This request has no UEP, and its field 2 is HistoryTags. Its field numbers therefore do
    ''' not line up with the requests that carry credentials.
    ''' </summary>
    <ProtoMember(1)>
    Friend Property Version As Short

    <ProtoMember(2)>
    Friend Property HistoryTags() As String()

    <ProtoMember(3)>
    Friend Property HistoryTimeFrame As Double


End Class
