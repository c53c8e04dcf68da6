Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Modal dialog. OK sets DialogResult True. Cancel closes it without a result, so ShowDialog
''' returns False.
''' </summary>
Public Class dlgAddAttribute

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub brnCancel_Click(sender As Object, e As RoutedEventArgs) Handles brnCancel.Click
        Me.Close()
    End Sub
End Class
