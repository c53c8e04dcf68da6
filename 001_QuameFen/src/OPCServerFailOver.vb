''' <summary>
''' Holds a pair of strings, a primary and a backup. They are set either through the two-argument
''' constructor or afterward through the properties, and neither value is checked, so both may be
''' Nothing or empty.
''' </summary>
Public Class OPCServerFailOver

    Private _Primary As String
    Private _Backup As String

    Public Property Primary() As String
        Get
            Return _Primary
        End Get
        Set(ByVal value As String)
            _Primary = value
        End Set
    End Property

    Public Property Backup() As String
        Get
            Return _Backup
        End Get
        Set(ByVal value As String)
            _Backup = value
        End Set
    End Property


    Public Sub New()
    End Sub

    Public Sub New(ByVal NewPrimary As String, ByVal NewBackup As String)
        Primary = NewPrimary
        Backup = NewBackup

    End Sub
End Class
