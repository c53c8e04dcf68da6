' Defines the message classes that protobuf-net turns into bytes and back for requests and
' replies: tag reads, OPC item reads and writes, a node list, and a tag browse. Each class holds
' its data in private fields behind properties. Only properties marked ProtoMember go on the wire,
' numbered by the integer in that attribute. Every class that carries a U_EP also has UserName and
' EncryptedPassword properties that reach into it and build one on first write. Nothing here calls
' anything else; callers fill an object, serialize it, and on the other side read the properties
' back.
Imports BeldaTo

''' <summary>
''' Serializable lets .NET formatters copy the private fields directly, while ProtoContract makes
''' protobuf-net use only the numbered ProtoMember properties, so the two paths do not carry the
''' same set of members.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Sync_Read_Tags
    Private _Version As Short
    Private _UEP As U_EP
    Private _TagNames() As String
    ''' <summary>
    ''' The ProtoMember numbers are the field tags on the wire, and both peers must agree on them.
    ''' Renumbering or reusing a tag makes old and new builds misread each other's bytes, while
    ''' renaming the property is harmless to protobuf-net.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
        Get
            Return _Version
        End Get
        Set(value As Short)
            _Version = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the credentials as one nested message under tag 2. It stays Nothing, and so is not
    ''' written, until something assigns it or one of the wrapper setters below creates it.
    ''' </summary>
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
        Get
            Return _UEP
        End Get
        Set(value As U_EP)
            _UEP = value
        End Set
    End Property
    ''' <summary>
    ''' protobuf-net writes nothing for a Nothing or zero-length array, so a receiver may see
    ''' Nothing where the sender had an empty array and should check for both.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property TagNames() As String()
        Get
            Return _TagNames
        End Get
        Set(value As String())
            _TagNames = value
        End Set
    End Property

    ''' <summary>
    ''' Not a ProtoMember, so it is never serialized itself. It only reads and writes through UEP.
    ''' Reading it returns an empty string when UEP is Nothing and does not create UEP, so a plain
    ''' read leaves the message without credentials.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            ' On a fresh object, UserName = "op1" builds New U_EP("op1", "") and exits at once. A
            ' later EncryptedPassword assignment then finds UEP set and writes into that same
            ' instance, so either order of the two setters ends in one shared U_EP.
            If UEP Is Nothing Then UEP = New U_EP(value, "") : Exit Property
            UEP.UserName = value
        End Set
    End Property
    ''' <summary>
    ''' Mirrors UserName: returns an empty string when UEP is Nothing, and otherwise reads the value
    ''' held by the nested U_EP. The string is passed through as it stands, with no encoding or
    ''' decoding here.
    ''' </summary>
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            ' Here the value goes in as the second U_EP constructor argument with an empty first
            ' argument, the reverse of the UserName setter.
            If UEP Is Nothing Then UEP = New U_EP("", value) : Exit Property
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
''' <summary>
''' Reply shape for Sync_Read_Tags: a version number plus two arrays. The class does not tie
''' OASValues and Errors to the request's TagNames by length or position; any index pairing is up to
''' the code that fills and reads them.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Sync_Read_Tags_Response
    Private _Version As Short
    Private _OASValues() As OAS_Value
    ''' <summary>
    ''' Error codes are kept as plain integers. Their meaning is set by whichever code produces
    ''' them, not by this class.
    ''' </summary>
    Private _Errors() As Integer
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
        Get
            Return _Version
        End Get
        Set(value As Short)
            _Version = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property OASValues() As OAS_Value()
        Get
            Return _OASValues
        End Get
        Set(value As OAS_Value())
            _OASValues = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property Errors() As Integer()
        Get
            Return _Errors
        End Get
        Set(value As Integer())
            _Errors = value
        End Set
    End Property
