' Dialog code-behind that enables OK only while the text box holds text and returns a true result
' on OK.
Imports System.Windows

Public Class FormCreateDirectory

    Private Sub TextBoxDirectoryToCreate_TextChanged(sender As Object, e As EventArgs) Handles TextBoxDirectoryToCreate.TextChanged
        ButtonOK.IsEnabled = (TextBoxDirectoryToCreate.Text <> "")
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        ' In WPF, setting DialogResult closes the window and makes ShowDialog return True.
        DialogResult = True
    End Sub

End Class
