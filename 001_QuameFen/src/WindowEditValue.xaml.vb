''' <summary>
''' Logica di interazione per WindowEditValue.xaml
''' </summary>
Public Class WindowEditValue

    ''' <summary>
    ''' Setting DialogResult to True makes ShowDialog return True to the caller.
    ''' </summary>
    Private Sub BthOK_Click(sender As Object, e As RoutedEventArgs) Handles bthOK.Click
        DialogResult = True
        Me.Close()
    End Sub


    ''' <summary>
    ''' DialogResult stays unset, so ShowDialog returns False.
    ''' </summary>
    Private Sub BthCancel_Click(sender As Object, e As RoutedEventArgs) Handles bthCancel.Click
        Me.Close()
    End Sub
End Class
