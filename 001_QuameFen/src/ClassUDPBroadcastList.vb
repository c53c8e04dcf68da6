' Holds one broadcast name as a bindable list item; the auto-property raises no notification
' itself, and only the one-argument constructor raises PropertyChanged.
Imports System.ComponentModel

Public Class ClassUDPBroadcastList
    Implements INotifyPropertyChanged

    Public Property UDPBroadcastName As String
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
    End Sub

    Public Sub New(NewUDPBroadcastName As String)
        Me.UDPBroadcastName = NewUDPBroadcastName
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UDPBroadcastName"))
    End Sub

End Class
