' Defines the request and payload classes passed to and from the OPC server adapter code. Each
' class is marked both Serializable and ProtoContract, so the same object can go through either
' binary or protobuf serialization. The classes hold no logic except the credential properties on
' the tag-access classes, which read and write through a nested U_EP object instead of keeping
' their own fields. Protobuf matches members by tag number, so renumbering a ProtoMember breaks
' data already serialized with the old layout.
Imports System.Net.Http
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ServiceModel
Imports Newtonsoft.Json

#Region "OPC Servers"
''' <summary>
''' KeyInstanceGUID, KeyName, NodeName and AppGUID sit at tags 1 to 4 here and in the branch and
''' property requests below. TypeOfCall is a Short in this class but an Integer in
''' Get_OPCBranches_Data, so the two classes are still not interchangeable .NET types.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract>
Friend Class Get_List_Of_OPCServers_Data

    <ProtoBuf.ProtoMember(1)> Friend Property KeyInstanceGUID As String
    <ProtoBuf.ProtoMember(2)> Friend Property KeyName As String
    <ProtoBuf.ProtoMember(3)> Friend Property NodeName As String
    <ProtoBuf.ProtoMember(4)> Friend Property AppGUID As String
    <ProtoBuf.ProtoMember(5)> Friend Property SpecVersion As String
    <ProtoBuf.ProtoMember(6)> Friend Property TypeOfCall As Short

End Class
<Serializable(), ProtoBuf.ProtoContract>
Friend Class AE_OPCServer
    <ProtoBuf.ProtoMember(1)> Friend Property ServerName As String
    <ProtoBuf.ProtoMember(2)> Friend Property AttributesToLog() As String()
    <ProtoBuf.ProtoMember(3)> Friend Property IncludeBlankConditionsAndSubConditionsInAlarmID As Boolean

End Class
#End Region
#Region "Vendors"
<Serializable(), ProtoBuf.ProtoContract>
Friend Class Get_OPCBranches_Data
    <ProtoBuf.ProtoMember(1)> Friend Property KeyInstanceGUID As String
    <ProtoBuf.ProtoMember(2)> Friend Property KeyName As String
    <ProtoBuf.ProtoMember(3)> Friend Property NodeName As String
    <ProtoBuf.ProtoMember(4)> Friend Property AppGUID As String
    <ProtoBuf.ProtoMember(5)> Friend Property TypeOfCall As Integer
    <ProtoBuf.ProtoMember(6)> Friend Property ServerName As String
    <ProtoBuf.ProtoMember(7)> Friend Property ReferencePath As String
End Class
#End Region
#Region "New Server Items"
<Serializable(), ProtoBuf.ProtoContract>
Friend Class Get_OPCProperties_Data
    <ProtoBuf.ProtoMember(1)> Friend Property KeyInstanceGUID As String
    <ProtoBuf.ProtoMember(2)> Friend Property KeyName As String
    <ProtoBuf.ProtoMember(3)> Friend Property NodeName As String
    <ProtoBuf.ProtoMember(4)> Friend Property AppGUID As String
    <ProtoBuf.ProtoMember(5)> Friend Property ServerName As String
    <ProtoBuf.ProtoMember(6)> Friend Property FullItemPath As String
    <ProtoBuf.ProtoMember(7)> Friend Property PropertiesToReturn As Boolean()
End Class
''' <summary>
''' This is the multi-item form of Get_OPCProperties_Data. The tags are the same, except that tag 6
''' becomes a string array of item paths, and all paths share one PropertiesToReturn array.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract>
Friend Class Get_OPCProperties_For_OPCItems_Data
    <ProtoBuf.ProtoMember(1)> Friend Property KeyInstanceGUID As String
    <ProtoBuf.ProtoMember(2)> Friend Property KeyName As String
    <ProtoBuf.ProtoMember(3)> Friend Property NodeName As String
    <ProtoBuf.ProtoMember(4)> Friend Property AppGUID As String
    <ProtoBuf.ProtoMember(5)> Friend Property ServerName As String
    <ProtoBuf.ProtoMember(6)> Friend Property FullItemPaths As String()
    <ProtoBuf.ProtoMember(7)> Friend Property PropertiesToReturn As Boolean()
End Class
''' <summary>
''' The target is given as one combined NodeAndServerName plus an item name. Quality travels as a
''' separate Short with its own IncludeQuality flag rather than inside FENREVEL_Value.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract>
Friend Class Write_To_OPCServer
    <ProtoBuf.ProtoMember(1)> Friend Property NodeAndServerName As String
    <ProtoBuf.ProtoMember(2)> Friend Property OPCItemName As String
    <ProtoBuf.ProtoMember(3)> Friend Property FENREVELValue As FENREVEL_Value
    <ProtoBuf.ProtoMember(4)> Friend Property IncludeQuality As Boolean
    <ProtoBuf.ProtoMember(5)> Friend Property OPCQuality As Short
