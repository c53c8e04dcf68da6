Imports System.Windows
Imports System.Windows.Forms

Partial Public Class AddUDPBroadcastGroup

    ''' <summary>
    ''' Only this handler sets DialogResult, so ShowDialog returns True only after OK.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        'close window
        Me.DialogResult = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Without DialogResult set, ShowDialog returns False.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        'close window
        Me.Close()

    End Sub

    Private Sub AddUDPBroadcastGroup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'put the initial focus on the first textbox
        textBoxIPAddress.Focus()
    End Sub
End Class
