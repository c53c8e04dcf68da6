Imports System.ComponentModel

''' <summary>
''' Holds one alarm group name and tells bound listeners through INotifyPropertyChanged whenever the
''' name is assigned.
''' </summary>
Public Class ClassAlarmGroup
    Implements INotifyPropertyChanged
    Private _AlarmGroupName As String
    Property AlarmGroupName() As String
        Get
            Return _AlarmGroupName
        End Get
        Set(value As String)
            _AlarmGroupName = value
            ' Raised on every assignment, even when the value is unchanged, and carries the
            ' property name so a binding refreshes only this field.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlarmGroupName"))
        End Set
    End Property
    Event PropertyChanged As PropertyChangedEventHandler _
                  Implements INotifyPropertyChanged.PropertyChanged
    Public Sub New()
    End Sub
    Public Sub New(ByVal NewAlarmGroupdName As String)
        Me.AlarmGroupName = NewAlarmGroupdName
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlarmGroupName"))
    End Sub

End Class
