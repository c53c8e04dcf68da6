' Handles the buttons and load event of a WPF dialog: OK sets DialogResult to True and closes, so
' ShowDialog returns True, while Cancel only closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class dlgNetworkSelect

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        'close window
        Me.DialogResult = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' DialogResult is not set here, so ShowDialog returns False.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        'close window
        Me.Close()

    End Sub

    Private Sub dlgNetworkSelect_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'set the focus on the first control
        Me.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
    End Sub
End Class
