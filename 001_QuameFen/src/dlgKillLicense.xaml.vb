''' <summary>
''' First confirmation of a license move. The caller fills labelEmail and asks the engine for the
''' kill code only when ShowDialog returns True.
''' </summary>
Public Class dlgKillLicense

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

End Class
