''' <summary>
''' Holds a single string that the Friend constructor sets and that the ox property reads and
''' replaces through the shared m_FileName field.
''' </summary>
Public Class FileName
    Private m_FileName As String

    Public Property ox As String
        Get
            Return Me.m_FileName
        End Get
        Set(value As String)
            Me.m_FileName = Value
        End Set
    End Property

    Friend Sub New(ByVal FileName As String)
        Me.m_FileName = FileName
    End Sub

End Class
