''' <summary>
''' Progress log of a version update. PropertyForm appends a line per download, extraction and
''' upload step to TextBox_DebugText.
''' </summary>
Public Class Window_DebugText

    ''' <summary>
    ''' Keeps the newest line in view as lines are appended.
    ''' </summary>
    Private Sub TextBox_DebugText_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles TextBox_DebugText.TextChanged
        TextBox_DebugText.ScrollToEnd()
    End Sub

End Class