End Class
''' <summary>
''' Read request for a set of OPC items, with an instance identifier and a timeout in addition to
''' the usual version and credentials.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Set_Read_OPC_Items
    Private _Version As Short
    Private _UEP As U_EP
    ''' <summary>
    ''' Kept as a string, not a Guid, so protobuf-net writes it as text and nothing here checks its
    ''' format.
    ''' </summary>
    Private _InstanceGUID As String
    Private _OPCItems() As String
    ''' <summary>
    ''' A zero timeout is the default, and protobuf-net omits default values, so a receiver cannot
    ''' tell an unset Timeout from an explicit 0.
    ''' </summary>
    Private _Timeout As Integer

    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
        Get
            Return _Version
        End Get
        Set(value As Short)
            _Version = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
        Get
            Return _UEP
        End Get
        Set(value As U_EP)
            _UEP = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property InstanceGUID As String
        Get
            Return _InstanceGUID
        End Get
        Set(value As String)
            _InstanceGUID = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(4)> Friend Property OPCItems() As String()
        Get
            Return _OPCItems
        End Get
        Set(value As String())
            _OPCItems = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(5)> Friend Property Timeout() As Integer
        Get
            Return _Timeout
        End Get
        Set(value As Integer)
            _Timeout = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy U_EP wrapper as in Sync_Read_Tags. Assigning it makes the credentials appear on
    ''' the wire under tag 2.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") : Exit Property
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) : Exit Property
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
''' <summary>
''' Carries only version, credentials and an instance identifier, with no item list. The items must
''' come from state the receiver keeps under that InstanceGUID.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Get_Read_OPC_Items
    Private _Version As Short
    Private _UEP As U_EP
    Private _InstanceGUID As String

    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
        Get
            Return _Version
        End Get
        Set(value As Short)
            _Version = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
        Get
            Return _UEP
        End Get
        Set(value As U_EP)
            _UEP = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property InstanceGUID As String
        Get
            Return _InstanceGUID
        End Get
        Set(value As String)
            _InstanceGUID = value
        End Set
    End Property

    ''' <summary>
    ''' Same UEP pass-through as the other request classes. Reading it yields an empty string while
    ''' UEP is Nothing.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") : Exit Property
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) : Exit Property
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
''' <summary>
''' Reports success through a string Result rather than a Boolean. What counts as success is decided
''' by whoever sets and checks it.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Connected_Nodes
    Private _Result As String
    Private _ErrorString As String
    ''' <summary>
    ''' Node names arrive as a plain string array. If no nodes were sent, protobuf-net may hand back
    ''' Nothing instead of an empty array.
    ''' </summary>
    Private _Nodes() As String
    <ProtoBuf.ProtoMember(1)> Friend Property Result As String
        Get
            Return _Result
        End Get
        Set(value As String)
            _Result = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
        Get
            Return _ErrorString
        End Get
        Set(value As String)
            _ErrorString = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property Nodes() As String()
        Get
            Return _Nodes
        End Get
        Set(value As String())
            _Nodes = value
        End Set
    End Property
End Class
''' <summary>
''' Reply to an OPC item read: per-item values plus a parallel-looking QualityAsInt array. The class
''' does not check that the two arrays have the same length.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Read_OPCItems_Results
    Private _Result As String
    Private _ErrorString As String
    Private _OASValues() As OAS_Value
    ''' <summary>
    ''' Qualities travel as raw integers, so any mapping to quality states lives outside this class.
    ''' </summary>
    Private _QualityAsInt() As Integer
    <ProtoBuf.ProtoMember(1)> Friend Property Result As String
        Get
            Return _Result
        End Get
        Set(value As String)
            _Result = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
        Get
            Return _ErrorString
        End Get
        Set(value As String)
            _ErrorString = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property OASValues() As OAS_Value()
        Get
            Return _OASValues
        End Get
        Set(value As OAS_Value())
            _OASValues = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(4)> Friend Property QualityAsInt() As Integer()
        Get
            Return _QualityAsInt
        End Get
        Set(value As Integer())
            _QualityAsInt = value
        End Set
    End Property
End Class
''' <summary>
''' Unlike the Result-string replies, this one uses a Boolean Success. The values and timestamps
''' come as strings, so the reader must parse them and pick the format and culture to use.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Get_Tag_Values_Result
    Private _Success As Boolean
    Private _ErrorString As String
    Private _ValuesAsStrings() As String
    Private _TimestampsAsStrings() As String
    Private _Qualities() As Boolean

    ''' <summary>
    ''' False is the protobuf default and is not written, so a failure reply is encoded only by the
    ''' absence of this field. Absence and an explicit False read back the same way.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
        Get
            Return _Success
        End Get
        Set(value As Boolean)
            _Success = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
        Get
            Return _ErrorString
        End Get
        Set(value As String)
            _ErrorString = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property ValuesAsStrings() As String()
        Get
            Return _ValuesAsStrings
        End Get
        Set(value As String())
            _ValuesAsStrings = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(4)> Friend Property TimestampsAsStrings() As String()
        Get
            Return _TimestampsAsStrings
        End Get
        Set(value As String())
            _TimestampsAsStrings = value
        End Set
    End Property
    ''' <summary>
    ''' Qualities here are Booleans, not the integers used by Read_OPCItems_Results, so the two
    ''' reply types cannot share quality-handling code without a conversion.
    ''' </summary>
    <ProtoBuf.ProtoMember(5)> Friend Property Qualities() As Boolean()
        Get
            Return _Qualities
        End Get
        Set(value As Boolean())
            _Qualities = value
        End Set
    End Property
End Class
''' <summary>
''' Browse request naming a driver and, optionally, a program. GetABTags is a switch the receiver
''' reads to decide what to browse.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class AB_Browse
    Private _Version As Short
    Private _UEP As U_EP
    Private _DriverName As String
    Private _GetABTags As Boolean
    Private _ProgramName As String

    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
        Get
            Return _Version
        End Get
        Set(value As Short)
            _Version = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
        Get
            Return _UEP
        End Get
        Set(value As U_EP)
            _UEP = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property DriverName As String
        Get
            Return _DriverName
        End Get
        Set(value As String)
            _DriverName = value
        End Set
    End Property
    ''' <summary>
    ''' Since False is not written on the wire, a sender that leaves this unset and one that sets it
    ''' to False produce the same bytes.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)> Friend Property GetABTags As Boolean
        Get
            Return _GetABTags
        End Get
        Set(value As Boolean)
            _GetABTags = value
        End Set
    End Property
    ''' <summary>
    ''' A Nothing ProgramName is simply not written, so the receiver sees Nothing and must choose
    ''' its own default scope.
    ''' </summary>
    <ProtoBuf.ProtoMember(5)> Friend Property ProgramName As String
        Get
            Return _ProgramName
        End Get
        Set(value As String)
            _ProgramName = value
        End Set
    End Property

    ''' <summary>
    ''' Lazy credential wrapper, identical in behaviour to the other request classes. Setting it
    ''' builds UEP when it is Nothing.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") : Exit Property
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) : Exit Property
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
''' <summary>
''' Browse reply: a success flag, an error text, and a nested array of AB_Browse_Tag messages, each
''' serialized as its own sub-message under tag 3.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class AB_Browse_Result
    Private _Success As Boolean
    Private _ErrorString As String
    Private _ABTags As AB_Browse_Tag()

    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
        Get
            Return _Success
        End Get
        Set(value As Boolean)
            _Success = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
        Get
            Return _ErrorString
        End Get
        Set(value As String)
            _ErrorString = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property ABTags As AB_Browse_Tag()
        Get
            Return _ABTags
        End Get
        Set(value As AB_Browse_Tag())
            _ABTags = value
        End Set
    End Property
End Class
''' <summary>
''' One browse entry with three strings. The class keeps no rule linking ProgramAndTag to Tag, so
''' both are sent exactly as set.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class AB_Browse_Tag
    Private _ProgramAndTag As String
    Private _LogixType As String
    Private _Tag As String

    ''' <summary>
    ''' Tag numbers restart at 1 inside this nested type, which is correct for protobuf because each
    ''' message has its own numbering.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)> Friend Property ProgramAndTag As String
        Get
            Return _ProgramAndTag
        End Get
        Set(value As String)
            _ProgramAndTag = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property LogixType As String
        Get
            Return _LogixType
        End Get
        Set(value As String)
            _LogixType = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property Tag As String
        Get
            Return _Tag
        End Get
        Set(value As String)
            _Tag = value
        End Set
    End Property
End Class
''' <summary>
''' Write request: item names under tag 4 and values under tag 5. Nothing here checks that the two
''' arrays line up, so a length mismatch passes through serialization without any error.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Set_Write_OPC_Items
    Private _Version As Short
    Private _UEP As U_EP
    Private _InstanceGUID As String
    Private _OPCItems() As String
    Private _OASValues() As OAS_Value
    Private _Timeout As Integer

    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
        Get
            Return _Version
        End Get
        Set(value As Short)
            _Version = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
        Get
            Return _UEP
        End Get
        Set(value As U_EP)
            _UEP = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property InstanceGUID As String
        Get
            Return _InstanceGUID
        End Get
        Set(value As String)
            _InstanceGUID = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(4)> Friend Property OPCItems() As String()
        Get
            Return _OPCItems
        End Get
        Set(value As String())
            _OPCItems = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(5)> Friend Property OASValues() As OAS_Value()
        Get
            Return _OASValues
        End Get
        Set(value As OAS_Value())
            _OASValues = value
        End Set
    End Property
    ''' <summary>
    ''' Timeout is tag 6 here but tag 5 in Set_Read_OPC_Items, so code that handles both must not
    ''' assume a shared layout.
    ''' </summary>
    <ProtoBuf.ProtoMember(6)> Friend Property Timeout() As Integer
        Get
            Return _Timeout
        End Get
        Set(value As Integer)
            _Timeout = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy UEP wrapper. Assigning credentials after the arrays changes nothing about the wire
    ''' order, which follows tag numbers.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") : Exit Property
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) : Exit Property
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
''' <summary>
''' Write reply: a string Result, an error text, and integer qualities. No values come back, unlike
''' Read_OPCItems_Results.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Write_OPCItems_Results
    Private _Result As String
    Private _ErrorString As String
    Private _QualityAsInt() As Integer
    <ProtoBuf.ProtoMember(1)> Friend Property Result As String
        Get
            Return _Result
        End Get
        Set(value As String)
            _Result = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
        Get
            Return _ErrorString
        End Get
        Set(value As String)
            _ErrorString = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property QualityAsInt() As Integer()
        Get
            Return _QualityAsInt
        End Get
        Set(value As Integer())
            _QualityAsInt = value
        End Set
    End Property
