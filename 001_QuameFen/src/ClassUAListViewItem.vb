''' <summary>
''' Holds the data for one list-view row about a variable: its name, node id, namespace,
''' description, data type and id type, all kept as plain strings. It does not implement
''' INotifyPropertyChanged, so a view bound to an item does not pick up edits made after the
''' binding. Each property just reads or writes its backing field with no checks, so empty or
''' Nothing values are kept as given.
''' </summary>
Public Class ClassUAListViewItem
    Private m_Variable As String
    Property Variable() As String
        Get
            Return m_Variable
        End Get
        Set(value As String)
            m_Variable = value
        End Set
    End Property
    Private m_NodeId As String
    Property NodeId() As String
        Get
            Return m_NodeId
        End Get
        Set(value As String)
            m_NodeId = value
        End Set
    End Property
    ''' <summary>
    ''' The namespace is stored as free text and is never parsed or checked against NodeId.
    ''' </summary>
    Private m_UANamespace As String
    Property UANamespace() As String
        Get
            Return m_UANamespace
        End Get
        Set(value As String)
            m_UANamespace = value
        End Set
    End Property
    Private m_Description As String
    Property Description() As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property
    Private m_DataType As String
    Property DataType() As String
        Get
            Return m_DataType
        End Get
        Set(value As String)
            m_DataType = value
        End Set
    End Property
    Private m_IdType As String
    Property IdType() As String
        Get
            Return m_IdType
        End Get
        Set(value As String)
            m_IdType = value
        End Set
    End Property
End Class
