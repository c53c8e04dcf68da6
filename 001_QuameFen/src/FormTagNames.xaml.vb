' A modal picker that lists the tags given to the constructor; a double-click or OK stores the
' selected tag in TagToObtain and closes with DialogResult True.
Imports MahApps.Metro
Imports Xceed.Wpf.Toolkit

Public Class FormTagNames
    ''' <summary>
    ''' Stays empty unless a selection is confirmed, so callers should read it only after ShowDialog
    ''' returns True.
    ''' </summary>
    Friend TagToObtain As String = ""
    Sub New(NewListOfTags As ArrayList)

        InitializeComponent()

        For Each Tag As String In NewListOfTags
            AlarmNodesListView.Items.Add(Tag)
        Next
    End Sub

    Private Sub AddItemDoubleClick(Sender As Object, e As MouseButtonEventArgs)
        ' With nothing selected, a double-click is ignored silently, unlike OK, which warns.
        If (Not AlarmNodesListView.SelectedItem Is Nothing) Then
            TagToObtain = AlarmNodesListView.SelectedItem.ToString()
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If Not AlarmNodesListView.SelectedItem Is Nothing Then
            TagToObtain = AlarmNodesListView.SelectedItem.ToString()
        Else
            Xceed.Wpf.Toolkit.MessageBox.Show("Tag is not selected.", "Error", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' DialogResult is left unset, so ShowDialog returns False.
        Me.Close()
    End Sub

End Class
