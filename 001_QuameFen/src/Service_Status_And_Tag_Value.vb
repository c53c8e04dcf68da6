Imports ProtoBuf

''' <summary>
''' Reply record that pairs a read outcome (Success, ErrorString) with the value in two forms, as
''' text and as a FENREVEL_Value, plus Quality, Runtime, a license text and two system-error flags.
''' The nine stored fields are tagged for protobuf-net in order 1 to 9.
''' Service_Status_And_Tag_Value_Timestamp repeats this numbering and these types exactly and adds a
''' tenth field.
''' </summary>
<Serializable()>
<ProtoContract>
Friend Class [Service_Status_And_Tag_Value]

    Private _Success As Boolean
    <ProtoMember(1)>
    Friend Property [Success] As Boolean
        Get
            Return Me._Success
        End Get
        Set(ByVal value As Boolean)
            Me._Success = value
        End Set
    End Property
    Private _ErrorString As String
    <ProtoMember(2)>
    Friend Property ErrorString As String
        Get
            Return Me._ErrorString
        End Get
        Set(ByVal value As String)
            Me._ErrorString = value
        End Set
    End Property
    Private _ValueAsString As String
    ''' <summary>
    ''' Nothing here keeps ValueAsString and ValueAsFENREVELValue in agreement, so a sender may fill
    ''' either or both and a reader should not assume one implies the other.
    ''' </summary>
    <ProtoMember(3)>
    Friend Property [ValueAsString] As String
        Get
            Return Me._ValueAsString
        End Get
        Set(ByVal value As String)
            Me._ValueAsString = value
        End Set
    End Property
    Private _ValueAsFENREVELValue As FENREVEL_Value
    <ProtoMember(4)>
    Friend Property [ValueAsFENREVELValue] As FENREVEL_Value
        Get 'Added for FENREVEL
            Return Me._ValueAsFENREVELValue
        End Get
        Set(ByVal value As FENREVEL_Value) 'Added for FENREVEL
            Me._ValueAsFENREVELValue = value
        End Set
    End Property
    Private _Quality As Boolean
    ''' <summary>
    ''' Quality, Runtime and both system-error flags start False on a new object, so a flag that was
    ''' never set cannot be told apart from one set to False.
    ''' </summary>
    <ProtoMember(5)>
    Friend Property [Quality] As Boolean
        Get
            Return Me._Quality
        End Get
        Set(ByVal value As Boolean)
            Me._Quality = value
        End Set
    End Property

    Private _Runtime As Boolean
    <ProtoMember(6)>
    Friend Property [Runtime] As Boolean
        Get
            Return Me._Runtime
        End Get
        Set(ByVal value As Boolean)
            Me._Runtime = value
        End Set
    End Property

    Private _LicenseString As String
    <ProtoMember(7)>
    Friend Property [LicenseString] As String
        Get
            Return Me._LicenseString
        End Get
        Set(ByVal value As String)
            Me._LicenseString = value
        End Set
    End Property

    ''' <summary>
    ''' The two system-error flags are independent fields, and no code in this class derives one
    ''' from the other.
    ''' </summary>
    Private _SystemErrorHasOccurredAndNotRead As Boolean 'Not By Default But Can Be By Service.
    <ProtoMember(8)>
    Friend Property [SystemErrorHasOccurredAndNotRead] As Boolean
        Get
            Return Me._SystemErrorHasOccurredAndNotRead
        End Get
        Set(ByVal value As Boolean)
            Me._SystemErrorHasOccurredAndNotRead = value
        End Set
    End Property

    Private _SystemErrorExists As Boolean 'Not By Default But Can Be By Service.
    <ProtoMember(9)>
    Friend Property [SystemErrorExists] As Boolean
        Get
            Return Me._SystemErrorExists
        End Get
        Set(ByVal value As Boolean)
            Me._SystemErrorExists = value
        End Set
    End Property

End Class
