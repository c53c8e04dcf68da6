Imports System.ComponentModel

''' <summary>
''' Holds one LDCNode name for data binding and raises PropertyChanged with that property's name
''' whenever it is assigned.
''' </summary>
Public Class ClassLDCNode
    Implements INotifyPropertyChanged
    Private _LDCNode As String
    Property LDCNode() As String
        Get
            Return _LDCNode
        End Get
        Set(value As String)
            _LDCNode = value
            ' Every assignment notifies listeners, even if the value did not change.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LDCNode"))
        End Set
    End Property
    Event PropertyChanged As PropertyChangedEventHandler _
                  Implements INotifyPropertyChanged.PropertyChanged
    Public Sub New()
    End Sub
    Public Sub New(ByVal NewLDCNode As String)
        Me.LDCNode = NewLDCNode
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LDCNode"))
    End Sub
End Class
