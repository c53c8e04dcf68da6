' Code-behind for a second WPF dialog that reports OK or Cancel to its caller through
' DialogResult.
Imports System.Windows

Public Class dlgWriteTag

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        DialogResult = True
        Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub dlgWriteTag_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' After loading, keyboard focus moves to the first element in tab order, so the user can
        ' type without clicking first.
        MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.First))
    End Sub

End Class
