Imports System.ComponentModel

''' <summary>
''' Holds a UDP receive entry name as a string for binding, with an event that only the constructor
''' raises.
''' </summary>
Public Class ClassUDPReceiveList
    Implements INotifyPropertyChanged
    Private _UDPReceiveName As String
    Property UDPReceiveName() As String
        Get
            Return _UDPReceiveName
        End Get
        Set(value As String)
            ' Assignment here sends no PropertyChanged notification.
            _UDPReceiveName = value
        End Set
    End Property
    Event PropertyChanged As PropertyChangedEventHandler _
                  Implements INotifyPropertyChanged.PropertyChanged
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The Integer argument is converted to its decimal text when it is stored, so New(5) sets
    ''' UDPReceiveName to "5".
    ''' </summary>
    Public Sub New(ByVal NewUDPReceiveName As Integer)
        Me.UDPReceiveName = NewUDPReceiveName
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UDPReceiveName"))
    End Sub

End Class
