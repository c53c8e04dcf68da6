Imports ProtoBuf


''' <summary>
''' Each ProtoMember number is the field's tag on the protobuf-net wire, so a number must not be
''' changed or reused once messages have been exchanged; renaming a property is harmless, but
''' renumbering makes older data decode into the wrong property or be dropped.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Get_All_Data_For_A_Tag_Result
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    ''' <summary>
    ''' protobuf-net writes an empty array and Nothing the same way, so a receiver may get Nothing
    ''' where the sender had an empty array; readers of these array properties should handle
    ''' Nothing.
    ''' </summary>
    <ProtoMember(3)> Friend Property FENREVELProperties() As FENREVEL_Property()
    <ProtoMember(4)> Friend Property AlarmGroups() As String()
    <ProtoMember(5)> Friend Property DriverNames() As String()
    <ProtoMember(6)> Friend Property DriverTypes() As String()
    <ProtoMember(7)> Friend Property UDITagConfigChangeCount As Integer

End Class
''' <summary>
''' Mirrors the result class above but flows the other way, carrying a Name, item names and values,
''' plus an Adding flag; it has no UEP, so it carries no credentials of its own.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Config_SetProperties
    <ProtoMember(1)> Friend Property Name As String
    <ProtoMember(2)> Friend Property ItemNames() As String()
    <ProtoMember(3)> Friend Property FENREVELValues() As FENREVEL_Value()
    <ProtoMember(4)> Friend Property Adding As Boolean
    <ProtoMember(5)> Friend Property String1 As String

End Class
''' <summary>
''' Versioned request whose credentials travel only inside UEP; the UserName and EncryptedPassword
''' wrappers have no ProtoMember tag, so protobuf-net never writes them as separate fields and they
''' always read through to UEP.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class CSV_DB_With_Fields
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property CSVDBStrings() As String()
    <ProtoMember(4)> Friend Property CSVDBFields() As CSV_DB_Fields()

    ''' <summary>
    ''' Returns "" when UEP is Nothing, so a caller cannot tell a missing credential object from an
    ''' empty user name.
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
            ' Lazily creates UEP, passing the new user name first and "" second. Setting UserName
            ' to "op1" and then EncryptedPassword to "x" yields one U_EP built as ("op1", ""),
            ' whose EncryptedPassword is then overwritten with "x", rather than two objects.
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same null rule as UserName: with no UEP the getter yields "" and never throws.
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
            ' The mirror case puts the value in the second constructor argument with "" as the
            ' user name. Set order does not matter, because the second setter always finds the
            ' U_EP made by the first.
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class
''' <summary>
''' Result counterpart of CSV_DB_With_Fields with the same tags 3 and 4 for the CSV arrays; tags 1
''' and 2 hold Success and ErrorString here, not Version and UEP.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class CSV_DB_With_Fields_Export
    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property CSVDBStrings() As String()
    <ProtoMember(4)> Friend Property CSVDBFields() As CSV_DB_Fields()

End Class
''' <summary>
''' One entry of CSVDBFields, pairing a DBName with its CSV lines; the data round-trips as nested
''' protobuf-net messages.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class CSV_DB_Fields

    <ProtoMember(1)> Friend Property DBName As String
    <ProtoMember(2)> Friend Property CSVStrings() As String()

End Class
''' <summary>
''' Uses the same Version/UEP header at tags 1 and 2 as the other requests, followed by hosting
''' settings.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Remote_SCADA_Host_Server
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property EnableHosting As Boolean
    <ProtoMember(4)> Friend Property ServerNodeName As String
    <ProtoMember(5)> Friend Property RemoteSCADAHostingName As String
    ''' <summary>
    ''' Same UEP wrapper pair as in CSV_DB_With_Fields: reads give "" when UEP is Nothing, and the
    ''' first write creates UEP with the other credential left as "".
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
End Class
''' <summary>
''' Browse request for group names; ReferenceGroup and BrowseType are passed through as plain
''' strings, and GetAllGroupNames is a separate flag at tag 5.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Get_Group_Names

    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property ReferenceGroup As String
    <ProtoMember(4)> Friend Property BrowseType As String
    <ProtoMember(5)> Friend Property GetAllGroupNames As Boolean
    ''' <summary>
    ''' Same credential wrappers as above; any change to the null handling should be made in every
    ''' request class alike, since each class has its own copy.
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
End Class
''' <summary>
''' Request for the properties of Name. ConvertPropertiesVersion and ReturnAll are sent as given,
''' and protobuf-net may leave an unset Integer or Boolean off the wire, so a reader sees 0 or
''' False.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Get_Properties

    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property Name As String
    <ProtoMember(4)> Friend Property ConvertPropertiesVersion As Integer
    <ProtoMember(5)> Friend Property ReturnAll As Boolean
    ''' <summary>
    ''' Same credential wrappers; UEP stays Nothing until one of them is set or UEP is assigned
    ''' directly.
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
End Class
''' <summary>
''' Reply to Get_Properties: on success Names and FENREVELValues hold the data, otherwise
''' ErrorString carries the message.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Get_Properties_Result

    <ProtoMember(1)> Friend Property Success As Boolean
    <ProtoMember(2)> Friend Property ErrorString As String
    <ProtoMember(3)> Friend Property Names() As String()
    <ProtoMember(4)> Friend Property FENREVELValues() As FENREVEL_Value()

End Class
''' <summary>
''' Adds the group Name relative to ReferenceGroup, using the shared Version/UEP header.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Add_Tag_Group

    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property Name As String
    <ProtoMember(4)> Friend Property ReferenceGroup As String
    ''' <summary>
    ''' Same credential wrappers as the other request classes.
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
End Class
''' <summary>
''' Renames OldGroupName to NewGroupName under ReferenceGroup; both names travel as separate tagged
''' strings, so swapping tags 3 and 4 would reverse the rename.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Rename_Tag_Group

    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property OldGroupName As String
    <ProtoMember(4)> Friend Property NewGroupName As String
    <ProtoMember(5)> Friend Property ReferenceGroup As String
    ''' <summary>
    ''' Same credential wrappers as the other request classes.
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
End Class
''' <summary>
''' Tag-name counterpart of Get_Group_Names with the same tag layout, so the two messages decode
''' into each other's fields if mixed up.
''' </summary>
<ProtoContract()>
<Serializable()>
Friend Class Get_Tag_Names

    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoMember(3)> Friend Property ReferenceGroup As String
    <ProtoMember(4)> Friend Property BrowseType As String
    <ProtoMember(5)> Friend Property GetAllTagNames As Boolean
    ''' <summary>
    ''' Same credential wrappers; reads return "" when no UEP has been set.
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
    ''' Writes create UEP on first use, leaving the user name as "".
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
End Class