End Class
''' <summary>
''' Single-value reply wrapper used where one OAS_Value is returned with a Result string and an
''' error text.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Result_OASValue
    Private _Result As String
    Private _ErrorString As String
    Private _OASValue As OAS_Value
    <ProtoBuf.ProtoMember(1)> Friend Property Result As String
        Get
            Return _Result
        End Get
        Set(value As String)
            _Result = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
        Get
            Return _ErrorString
        End Get
        Set(value As String)
            _ErrorString = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property OASValue As OAS_Value
        Get
            Return _OASValue
        End Get
        Set(value As OAS_Value)
            _OASValue = value
        End Set
    End Property
End Class
''' <summary>
''' Same as Result_OASValue plus credentials under tag 4, which lets the reply itself carry a U_EP,
''' with the same lazy wrapper properties.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Result_OASValue_with_U_EP
    Private _Result As String
    Private _ErrorString As String
    Private _OASValue As OAS_Value
    Private _UEP As U_EP

    <ProtoBuf.ProtoMember(1)> Friend Property Result As String
        Get
            Return _Result
        End Get
        Set(value As String)
            _Result = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
        Get
            Return _ErrorString
        End Get
        Set(value As String)
            _ErrorString = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property OASValue As OAS_Value
        Get
            Return _OASValue
        End Get
        Set(value As OAS_Value)
            _OASValue = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(4)> Friend Property UEP As U_EP
        Get
            Return _UEP
        End Get
        Set(value As U_EP)
            _UEP = value
        End Set
    End Property

    ''' <summary>
    ''' Reading returns an empty string while UEP is Nothing. Setting builds UEP as in the request
    ''' classes, so it also causes tag 4 to be written.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") : Exit Property
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) : Exit Property
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
''' <summary>
''' Array form of Result_OASValue. A Nothing or empty OASValues produces no tag-3 bytes at all.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Result_OASValues
    Private _Result As String
    Private _ErrorString As String
    Private _OASValues() As OAS_Value
    <ProtoBuf.ProtoMember(1)> Friend Property Result As String
        Get
            Return _Result
        End Get
        Set(value As String)
            _Result = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
        Get
            Return _ErrorString
        End Get
        Set(value As String)
            _ErrorString = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property OASValues() As OAS_Value()
        Get
            Return _OASValues
        End Get
        Set(value As OAS_Value())
            _OASValues = value
        End Set
    End Property
End Class

''' <summary>
''' Array form of Result_OASValue_with_U_EP, with values under tag 3 and credentials under tag 4,
''' matching that single-value layout so both can be handled alike.
''' </summary>
<Serializable>
<ProtoBuf.ProtoContract>
Friend Class Result_OASValues_with_U_EP
    Private _Result As String
    Private _ErrorString As String
    Private _OASValues() As OAS_Value
    Private _UEP As U_EP

    <ProtoBuf.ProtoMember(1)> Friend Property Result As String
        Get
            Return _Result
        End Get
        Set(value As String)
            _Result = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
        Get
            Return _ErrorString
        End Get
        Set(value As String)
            _ErrorString = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(3)> Friend Property OASValues() As OAS_Value()
        Get
            Return _OASValues
        End Get
        Set(value As OAS_Value())
            _OASValues = value
        End Set
    End Property
    <ProtoBuf.ProtoMember(4)> Friend Property UEP As U_EP
        Get
            Return _UEP
        End Get
        Set(value As U_EP)
            _UEP = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through to UEP.UserName. Reading never creates UEP, but writing does, so only
    ''' assignment adds credentials to the reply.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") : Exit Property
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            ' As in the other classes, a first EncryptedPassword assignment builds U_EP with an
            ' empty first argument, and a later UserName assignment fills it in.
            If UEP Is Nothing Then UEP = New U_EP("", value) : Exit Property
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
