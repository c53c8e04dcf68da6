''' <summary>
''' Shows a block of text the user may edit. Its callers copy tbInfo.Text to the clipboard when
''' ShowDialog returns True, so the OK button is labelled for that.
''' </summary>
Public Class dlgDisplayInfo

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
