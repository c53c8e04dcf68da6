''' <summary>
''' Holds one tag's node, name, value, timestamp and state as bindable data: each property setter
''' stores its field, then raises PropertyChanged with that property's name so a bound view
''' refreshes just that field. TagList holds these objects in an observable collection, which
''' reports added and removed items while each item reports its own edits.
''' </summary>
Public Class TagStatus
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Enum TagState
        OFFLINE = 0
        BAD = 1
        Good = 2
    End Enum

    Dim m_NetworkNode As String
    Dim m_TagName As String
    Dim m_Value As String
    Dim m_TimeStamp As String
    ''' <summary>
    ''' Status is kept as an Integer and converted to and from TagState, so a new object starts at
    ''' 0, which is OFFLINE.
    ''' </summary>
    Dim m_TagState As Integer

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal info As String)
        ' Listeners match on this string, so it must equal the property name exactly; with no
        ' subscribers RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Fields are set directly, so no PropertyChanged fires here, and Value and TimeStamp stay
    ''' Nothing.
    ''' </summary>
    Public Sub New(NetworkNode As String, TagName As String)
        m_NetworkNode = NetworkNode
        m_TagName = TagName
    End Sub

    Public Property NetworkNode As String
        Get
            Return m_NetworkNode
        End Get
        Set(value As String)
            m_NetworkNode = value
            NotifyPropertyChanged("NetworkNode")
        End Set
    End Property

    Public Property TagName As String
        Get
            Return m_TagName
        End Get
        Set(value As String)
            m_TagName = value
            NotifyPropertyChanged("TagName")
        End Set
    End Property

    Public Property Status As TagState
        Get
            Return m_TagState
        End Get
        Set(value As TagState)
            m_TagState = value
            NotifyPropertyChanged("Status")
        End Set
    End Property

    Public Property Value As String
        Get
            Return m_Value
        End Get
        Set(value As String)
            m_Value = value
            NotifyPropertyChanged("Value")
        End Set
    End Property

    Public Property TimeStamp As String
        Get
            Return m_TimeStamp
        End Get
        Set(value As String)
            m_TimeStamp = value
            NotifyPropertyChanged("TimeStamp")
        End Set
    End Property
End Class

Public Class TagList
    Inherits ObjectModel.ObservableCollection(Of TagStatus)
End Class
