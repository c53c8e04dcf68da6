' Code-behind for a WPF dialog whose OK and Cancel buttons decide what ShowDialog returns to the
' caller.
Imports System.Windows

Public Class dlgLogin

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        DialogResult = True
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Closing without setting DialogResult makes ShowDialog return False, so cancelling reads
        ' as a decline.
        Close()
    End Sub

    Private Sub dlgLogin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.First))

    End Sub

End Class
