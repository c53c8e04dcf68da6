''' <summary>
''' Asks for the serial number that electronic activation sends to the licence service. The caller
''' reads tbSerialNumber.Text when ShowDialog returns True.
''' </summary>
Public Class dlgSerialNumber

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' DialogResult stays unset here, so ShowDialog returns False.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub dlgSerialNumber_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        tbSerialNumber.Focus()
    End Sub

End Class
