Imports System.Windows
Imports System.Windows.Controls
''' <summary>
''' Modal tag-entry dialog. OK makes ShowDialog return True, and Cancel closes with no result, which
''' gives False.
''' </summary>
Public Class dlgAddTag

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub dlgAddTag_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Moves keyboard focus to the tag box once the window has loaded, so the user can start
        ' typing at once.
        tbTag.Focus()
    End Sub
End Class
