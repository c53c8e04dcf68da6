' A MetroWindow dialog that edits one DataRouteTag: a destination tag, then either a source tag to
' copy from or a literal source value with a data type, plus a delay time. Assigning
' DataRouteField fills the controls through UpdateFields. OK checks the input, builds a new
' DataRouteTag into the backing field and sets DialogResult, so the caller reads DataRouteField
' after ShowDialog returns True. Both browse buttons open a TagBrowser that is kept in
' ColTagBrowseDataRoute per network node and remote SCADA host pair, and copy the chosen name into
' their text box. Set parentMainWindow and the two FENREVELEngine fields before browsing, since
' they build the cache key and configure new browsers.
Imports System.Windows
Imports System.Windows.Threading
Imports MahApps.Metro.Controls
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports QuameFen.DataRouteTag
Imports Newtonsoft.Json.Linq
Imports System.ServiceModel
Imports System.Threading
Imports FENREVEL_DriverLibrary

Public Class FormDataRouteField

    Inherits MetroWindow

    ''' <summary>
    ''' Handed to each TagBrowser this dialog creates; browsers taken from the cache keep whatever
    ''' window they were created with.
    ''' </summary>
    Friend parentMainWindow As MainWindow

    Private m_DataRouteField As DataRouteTag
    Private m_NumberOfElements As Integer

    Friend StoredProcedureLogging As Boolean = False
    ''' <summary>
    ''' Together with FENREVELEngineRemoteSCADAHost this forms the TagBrowser cache key; an empty
    ''' host means a new browser gets no remote SCADA node selected.
    ''' </summary>
    Friend FENREVELEngineNetworkNode As String = ""
    Friend FENREVELEngineRemoteSCADAHost As String = ""

    ''' <summary>
    ''' The setter pushes the value into the controls at once, so assign it before showing the
    ''' dialog; the getter returns the object rebuilt by OK, or the assigned one if the dialog was
    ''' cancelled.
    ''' </summary>
    Property DataRouteField As DataRouteTag

        Get
            Return m_DataRouteField
        End Get
        Set(value As DataRouteTag)
            m_DataRouteField = value
            UpdateFields()
        End Set
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        ' Checks run in order (destination, then source tag only in source-tag mode, then delay
        ' time); the first failure shows a message and returns with the dialog still open.
        If tbDestinationTag.Text = "" Then
            MessageBox.Show("Please enter a Destination Tag to write to", "Destination Tag Missing", MessageBoxButton.OK,
                             MessageBoxImage.Information)
            Return
        End If

        If cbUseSourceTag.IsChecked Then

            If tbSourceTag.Text = "" Then
                MessageBox.Show("Please specify a Source Tag to obtain the value from", "Source Tag Missing", MessageBoxButton.OK,
                             MessageBoxImage.Information)
                Return
            End If

            ' Stops a route from writing a tag's value back into the same tag.
            If tbSourceTag.Text = tbDestinationTag.Text Then
                MessageBox.Show("The Destination Tag cannot be the same as the Source Tag", "Recursive Error", MessageBoxButton.OK,
                             MessageBoxImage.Information)
                Return
            End If

        End If

        If Not IsNumeric(tbDelayTime.Text) Then
            MessageBox.Show("Please enter a numeric value for delay time", "Delay Time", MessageBoxButton.OK,
                             MessageBoxImage.Information)
            Return
        End If

        ' With nothing selected in the list the data type is stored as an empty string; otherwise
        ' the selected item's Content text is used.
        Dim SourceDataType As String = ""
        If lbDataType.SelectedValue IsNot Nothing Then
            SourceDataType = lbDataType.SelectedValue.Content.ToString
        End If

        ' Both the source tag and the source value text are saved whatever the mode, so the field
        ' hidden by the current mode keeps its old text.
        m_DataRouteField = New DataRouteTag(tbDestinationTag.Text, cbUseSourceTag.IsChecked.Value, tbSourceTag.Text,
                                    SourceDataType, tbSourceValue.Text, Convert.ToDouble(tbDelayTime.Text))

        ' Setting DialogResult closes the window and makes ShowDialog return True.
        Me.DialogResult = True

    End Sub
    ''' <summary>
    ''' Both the compact and the spaced spelling of multi-word types are accepted, so "Unsigned
    ''' Integer" and "UnsignedInteger" both select index 7. Any other name, including empty, clears
    ''' the selection. The indices must match the order of the list items.
    ''' </summary>
    Private Sub UpdateFields()

        tbDestinationTag.Text = m_DataRouteField.DestinationTag
        ' The Checked and Unchecked handlers, and so the layout switch, run only when this
        ' assignment actually changes the state.
        cbUseSourceTag.IsChecked = m_DataRouteField.UseSourceTag
        tbSourceTag.Text = m_DataRouteField.SourceTag
        tbSourceValue.Text = m_DataRouteField.SourceValue
        tbDelayTime.Text = m_DataRouteField.DelayTime.ToString

        Select Case m_DataRouteField.SourceDataType
            Case "Double"
                lbDataType.SelectedIndex = 0
            Case "Single"
                lbDataType.SelectedIndex = 1
            Case "SByte"
                lbDataType.SelectedIndex = 2
            Case "Byte"
                lbDataType.SelectedIndex = 3
            Case "ShortInteger", "Short Integer"
                lbDataType.SelectedIndex = 4
            Case "UnsignedShortInteger", "Unsigned Short Integer"
                lbDataType.SelectedIndex = 5
            Case "Integer"
                lbDataType.SelectedIndex = 6
            Case "UnsignedInteger", "Unsigned Integer"
                lbDataType.SelectedIndex = 7
            Case "LongInteger", "Long Integer"
                lbDataType.SelectedIndex = 8
            Case "UnsignedLongInteger", "Unsigned Long Integer"
                lbDataType.SelectedIndex = 9
            Case "Boolean"
                lbDataType.SelectedIndex = 10
            Case "String"
                lbDataType.SelectedIndex = 11
            Case Else
                lbDataType.SelectedIndex = -1
        End Select
    End Sub

    ''' <summary>
    ''' Closing without setting DialogResult makes ShowDialog return False and leaves the stored
    ''' DataRouteTag as it was.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
    Private Sub cbUseSourceTag_Checked(sender As Object, e As RoutedEventArgs) Handles cbUseSourceTag.Checked
        UseSourceTagChanged()
    End Sub
    Private Sub cbUseSourceTag_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbUseSourceTag.Unchecked
        UseSourceTagChanged()
    End Sub
    ''' <summary>
    ''' Controls are Hidden, not Collapsed, so they keep their space. The data type row height is
    ''' therefore set to 0 in tag mode and 262 in value mode to show or remove the list.
    ''' </summary>
    Private Sub UseSourceTagChanged()

        If cbUseSourceTag.IsChecked Then

            label_Source.Content = "Source Tag"
            tbSourceTag.Visibility = Visibility.Visible
            btnBrowseSourceTag.Visibility = Visibility.Visible
            tbSourceValue.Visibility = Visibility.Hidden
            lbDataType.Visibility = Visibility.Hidden
            label_SourceDataType.Visibility = Visibility.Hidden
            SourceDataTypeRow.Height = New GridLength(0)

        Else

            label_Source.Content = "Source Value"
            tbSourceTag.Visibility = Visibility.Hidden
            btnBrowseSourceTag.Visibility = Visibility.Hidden
            tbSourceValue.Visibility = Visibility.Visible
            lbDataType.Visibility = Visibility.Visible
            label_SourceDataType.Visibility = Visibility.Visible
            SourceDataTypeRow.Height = New GridLength(262)

        End If

    End Sub

    Private Sub btnBrowseDestinationTag_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnBrowseDestinationTag.Click

        Dim _TagName As String
        Dim _TagBrowser As TagBrowser

        ' For example, node "N1" with no host gives the key "N1_+_". Each pair gets one browser
        ' that both browse buttons share.
        Dim CacheName = FENREVELEngineNetworkNode & "_+_" & FENREVELEngineRemoteSCADAHost

        If ColTagBrowseDataRoute.Contains(CacheName) Then

            _TagBrowser = ColTagBrowseDataRoute.Item(CacheName)

        Else

            _TagBrowser = New TagBrowser()
            _TagBrowser.Init()
            _TagBrowser.parentMainWindow = parentMainWindow
            _TagBrowser.EnableAddMultipleTags(False, False)
            _TagBrowser.FENREVELEngineNetworkNode = FENREVELEngineNetworkNode
            _TagBrowser.FENREVELEngineRemoteSCADAHost = FENREVELEngineRemoteSCADAHost

            ' The node, and the remote host when one is given, are only filled in if Init left the
            ' node combo box empty.
            If _TagBrowser.ComboBoxNetworkNodes.Text = "" Then

                _TagBrowser.ComboBoxNetworkNodes.Text = FENREVELEngineNetworkNode
                _TagBrowser.SelectNetworkNode()

                If FENREVELEngineRemoteSCADAHost <> "" Then
                    _TagBrowser.ComboBoxRemoteSCADANodes.Text = FENREVELEngineRemoteSCADAHost
                    _TagBrowser.SelectRemoteSCADANode()
                End If

            End If

            ColTagBrowseDataRoute.Add(CacheName, _TagBrowser)

        End If

        ' Resets the flags so that a result left over from an earlier use of a cached browser is
        ' not read.
        _TagBrowser.Done = False
        _TagBrowser.OKSelected = False

        _TagBrowser.ShowDialog()

        ' ShowDialog returns when the browser window closes; this loop then waits on the UI
        ' thread, in 100 ms sleeps, until the browser sets Done.
        While Not _TagBrowser.Done
            Thread.Sleep(100)
        End While

        If _TagBrowser.OKSelected Then

            ' A Nothing or empty name gets the same message; only a non-empty name is written to
            ' the destination box.
            _TagName = _TagBrowser.TextBoxTag.Text
            If _TagName Is Nothing Then
                MessageBox.Show("Invalid Tag Name", "Tag was blank", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                If _TagName = "" Then
                    MessageBox.Show("Invalid Tag Name", "Tag was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                Else

                    tbDestinationTag.Text = _TagName

                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Works like the destination browse but fills tbSourceTag. It uses the same cache key, so it
    ''' opens the same TagBrowser instance.
    ''' </summary>
    Private Sub btnBrowseSourceTag_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnBrowseSourceTag.Click

        Dim _TagName As String
        Dim _TagBrowser As TagBrowser

        Dim CacheName = FENREVELEngineNetworkNode & "_+_" & FENREVELEngineRemoteSCADAHost

        If ColTagBrowseDataRoute.Contains(CacheName) Then

            _TagBrowser = ColTagBrowseDataRoute.Item(CacheName)

        Else

            _TagBrowser = New TagBrowser()
            _TagBrowser.Init()
            _TagBrowser.parentMainWindow = parentMainWindow
            _TagBrowser.EnableAddMultipleTags(False, False)
            _TagBrowser.FENREVELEngineNetworkNode = FENREVELEngineNetworkNode
            _TagBrowser.FENREVELEngineRemoteSCADAHost = FENREVELEngineRemoteSCADAHost

            If _TagBrowser.ComboBoxNetworkNodes.Text = "" Then

                _TagBrowser.ComboBoxNetworkNodes.Text = FENREVELEngineNetworkNode
                _TagBrowser.SelectNetworkNode()

                If FENREVELEngineRemoteSCADAHost <> "" Then
                    _TagBrowser.ComboBoxRemoteSCADANodes.Text = FENREVELEngineRemoteSCADAHost
                    _TagBrowser.SelectRemoteSCADANode()
                End If

            End If

            ColTagBrowseDataRoute.Add(CacheName, _TagBrowser)

        End If

        _TagBrowser.Done = False
        _TagBrowser.OKSelected = False

        _TagBrowser.ShowDialog()

        While Not _TagBrowser.Done
            Thread.Sleep(100)
        End While

        If _TagBrowser.OKSelected Then

            _TagName = _TagBrowser.TextBoxTag.Text
            If _TagName Is Nothing Then
                MessageBox.Show("Invalid Tag Name", "Tag was blank", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                If _TagName = "" Then
                    MessageBox.Show("Invalid Tag Name", "Tag was blank", MessageBoxButton.OK, MessageBoxImage.Error)
                Else

                    tbSourceTag.Text = _TagName

                End If
            End If

        End If


    End Sub

End Class
