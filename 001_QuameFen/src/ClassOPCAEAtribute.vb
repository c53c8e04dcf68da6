' Holds one string attribute value and implements INotifyPropertyChanged so that data-binding code
' can subscribe to its change notifications.
Imports System.ComponentModel

''' <summary>
''' For OPC Connection Window for the Datagrid
''' </summary>

Public Class ClassOPCAEAtribute

    Implements INotifyPropertyChanged

    Private _OPCAEAttribute As String

    ''' <summary>
    ''' Assigning through this property does not raise PropertyChanged. Only the parameterized
    ''' constructor raises it.
    ''' </summary>
    Public Property OPCAEAttribute As String
        Get
            Return _OPCAEAttribute
        End Get
        Set(ByVal value As String)
            _OPCAEAttribute = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(ByVal NewAttribute As String)
        OPCAEAttribute = NewAttribute
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OPCAEAttribute"))
    End Sub

End Class
