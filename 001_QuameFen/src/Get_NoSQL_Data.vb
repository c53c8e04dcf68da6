Imports ProtoBuf

''' <summary>
''' Request record that carries what a data-store query needs. It holds credentials in UEP, the
''' local instance GUID, and the connection settings: provider, server, database, port,
''' Windows-authentication choice, user and password. It also names the target table or view, field
''' names and types, a command and a where clause. Stored fields carry protobuf-net tags 1 to 15,
''' while UserName and EncryptedPassword have no tag and read and write through UEP, so credentials
''' travel only inside tag 2.
''' </summary>
<Serializable>
<ProtoContract>
Friend Class [Get_NoSQL_Data]

    Private _Version As Short
    ''' <summary>
    ''' Tag numbers identify fields on the wire, so renumbering or reusing any of 1 to 15 stops data
    ''' written under the old numbering from reading back correctly.
    ''' </summary>
    <ProtoMember(1)>
    Friend Property [Version] As Short
        Get
            Return Me._Version
        End Get
        Set(ByVal value As Short)
            Me._Version = value
        End Set
    End Property
    Private _UEP As U_EP 'Holds Both Username and Encrypted Password strings.
    <ProtoMember(2)>
    Friend Property UEP As U_EP
        Get
            Return _UEP
        End Get
        Set(value As U_EP)
            _UEP = value
        End Set
    End Property
    Private _InstanceGUID As String 'Local Configuration_Program Guid.
    <ProtoMember(3)>
    Friend Property InstanceGUID As String
        Get
            Return Me._InstanceGUID
        End Get
        Set(value As String)
            Me._InstanceGUID = value
        End Set
    End Property
    Private _DBProvider As String
    <ProtoMember(4)>
    Friend Property DBProvider As String
        Get
            Return Me._DBProvider
        End Get
        Set(value As String)
            Me._DBProvider = value
        End Set
    End Property
    Private _DBServer As String
    <ProtoMember(5)>
    Friend Property DBServer As String
        Get
            Return Me._DBServer
        End Get
        Set(value As String)
            Me._DBServer = value
        End Set
    End Property
    Private _Database As String
    <ProtoMember(6)>
    Friend Property Database As String
        Get
            Return Me._Database
        End Get
        Set(value As String)
            Me._Database = value
        End Set
    End Property
    ''' <summary>
    ''' Port is kept as text rather than a number, so no range check happens here and whoever builds
    ''' the connection must parse it.
    ''' </summary>
    Private _Port As String
    <ProtoMember(7)>
    Friend Property Port As String
        Get
            Return Me._Port
        End Get
        Set(value As String)
            Me._Port = value
        End Set
    End Property
    Private _TableOrView As String
    <ProtoMember(8)>
    Friend Property [TableOrView] As String
        Get
            Return Me._TableOrView
        End Get
        Set(ByVal value As String)
            Me._TableOrView = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a String rather than a Boolean, so which spellings count as on or off is decided
    ''' by the code that reads it.
    ''' </summary>
    Private _MSSQLWindowsAuthentication As String
    <ProtoMember(9)>
    Friend Property MSSQLWindowsAuthentication As String
        Get
            Return _MSSQLWindowsAuthentication
        End Get
        Set(value As String)
            _MSSQLWindowsAuthentication = value
        End Set
    End Property
    Private _DBUser As String
    <ProtoMember(10)>
    Friend Property DBUser As String
        Get
            Return Me._DBUser
        End Get
        Set(value As String)
            Me._DBUser = value
        End Set
    End Property
    Private _DBPassword As String
    <ProtoMember(11)>
    Friend Property DBPassword As String
        Get
            Return Me._DBPassword
        End Get
        Set(value As String)
            Me._DBPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing in this class ties FieldNames and FieldDataTypes to the same length, and
    ''' protobuf-net writes an empty array as no elements, so an empty array and Nothing both come
    ''' back as Nothing.
    ''' </summary>
    Private _FieldNames() As String
    <ProtoMember(12)>
    Friend Property FieldNames() As String()
        Get
            Return _FieldNames
        End Get
        Set(ByVal value As String())
            _FieldNames = value
        End Set
    End Property

    Private _FieldDataTypes() As String
    <ProtoMember(13)>
    Friend Property FieldDataTypes() As String()
        Get
            Return _FieldDataTypes
        End Get
        Set(ByVal value As String())
            _FieldDataTypes = value
        End Set
    End Property

    Private _NoSQLCmd As String
    <ProtoMember(14)>
    Friend Property NoSQLCmd() As String
        Get
            Return _NoSQLCmd
        End Get
        Set(ByVal value As String)
            _NoSQLCmd = value
        End Set
    End Property

    Private _WhereClause As String
    <ProtoMember(15)>
    Friend Property WhereClause() As String
        Get
            Return _WhereClause
        End Get
        Set(ByVal value As String)
            _WhereClause = value
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string instead of failing when UEP is Nothing. The first set creates a U_EP
    ''' with the password slot empty, and later sets change that instance in place. For example,
    ''' UserName = "a" then EncryptedPassword = "b" leaves one U_EP holding both values, in either
    ''' order.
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
    ''' Mirror of UserName: on a fresh object it builds a U_EP with the user-name slot empty,
    ''' otherwise it updates the existing U_EP without touching its user name.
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
