' Dialog that collects a UDP receive port, putting focus in the port box on load; OK closes it
' with a True DialogResult, and Cancel just closes it.
Imports System.Windows

Public Class AddUDPReceiveGroup

#Region "DialogBox"
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        ' The caller of ShowDialog reads this True to know OK was chosen.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        Me.Close()
    End Sub

#End Region


    'Main window load event
    Private Sub AddUDPBroadcastGroup_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        '*** Set the focus
        textBoxPort.Focus()
    End Sub
End Class
