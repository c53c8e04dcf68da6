Imports System.ComponentModel

''' <summary>
''' Holds a SecTag name for use in bound lists, with an event that only the constructor raises.
''' </summary>
Public Class ClassSecTag
    Implements INotifyPropertyChanged
    Private _SecTagName As String
    Property SecTagName() As String
        Get
            Return _SecTagName
        End Get
        Set(value As String)
            ' This setter raises no PropertyChanged, so a later assignment does not notify bound
            ' views.
            _SecTagName = value
        End Set
    End Property
    Event PropertyChanged As PropertyChangedEventHandler _
                  Implements INotifyPropertyChanged.PropertyChanged
    Public Sub New()
    End Sub
    Public Sub New(ByVal NewSecTagName As String)
        Me.SecTagName = NewSecTagName
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SecTagName"))
    End Sub
End Class
