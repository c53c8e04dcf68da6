Imports System.ComponentModel

''' <summary>
''' Wraps one alarm node name as a bindable object that raises PropertyChanged whenever the name is
''' assigned.
''' </summary>
Public Class ClassAlarmNode
    Implements INotifyPropertyChanged
    Private _AlarmNode As String

    Property AlarmNode() As String
        Get
            Return _AlarmNode
        End Get
        Set(value As String)
            _AlarmNode = value
            ' Fires on every set, including a repeat of the same string, so bound controls redraw
            ' each time.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlarmNode"))
        End Set
    End Property
    Event PropertyChanged As PropertyChangedEventHandler _
                  Implements INotifyPropertyChanged.PropertyChanged
    Public Sub New()
    End Sub
    Public Sub New(ByVal NewAlarmNode As String)
        Me.AlarmNode = NewAlarmNode
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlarmNode"))
    End Sub
End Class
