Imports System.Windows
Imports System.Windows.Controls
''' <summary>
''' Yes/No confirmation dialog. Yes makes ShowDialog return True, and No closes without setting a
''' result, so it returns False.
''' </summary>
Public Class dlgApplyChanges

    Private Sub btnYes_Clcike(sender As Object, e As RoutedEventArgs) Handles btnYes.Click
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnNo_Click(sender As Object, e As RoutedEventArgs) Handles btnNo.Click
        Me.Close()
    End Sub
End Class
