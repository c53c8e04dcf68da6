' Edits one logged database field (its name, data type, text length, insert-only flag and ordered
' tag list) in a dialog window. A caller either sets DBField, which fills the controls through
' UpdateFields, or sets Tagname and then NumberOfElements, which seeds the tag list and expands an
' array tag into one entry per element. Tags are picked through a TagBrowser dialog that is cached
' per network node and remote host. Array paths such as "Tank.Value[3]" are expanded the same way
' in both tag paths. OK validates the inputs, builds a new TagLoggingParameter into m_DBField and
' sets DialogResult, so the caller reads the result back through DBField.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class FormDBField
    Inherits MahApps.Metro.Controls.MetroWindow


    ''' <summary>
    ''' Handed on to each newly created TagBrowser so the browser can reach the main window.
    ''' </summary>
    Friend parentMainWindow As MainWindow


    ''' <summary>
    ''' Holds the field being edited on the way in, and is replaced by a freshly built
    ''' TagLoggingParameter when OK succeeds.
    ''' </summary>
    Private m_DBField As TagLoggingParameter

    ''' <summary>
    ''' Element count used by UpdateNumberOfElements to expand an array tag; values of 1 or less
    ''' mean a single tag.
    ''' </summary>
    Private m_NumberOfElements As Integer

    ''' <summary>
    ''' When True, localCleanDBFieldName returns the tag text unchanged, so the auto-filled field
    ''' name is not sanitised.
    ''' </summary>
    Friend StoredProcedureLogging As Boolean = False

    Private m_FieldName As String

    Private m_TagName As String

    ''' <summary>
    ''' Node and host together form the cache key for the tag browser, and they also seed an empty
    ''' browser's node and host selections.
    ''' </summary>
    Friend FENREVELEngineNetworkNode As String = ""
    Friend FENREVELEngineRemoteSCADAHost As String = ""

    ''' <summary>
    ''' Setting this pushes the whole parameter into the controls, so the form's controls must
    ''' already exist.
    ''' </summary>
    Public Property DBField As TagLoggingParameter
        Get
            Return m_DBField
        End Get
        Set(ByVal value As TagLoggingParameter)

            m_DBField = value
            UpdateFields()
        End Set

    End Property

    Public Property FieldName As String
        Get
            Return m_FieldName
        End Get
        Set(ByVal value As String)
            ' Unlike Tagname, this setter also shows the value in the field name box.
            m_FieldName = value
            tbFieldName.Text = m_FieldName

        End Set

    End Property

    ''' <summary>
    ''' Set Tagname first: the setter immediately runs UpdateNumberOfElements, which reads m_TagName
    ''' and adds it to the tag list.
    ''' </summary>
    Public Property NumberOfElements
        Get
            Return m_NumberOfElements
        End Get
        Set(ByVal value)
            m_NumberOfElements = value
            UpdateNumberOfElements()
        End Set

    End Property

    ''' <summary>
    ''' Only stores the name; nothing is shown until NumberOfElements is set.
    ''' </summary>
    Public Property Tagname As String
        Get
            Return m_TagName
        End Get
        Set(ByVal value As String)
            m_TagName = value

        End Set

    End Property


    ''' <summary>
    ''' Validation stops at the first failure with a message, leaving DialogResult unset so the
    ''' dialog stays open.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Sized from the list count, so an empty list yields a zero-length array rather than
        ' Nothing.
        Dim localTags(lbTagParameter.Items.Count - 1) As String
        Dim i As Integer

        'Save return parameters
        If tbFieldName.Text = "" Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Please enter a Field Name", "Field Name", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If


        If Not IsNumeric(tbTextLength.Text) Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Please enter a numeric value for text length", "Text Length", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        ' An empty tag list is allowed only after the user confirms with Yes.
        If lbTagParameter.Items.Count < 1 Then
            If Xceed.Wpf.Toolkit.MessageBox.Show("You are defining a field without a tag." & vbCrLf & vbCrLf & "Add the field without a tag?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' User chooses Yes.

            Else
                ' User chooses No.
                ' Exit the method.
                Exit Sub
            End If


        End If


        For i = 0 To lbTagParameter.Items.Count - 1
            localTags(i) = CStr(lbTagParameter.Items(i))
        Next

        Dim dataTypeString As String
        Dim selectedDataType As String = ""
        ' SelectedValue is read as a list item whose Content text names the type; with no
        ' selection the empty string falls to Case Else.
        If Not (lbDataType.SelectedValue Is Nothing) Then selectedDataType = lbDataType.SelectedValue.Content.ToString
        ' Maps the list's display text to the stored type string, which UpdateFields maps back to
        ' a list index. For example, "Date / Time" becomes "Date/Time", and any unmatched text
        ' becomes "Double".
        Select Case selectedDataType
            Case "Double Float"
                dataTypeString = "Double"
            Case "Boolean"
                dataTypeString = "Boolean"
            Case "Integer"
                dataTypeString = "Integer"
            Case "String"
                dataTypeString = "String"
            Case "Char"
                dataTypeString = "String"
            Case "NChar"
                dataTypeString = "NChar"
            Case "Varchar"
                dataTypeString = "Varchar"
            Case "NVarchar"
                dataTypeString = "NVarchar"
            Case "Date / Time"
                dataTypeString = "Date/Time"
            Case "Single Float"
                dataTypeString = "Single"
            Case "Long Integer"
                dataTypeString = "Long"
            Case "Short Integer"
                dataTypeString = "Short"
            Case "SByte"
                dataTypeString = "SByte"
            Case "Byte"
                dataTypeString = "SByte"
            Case Else
                dataTypeString = "Double"
        End Select


        ' Conversion can fail even though IsNumeric passed. For example "1e3" is numeric to
        ' IsNumeric but Convert.ToInt32 rejects it, so the entry is refused.
        Dim stringLen As Integer = 100

        Try
            stringLen = Convert.ToInt32(tbTextLength.Text)
        Catch ex As Exception
            Xceed.Wpf.Toolkit.MessageBox.Show("Please enter a whole number for text length", "Text Length", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End Try

        ' The tag order in the list box is kept in the saved array, which is why the move up and
        ' down buttons matter.
        m_DBField = New TagLoggingParameter(tbFieldName.Text, dataTypeString, CBool(cbInsertOnly.IsChecked), stringLen, localTags)

        ' Save the new configuration parameters 
        DialogResult = True

    End Sub

    ''' <summary>
    ''' Appends the parameter's tags to whatever the list already holds; it does not clear the list
    ''' first.
    ''' </summary>
    Private Sub UpdateFields()
        tbFieldName.Text = m_DBField.FieldName
        tbTextLength.Text = m_DBField.StringLen
        cbInsertOnly.IsChecked = m_DBField.InsertOnly

        ' The indices assume the data type list order Double, Boolean, Integer, Date/Time, Single,
        ' Long, Short, SByte, String, NChar, Varchar, NVarchar (0 to 11). An unknown type clears
        ' the selection (-1).
        Select Case m_DBField.DataTypeString
            Case "Double"
                lbDataType.SelectedIndex = 0
            Case "Boolean"
                lbDataType.SelectedIndex = 1
            Case "Integer"
                lbDataType.SelectedIndex = 2
            Case "Date/Time"
                lbDataType.SelectedIndex = 3
            Case "Single"
                lbDataType.SelectedIndex = 4
            Case "Long"
                lbDataType.SelectedIndex = 5
            Case "Short"
                lbDataType.SelectedIndex = 6
            Case "SByte"
                lbDataType.SelectedIndex = 7
            Case "Byte"
                lbDataType.SelectedIndex = 7
            Case "String"
                lbDataType.SelectedIndex = 8
            Case "Char"
                lbDataType.SelectedIndex = 8
            Case "NChar"
                lbDataType.SelectedIndex = 9
            Case "Varchar"
                lbDataType.SelectedIndex = 10
            Case "NVarchar"
                lbDataType.SelectedIndex = 11
            Case Else
                lbDataType.SelectedIndex = -1
        End Select


        If Not (m_DBField.TagParameter Is Nothing) Then

            For Each tagParam As Object In m_DBField.TagParameter
                lbTagParameter.Items.Add(tagParam)
            Next
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()

    End Sub

    ''' <summary>
    ''' Opens a tag browser and adds the chosen tag, or all elements of an array tag, to the list.
    ''' It also auto-fills the field name when that is still empty.
    ''' </summary>
    Private Sub btnAddTag_Click(sender As Object, e As RoutedEventArgs) Handles btnAddTag.Click

        Dim tempTag As TagBrowser

        ' Reuses one browser per node and host pair, so a browser's earlier navigation is kept
        ' between openings.
        Dim tempTagNodeRTU As String = FENREVELEngineNetworkNode & "_+_" & FENREVELEngineRemoteSCADAHost

        If ColTagBrowseDBField.Contains(tempTagNodeRTU) Then
            tempTag = CType(ColTagBrowseDBField.Item(tempTagNodeRTU), TagBrowser)

        Else

            ' A new browser is configured once, before it is cached: single-tag selection, the
            ' parent window, and this dialog's node and host.
            tempTag = New TagBrowser
            tempTag.Init()

            tempTag.parentMainWindow = Me.parentMainWindow

            tempTag.EnableAddMultipleTags(False, False)

            tempTag.FENREVELEngineNetworkNode = FENREVELEngineNetworkNode
            tempTag.FENREVELEngineRemoteSCADAHost = FENREVELEngineRemoteSCADAHost

            ' Only an empty node box is seeded; the remote SCADA node is selected only when a host
            ' is set.
            If tempTag.ComboBoxNetworkNodes.Text = "" Then
                tempTag.ComboBoxNetworkNodes.Text = Me.FENREVELEngineNetworkNode
                tempTag.SelectNetworkNode()
                If Not (Me.FENREVELEngineRemoteSCADAHost = "") Then
                    tempTag.ComboBoxRemoteSCADANodes.Text = Me.FENREVELEngineRemoteSCADAHost
                    tempTag.SelectRemoteSCADANode()
                End If
            End If

            ColTagBrowseDBField.Add(tempTagNodeRTU, tempTag)

        End If

        ' Both flags are reset on every opening, so a cached browser's earlier result is not read
        ' as the new one.
        tempTag.Done = False
        tempTag.OKSelected = False

        tempTag.ShowDialog()

        ' Polls every 100 ms until the browser reports Done, after ShowDialog has returned.
        While tempTag.Done = False
            System.Threading.Thread.Sleep(100) 'wait for user to select Tag
        End While

        If tempTag.OKSelected Then
            Dim tagPath As String = tempTag.TextBoxTag.Text

            If tagPath Is Nothing Then Exit Sub

            Dim numberOfElements As Integer = 1
            Dim startingElement As Integer = 0
            Dim localTagPath As String = tagPath

            ' The browser's element count is honoured only for paths containing "Value[" with a
            ' numeric count; a failed conversion leaves 1.
            If (tagPath.Contains("Value[")) AndAlso IsNumeric(tempTag.TextBoxNumberOfElements.Text) Then
                Try
                    numberOfElements = Convert.ToInt32(tempTag.TextBoxNumberOfElements.Text)
                Catch
                End Try
            End If
            ' Splits the path at its last "[". For "Tank.Value[3]", localTagPath becomes
            ' "Tank.Value[", and "3]" loses its last character to give startingElement 3. If
            ' parsing fails, startingElement stays 0.
            If numberOfElements > 1 Then
                Dim i As Integer = tagPath.LastIndexOf("[")
                localTagPath = tagPath.Remove(i + 1)
                Dim tempNodeString As String = tagPath.Remove(0, i + 1)
                tempNodeString = tempNodeString.Remove(tempNodeString.Length - 1)
                Try
                    startingElement = Convert.ToInt32(tempNodeString)
                Catch ex As Exception

                End Try

            End If

            If numberOfElements > 1 Then

                ' With a count of 4 starting at 3, this adds "Tank.Value[3]" through
                ' "Tank.Value[6]". Entries already in the list are skipped silently.
                For i As Integer = startingElement To numberOfElements + startingElement - 1

                    Dim arrayTagString As String = localTagPath & i.ToString & "]"
                    Dim Duplicate As Boolean = False
                    For Each item In Me.lbTagParameter.Items


                        If item = arrayTagString Then
                            Duplicate = True
                            Exit For
                        End If
                    Next

                    If Duplicate Then

                    Else
                        Try

                            lbTagParameter.Items.Add(arrayTagString)
                        Catch
                        End Try
                    End If
                Next
            Else

                ' Check if the tag is already in the list
                For Each item In Me.lbTagParameter.Items


                    ' A single tag that is already listed is rejected with a message. Empty text
                    ' skips this check and is added as "(blank)".
                    If item = tempTag.TextBoxTag.Text Then
                        If Not (tempTag.TextBoxTag.Text = "") Then
                            Xceed.Wpf.Toolkit.MessageBox.Show("Tag Must be unique to add to list", "Duplicate Tags with same name are not allowed", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If
                    End If
                Next

                Try
                    If tempTag.TextBoxTag.Text = "" Then

                        lbTagParameter.Items.Add("(blank)")
                    Else

                        lbTagParameter.Items.Add(tempTag.TextBoxTag.Text)
                    End If
                Catch ex As Exception
                    Xceed.Wpf.Toolkit.MessageBox.Show("Invalid Tag Name", "Tag was not added", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End Try
            End If

            ' The warning label shows whenever more than one tag is listed.
            If lbTagParameter.Items.Count > 1 Then
                LabelMultipleTagsWarning.Visibility = Visibility.Visible
            Else
                LabelMultipleTagsWarning.Visibility = Visibility.Collapsed
            End If
            ' Fills an empty field name from the tag text with spaces disallowed, e.g.
            ' "Line1.Temp-A" becomes "Line1_Temp_A".
            If (tbFieldName.Text = "") Then
                tbFieldName.Text = localCleanDBFieldName(tempTag.TextBoxTag.Text, False)
            End If


        End If


    End Sub

    ''' <summary>
    ''' Does nothing when no tag is selected.
    ''' </summary>
    Private Sub btnRemoveTag_Click(sender As Object, e As RoutedEventArgs) Handles btnRemoveTag.Click
        If Not (lbTagParameter.SelectedItem Is Nothing) Then
            lbTagParameter.Items.Remove(lbTagParameter.SelectedItem)
        End If

    End Sub

    ''' <summary>
    ''' Index 0 and no selection (-1) both fail the test, so the top item never moves. The item is
    ''' removed and reinserted one place higher.
    ''' </summary>
    Private Sub btnMoveUp_Click(sender As Object, e As RoutedEventArgs) Handles btnMoveUp.Click

        Dim SelectedIndex As Int16 = CShort(lbTagParameter.SelectedIndex)

        If SelectedIndex > 0 Then
            Dim NewIndex As Int16 = CShort(SelectedIndex - 1)

            Dim SelectedItem As String = CStr(lbTagParameter.SelectedItem)
            lbTagParameter.Items.RemoveAt(SelectedIndex)

            lbTagParameter.Items.Insert(NewIndex, SelectedItem)

        End If

    End Sub

    Private Sub btnMoveDown_Click(sender As Object, e As RoutedEventArgs) Handles btnMoveDown.Click

        Dim SelectedIndex As Int16 = CShort(lbTagParameter.SelectedIndex)

        ' Excludes no selection (-1) and the last item, so the insert at index + 1 always stays
        ' within the list.
        If SelectedIndex < lbTagParameter.Items.Count - 1 And SelectedIndex > -1 Then
            Dim NewIndex As Int16 = CShort(SelectedIndex + 1)

            Dim SelectedItem As String = CStr(lbTagParameter.SelectedItem)
            lbTagParameter.Items.RemoveAt(SelectedIndex)

            lbTagParameter.Items.Insert(NewIndex, SelectedItem)

        End If

    End Sub

    ''' <summary>
    ''' Turns a tag path into a database column name. Empty input gives "". Stored-procedure mode,
    ''' already-quoted names ([..], "..", `..`) and aggregate expressions such as "AVG(" pass
    ''' through unchanged.
    ''' </summary>
    Private Function localCleanDBFieldName(ByVal SourceFieldName As String, ByVal AllowSpaces As Boolean) As String
        ' returns a clean db field name

        Dim upperCaseName As String

        If SourceFieldName = "" Then
            localCleanDBFieldName = ""
            Exit Function
        End If


        If StoredProcedureLogging Then
            localCleanDBFieldName = SourceFieldName
            Exit Function
        End If

        'Is string already in brackets?
        If (SourceFieldName.StartsWith("[") And SourceFieldName.EndsWith("]")) Or (SourceFieldName.StartsWith("""") And SourceFieldName.EndsWith("""")) Or (SourceFieldName.StartsWith("`") And SourceFieldName.EndsWith("`")) Then
            localCleanDBFieldName = SourceFieldName

            Exit Function
        End If

        ' The aggregate check is case-insensitive because it compares an upper-cased copy; the
        ' original text is what gets returned.
        upperCaseName = SourceFieldName.ToUpper

        If upperCaseName.Contains("(") Then
            If (
                upperCaseName.StartsWith("AVG(") Or
                upperCaseName.StartsWith("MIN(") Or
                upperCaseName.StartsWith("MAX(") Or
                upperCaseName.StartsWith("SUM(") Or
                upperCaseName.StartsWith("COUNT(") Or
                upperCaseName.StartsWith("STDEV(") Or
                upperCaseName.StartsWith("STDEVP(") Or
                upperCaseName.StartsWith("VAR(") Or
                upperCaseName.StartsWith("VARP(") Or
                upperCaseName.StartsWith("COUNT_BIG(") Or
                upperCaseName.StartsWith("GROUPING(") Or
                upperCaseName.StartsWith("GROUPING_ID(") Or
                upperCaseName.StartsWith("CHECKSUM_AGG(")) Then
                localCleanDBFieldName = SourceFieldName

                Exit Function
            End If
        End If

        Dim localFieldName As String = SourceFieldName

        Dim localReturnString As String

        ' A 200-character name keeps its last 128 characters, or its first 128 when it contains
        ' "DirectOPC_".
        If localFieldName.Length > 128 Then 'limit db field names to 128 characters to maintain SQL 2000 compatibility
            If localFieldName.Contains("DirectOPC_") Then ' if the fieldname contains "DirectOPC" use the left 128 characters, else use the right 128
                localFieldName = localFieldName.Substring(0, 128)
            Else
                localFieldName = localFieldName.Substring(localFieldName.Length - 128, 128)
            End If
        End If


        Dim ModifiedName As Boolean = False
        Dim FieldNameChars As Char() = localFieldName.ToCharArray
        For B = 0 To FieldNameChars.GetLength(0) - 1
            ' Every character outside 0-9, A-Z and a-z becomes "_" (spaces are kept when allowed).
            ' A leading digit also becomes "_", so "1abc" gives "_abc". A new string is built only
            ' when something changed.
            If FieldNameChars(B) < "0"c Or (FieldNameChars(B) > "9"c And FieldNameChars(B) < "A"c) Or (FieldNameChars(B) > "Z"c And FieldNameChars(B) < "a"c) Or FieldNameChars(B) > "z"c Then 'only allow alphanumeric characters
                If Not (AllowSpaces AndAlso FieldNameChars(B) = " "c) Then 'keep spaces when they are allowed
                    FieldNameChars(B) = "_"c
                    ModifiedName = True
                End If
            ElseIf B = 0 AndAlso FieldNameChars(B) < "A"c Then
                FieldNameChars(B) = "_"c
                ModifiedName = True
            End If
        Next
        If ModifiedName Then
            localFieldName = New String(FieldNameChars)
        End If
        localReturnString = localFieldName

        localCleanDBFieldName = localReturnString


    End Function

    ''' <summary>
    ''' Seeds the tag list from m_TagName and m_NumberOfElements, and sets the field name box to the
    ''' raw tag name without cleaning.
    ''' </summary>
    Private Sub UpdateNumberOfElements()

        Dim tagStr As String = m_TagName

        tbFieldName.Text = tagStr
        ' The tag is always appended first. The array branch clears it again, and the single
        ' branch may remove it as a duplicate.
        lbTagParameter.Items.Add(tagStr)

        Dim numberOfElements As Integer = m_NumberOfElements
        Dim startingElement As Integer = 0

        Dim localTagPath As String = tagStr

        ' Expansion needs both a "Value[" path and a count above 1. Otherwise the count is forced
        ' to 1, so the single-tag branch runs.
        If (tbFieldName.Text.Contains("Value[")) AndAlso numberOfElements > 1 Then
            lbTagParameter.Items.Clear()
            Dim i As Integer = tagStr.LastIndexOf("[")
            localTagPath = tagStr.Remove(i + 1)
            Dim tempNodeString As String = tagStr.Remove(0, i + 1)
            tempNodeString = tempNodeString.Remove(tempNodeString.Length - 1)
            Try
                startingElement = Convert.ToInt32(tempNodeString)
            Catch ex As Exception

            End Try

        Else
            numberOfElements = 1
        End If

        If numberOfElements > 1 Then

            For i As Integer = startingElement To numberOfElements + startingElement - 1

                Dim arrayTagString As String = localTagPath & i.ToString & "]"
                Dim Duplicate As Boolean = False
                For Each item In Me.lbTagParameter.Items


                    If item = arrayTagString Then
                        Duplicate = True
                        Exit For
                    End If
                Next

                If Duplicate Then

                Else
                    Try

                        lbTagParameter.Items.Add(arrayTagString)
                    Catch
                    End Try
                End If
            Next
        Else

            Dim item As Object
            Dim itemIndex As Integer = 0

            ' Check if the tag is already in the list; the last entry is the tag added above, and
            ' it is taken out again when the caller had already listed the tag
            For Each item In Me.lbTagParameter.Items


                ' Only entries before the last are compared, so the just-added tag never matches
                ' itself. If an earlier entry equals it, the appended copy is removed.
                If itemIndex < lbTagParameter.Items.Count - 1 AndAlso item = Me.tbFieldName.Text Then
                    lbTagParameter.Items.RemoveAt(lbTagParameter.Items.Count - 1)
                    Exit For
                End If
                itemIndex += 1
            Next

            Try

                ' Rewrites the last entry with the tag name, or "(blank)" when the name is empty.
                If tbFieldName.Text = "" Then

                    lbTagParameter.Items(lbTagParameter.Items.Count - 1) = "(blank)"
                Else

                    lbTagParameter.Items(lbTagParameter.Items.Count - 1) = tbFieldName.Text
                End If
            Catch ex As Exception
                Xceed.Wpf.Toolkit.MessageBox.Show("Invalid Tag Name", "Tag was not added", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
        End If
        If lbTagParameter.Items.Count > 1 Then
            LabelMultipleTagsWarning.Visibility = Visibility.Visible
        Else
            LabelMultipleTagsWarning.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Keeps the multiple-tags warning in step whenever the list selection changes.
    ''' </summary>
    Private Sub LbTagParameter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbTagParameter.SelectionChanged

        If lbTagParameter.Items.Count > 1 Then
            LabelMultipleTagsWarning.Visibility = Visibility.Visible
        Else
            LabelMultipleTagsWarning.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' SelectionChanged can fire during XAML loading before tbTextLength is assigned, hence the
    ''' Nothing check.
    ''' </summary>
    Private Sub lbDataType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbDataType.SelectionChanged
        If Not (tbTextLength Is Nothing) Then
            ' Indices 8 to 11 are the text types (String, NChar, Varchar, NVarchar), the only ones
            ' for which a text length is shown.
            If lbDataType.SelectedIndex >= 8 Then
                label_Copy1.Visibility = Visibility.Visible
                tbTextLength.Visibility = Visibility.Visible
            Else
                label_Copy1.Visibility = Visibility.Collapsed
                tbTextLength.Visibility = Visibility.Collapsed

            End If

        End If
    End Sub

    ''' <summary>
    ''' Moves keyboard focus to the first focusable control when the window opens, so typing can
    ''' start at once.
    ''' </summary>
    Private Sub FormDBField_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
    End Sub
End Class