End Class
''' <summary>
''' The combined NodeAndServerName and the split Node and Server are separate members. Nothing in
''' this class keeps them consistent with each other.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract>
Friend Class OPC_Device_Read
    <ProtoBuf.ProtoMember(1)> Friend Property NodeAndServerName As String
    <ProtoBuf.ProtoMember(2)> Friend Property Node As String
    <ProtoBuf.ProtoMember(3)> Friend Property Server As String
    <ProtoBuf.ProtoMember(4)> Friend Property OPCItemsAndPaths As String()
End Class
''' <summary>
''' This is the per-item element of OPCServer_Add_Device_Write_Items. It names the item by its full
''' path, unlike Write_To_OPCServer, which splits server and item.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract>
Friend Class Write_OPCItem_And_Value
    <ProtoBuf.ProtoMember(1)> Friend Property FENREVELValue As FENREVEL_Value
    <ProtoBuf.ProtoMember(2)> Friend Property FullOPCItemPath As String
    <ProtoBuf.ProtoMember(3)> Friend Property IncludeQuality As Boolean
    <ProtoBuf.ProtoMember(4)> Friend Property OPCQuality As Short
End Class
<Serializable(), ProtoBuf.ProtoContract>
Friend Class OPCServer_Add_Device_Write_Items
    <ProtoBuf.ProtoMember(1)> Friend Property NodeAndServerName As String
    <ProtoBuf.ProtoMember(2)> Friend Property Node As String
    <ProtoBuf.ProtoMember(3)> Friend Property Server As String
    <ProtoBuf.ProtoMember(4)> Friend Property OPCItemsAndValue() As Write_OPCItem_And_Value()
End Class
''' <summary>
''' Items, access paths, update rates, client handles and remove flags are five separate repeated
''' fields. Entries relate to each other only by position, and this class does not check that the
''' lengths agree.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract>
Friend Class OPCServer_Add_Items
    <ProtoBuf.ProtoMember(1)> Friend Property Node As String
    <ProtoBuf.ProtoMember(2)> Friend Property Server As String
    <ProtoBuf.ProtoMember(3)> Friend Property OPCItems As String()
    <ProtoBuf.ProtoMember(4)> Friend Property OPCAccessPaths As String()
    <ProtoBuf.ProtoMember(5)> Friend Property UpdateRates As Integer()
    <ProtoBuf.ProtoMember(6)> Friend Property OPCClientHandles As Integer()
    <ProtoBuf.ProtoMember(7)> Friend Property RemoveRegulars As Boolean()
End Class
''' <summary>
''' Removal identifies items only by the combined node and server name plus item names. It has no
''' handles or access paths.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract>
Friend Class OPCServer_Remove_Items
    <ProtoBuf.ProtoMember(1)> Friend Property NodeAndServerName As String
    <ProtoBuf.ProtoMember(2)> Friend Property OPCItems As String()

End Class
#End Region
#Region "Active Directory"
<Serializable(), ProtoBuf.ProtoContract>
Friend Class Request_ActiveDirectoryGroups

    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property Groups As String()

End Class
#End Region
#Region "FENREVEL_Tag Access"
''' <summary>
''' Only Version, UEP, TagNames and FENREVELValues are ProtoMembers. UserName and EncryptedPassword
''' below are not, so they add nothing to the serialized form.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract>
Friend Class Write_Tag_Values
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property TagNames As String()
    ''' <summary>
    ''' TagNames and FENREVELValues are separate repeated fields, so their lengths are not tied
    ''' together by this class.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)> Friend Property FENREVELValues As FENREVEL_Value()

    ''' <summary>
    ''' Reads through UEP and returns "" when UEP is Nothing. Setting it on a fresh object creates a
    ''' U_EP with an empty password. For example, setting UserName and then EncryptedPassword builds
    ''' one U_EP in the first call and updates it in the second, so the result is the same in either
    ''' order.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Mirrors UserName. When no U_EP exists yet, it creates one with an empty user name; otherwise
    ''' it changes only the password on the existing object.
    ''' </summary>
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property

End Class
''' <summary>
''' Carries two independent credential objects, UEP and UEPToCheck, each with its own pair of
''' unserialized wrapper properties. Tags is the only list in this request.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract>
Friend Class Check_Tag_Access
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property UEPToCheck As U_EP
    <ProtoBuf.ProtoMember(4)> Friend Property Tags As String()

    ''' <summary>
    ''' Works the same way as UserName on Write_Tag_Values, reading and lazily creating UEP.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Wraps UEPToCheck instead of UEP. Setting it never creates or changes UEP, so the two
    ''' identities stay separate even when only one has been filled in.
    ''' </summary>
    Friend Property UserNameToCheck As String
        Get
            If UEPToCheck Is Nothing Then Return ""
            Return UEPToCheck.UserName
        End Get
        Set(ByVal value As String)
            If UEPToCheck Is Nothing Then
                UEPToCheck = New U_EP(value, "")
            Else
                UEPToCheck.UserName = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Creates UEPToCheck with an empty user name if none exists yet; otherwise it replaces only
    ''' that object's password.
    ''' </summary>
    Friend Property EncryptedPasswordToCheck As String
        Get
            If UEPToCheck Is Nothing Then Return ""
            Return UEPToCheck.EncryptedPassword
        End Get
        Set(ByVal value As String)
            If UEPToCheck Is Nothing Then
                UEPToCheck = New U_EP("", value)
            Else
                UEPToCheck.EncryptedPassword = value
            End If
        End Set
    End Property

End Class
#End Region
