Imports System.IO
Imports System.Windows.Threading
Imports ProtoBuf
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "List selection"

    ''' <summary>
    ''' The list item whose properties the form shows, or Nothing.
    ''' </summary>
    Private m_LVItemLoaded As ListViewItem

    ''' <summary>
    ''' The selection handler of the list: shows the selected item's properties through
    ''' LoadSelectedGroupItem, as TV_SelectedItemChanged does for a group item of the tree. Call
    ''' sites select an item in code and then call this too, so an item already shown under the
    ''' same name is not loaded twice.
    ''' </summary>
    Private Sub LVItemSelected() Handles LV.SelectionChanged
        Dim mySelectedItem As ListViewItem = TryCast(LV.SelectedItem, ListViewItem)
        If mySelectedItem Is Nothing Then
            m_LVItemLoaded = Nothing
            Exit Sub
        End If
        Dim myItemName As String = CStr(mySelectedItem.Tag)
        If m_TagSelected AndAlso mySelectedItem Is m_LVItemLoaded AndAlso myItemName = m_LastSelectedTagName Then Exit Sub

        If LoadSelectedGroupItem(myItemName, False, "LVItemSelected") Then m_LVItemLoaded = mySelectedItem
    End Sub

#End Region

#Region "Page closed"

    Private m_PageClosed As Boolean = False

    ''' <summary>
    ''' A tab switch unloads the page too, and MainWindow rebinds its tab list on every tab added or
    ''' closed, which unloads and reloads the page shown. Whether the page's tab is gone is known
    ''' only once that has settled, so the check waits until the dispatcher is idle.
    ''' </summary>
    Private Sub PropertyForm_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Dispatcher.BeginInvoke(New Action(AddressOf CloseIfTabRemoved), DispatcherPriority.ApplicationIdle)
    End Sub

    ''' <summary>
    ''' Tears the page down once its tab has left MainWindow's tab control: stops the timers, clears
    ''' the form, closes the service clients and the windows the page opened. A page only hidden
    ''' by a tab switch keeps running. MainWindow calls it for a closed tab that was not shown,
    ''' whose page gets no Unloaded.
    ''' </summary>
    Friend Sub CloseIfTabRemoved()
        If m_PageClosed OrElse IsLoaded OrElse parentMainWindow Is Nothing Then Exit Sub
        Dim PageTab As TabItem = Nothing
        Dim Element As DependencyObject = Me
        While Element IsNot Nothing AndAlso PageTab Is Nothing
            Element = LogicalTreeHelper.GetParent(Element)
            PageTab = TryCast(Element, TabItem)
        End While
        If PageTab Is Nothing OrElse parentMainWindow.tabDynamic.Items.Contains(PageTab) Then Exit Sub

        m_PageClosed = True
        CloseProperties()
        For Each Client As IOPCWCF In {m_OPCWCF, m_OPCWCFForGetStatus, m_OPCWCFForGetTagValue, m_OPCWCFForWatchWindow}
            CloseService(Client)
        Next
        m_OPCWCF = Nothing
        m_OPCWCFForGetStatus = Nothing
        m_OPCWCFForGetTagValue = Nothing
        m_OPCWCFForWatchWindow = Nothing
        ' The watch window polls through this page's client, which is closed above.
        If WatchWindow IsNot Nothing AndAlso WatchWindow.IsLoaded Then WatchWindow.Close()
        If m_Window_DebugText IsNot Nothing Then m_Window_DebugText.Close()
    End Sub

#End Region

#Region "System error button"

    ''' <summary>
    ''' Runs before MainWindow's LaunchSystemErrors (attached later with AddHandler), which opens the
    ''' System Errors page on the node, relay host and licence-host port copied here. On the System
    ''' Errors page itself the button refreshes the errors.
    ''' </summary>
    Private Sub btnShapeSystemError_Click(sender As Object, e As RoutedEventArgs) Handles btnShapeSystemError.Click
        LastSelectedNetworkNodeForSystemErrors = m_SelectedNetworkNode
        LastRemoteSCADAHostNameSelectedForSystemErrors = m_RemoteSCADAHostNameSelected
        LastSelectedAsLicenseHost = SetAsLicenseHost
        If ConfigurationType = ConfigType.SystemErrors Then
            RefreshSystemErrors()
        End If
    End Sub

#End Region

#Region "Tree and list helpers"

    ''' <summary>
    ''' Scrolls a tree element into view once layout has placed it; items are often created just
    ''' before the call.
    ''' </summary>
    Private Overloads Sub BringIntoView(fe As FrameworkElement)
        If fe Is Nothing Then Exit Sub
        Dispatcher.BeginInvoke(New Action(Sub() fe.BringIntoView()), DispatcherPriority.Loaded)
    End Sub

    ''' <summary>
    ''' Scrolls a group item into view by its header row. An expanded group is taller than the view,
    ''' and bringing the whole item into view could leave the header outside it.
    ''' </summary>
    Private Sub BringGroupIntoView(GroupItem As FrameworkElement)
        If GroupItem Is Nothing Then Exit Sub
        Dispatcher.BeginInvoke(New Action(
            Sub()
                Dim Header As FrameworkElement = Nothing
                Dim tvi As TreeViewItem = TryCast(GroupItem, TreeViewItem)
                If tvi IsNot Nothing AndAlso tvi.Template IsNot Nothing Then
                    Header = TryCast(tvi.Template.FindName("PART_Header", tvi), FrameworkElement)
                End If
                If Header IsNot Nothing Then
                    Header.BringIntoView()
                Else
                    GroupItem.BringIntoView()
                End If
            End Sub), DispatcherPriority.Loaded)
    End Sub

    ''' <summary>
    ''' Scrolls a root or search-result item of the tree into view by its header row.
    ''' </summary>
    Private Sub BringRootIntoView(RootItem As TreeViewItem)
        BringGroupIntoView(RootItem)
    End Sub

    ''' <summary>
    ''' The TreeViewItem that holds the element, or Nothing. Elements of a text flow are not
    ''' visuals, so they are walked up through their logical parents.
    ''' </summary>
    Private Shared Function VisualUpwardSearch(source As DependencyObject) As TreeViewItem
        While source IsNot Nothing AndAlso Not TypeOf source Is TreeViewItem
            If TypeOf source Is Visual OrElse TypeOf source Is Media3D.Visual3D Then
                source = VisualTreeHelper.GetParent(source)
            Else
                source = LogicalTreeHelper.GetParent(source)
            End If
        End While
        Return TryCast(source, TreeViewItem)
    End Function

#End Region

#Region "Tag value tab and driver interfaces"

    ''' <summary>
    ''' Same pattern as UpdateHiHiDriverInterfaces, for the tag's value.
    ''' </summary>
    Private Sub UpdateValueDriverInterfaces()
        Dim DriverInterfaceProp As New ClassProperty
        If ConfigurationType = ConfigType.Tags Then
            m_controls("Value_DriverInterface").Refresh()
            Dim psItem As String = m_controls("Value_ParameterSource").SelectedItem
            If psItem <> "Value" Then
                Dim diItem As String = m_controls("Value_DriverInterface").SelectedItem
                DriverInterfaceProp = m_controls("Value_DriverInterface").Prop
                m_controls("Value_DriverInterface").Prop = Refresh_DriverInterface(psItem, DriverInterfaceProp, diItem)
                m_controls("Value_DriverInterface").Refresh()
            End If
            If Not m_LoadingProperites Then
                PropValueChanged()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds a driver interface choice list for a parameter source: the interfaces whose type,
    ''' as GetProperties last read them, is that source. The list is the enum array of triples the
    ''' editors read (index, name, "1" on the selected one), and the current selection stays selected
    ''' when it is still in the list. Before any interfaces were read the property is returned as it
    ''' is.
    ''' </summary>
    Private Function Refresh_DriverInterface(ParameterSource As String, DriverInterfaceProp As ClassProperty, SelectedDriverInterface As String) As ClassProperty
        If m_DriverInterfaceNames Is Nothing OrElse m_DriverInterfaceTypes Is Nothing Then Return DriverInterfaceProp
        Dim Choices As New List(Of String)
        For i As Integer = 0 To Math.Min(m_DriverInterfaceNames.Length, m_DriverInterfaceTypes.Length) - 1
            If m_DriverInterfaceTypes(i).Replace("_x_", " ").Replace("_y_", "-") = ParameterSource Then
                Choices.Add(CStr(Choices.Count \ 3))
                Choices.Add(m_DriverInterfaceNames(i))
                If m_DriverInterfaceNames(i).Replace("_x_", " ").Replace("_y_", "-") = SelectedDriverInterface Then
                    Choices.Add("1")
                Else
                    Choices.Add("0")
                End If
            End If
        Next
        DriverInterfaceProp.PropValue = Choices.ToArray
        Return DriverInterfaceProp
    End Function

    ''' <summary>
    ''' ValueClick of "Value_ActualValue": the value box shows at most a few lines, so the whole
    ''' value opens in a window of its own.
    ''' </summary>
    Private Sub ShowFullValueText(Sender As Object, e As RoutedEventArgs)
        ShowFullText("Value", CType(Sender, FENREVELProp).LabelContent)
    End Sub

    ''' <summary>
    ''' ValueClick of "Value_Timestamp", as ShowFullValueText.
    ''' </summary>
    Private Sub ShowFullTimestampText(Sender As Object, e As RoutedEventArgs)
        ShowFullText("Timestamp", CType(Sender, FENREVELProp).LabelContent)
    End Sub

    Private Sub ShowFullText(Title As String, Text As String)
        Dim dlgDI As New dlgDisplayInfo
        dlgDI.Owner = Window.GetWindow(Me)
        dlgDI.Title = m_LastSelectedTagName & " " & Title
        dlgDI.tbInfo.Text = Text
        If dlgDI.ShowDialog() Then
            Clipboard.SetText(dlgDI.tbInfo.Text)
        End If
    End Sub

#End Region

#Region "Database tab"

    ''' <summary>
    ''' The description the service gave the "TableName" field, kept while the field is relabelled.
    ''' </summary>
    Private m_TableNameDescription As String

    ''' <summary>
    ''' PropValueChanged of "DBProvider" and called after an item loads. A file provider (the name
    ''' says File, Access, SQLite or CSV) takes the database as a file path, a server provider as a
    ''' database name, so the "Database" field is labelled for the provider chosen.
    ''' </summary>
    Private Sub UpdateDatabaseText()
        If m_controls Is Nothing OrElse Not m_controls.ContainsKey("DBProvider") OrElse Not m_controls.ContainsKey("Database") Then Exit Sub
        Dim Provider As String = m_controls("DBProvider").SelectedItem
        If Provider Is Nothing Then Provider = ""
        Dim IsFileDatabase As Boolean = False
        For Each FileProvider As String In {"File", "Access", "SQLite", "CSV"}
            If Provider.IndexOf(FileProvider, StringComparison.OrdinalIgnoreCase) >= 0 Then IsFileDatabase = True
        Next
        Dim DatabaseProp As ClassProperty = m_controls("Database").Prop
        If IsFileDatabase Then
            DatabaseProp.PropDescription = "Database File Path"
        Else
            DatabaseProp.PropDescription = "Database"
        End If
        m_controls("Database").Prop = DatabaseProp
        m_controls("Database").Refresh()
    End Sub

    ''' <summary>
    ''' PropValueChanged of "StoredProcedureLogging" (data logging) and "UseStoredProcedure"
    ''' (recipes), and called after an item loads. While a stored procedure is used, the
    ''' "TableName" field holds the procedure's name and is labelled so.
    ''' </summary>
    Private Sub UpdateTableNameText()
        If m_controls Is Nothing OrElse Not m_controls.ContainsKey("TableName") Then Exit Sub
        Dim UseStoredProcedure As Boolean = False
        For Each FlagName As String In {"StoredProcedureLogging", "UseStoredProcedure"}
            If m_controls.ContainsKey(FlagName) Then
                Try
                    If CBool(m_controls(FlagName).Prop.PropValue) Then UseStoredProcedure = True
                Catch ex As Exception
                End Try
            End If
        Next
        Dim TableNameProp As ClassProperty = m_controls("TableName").Prop
        If m_TableNameDescription Is Nothing Then m_TableNameDescription = TableNameProp.PropDescription
        If UseStoredProcedure Then
            TableNameProp.PropDescription = "Stored Procedure Name"
        Else
            TableNameProp.PropDescription = m_TableNameDescription
        End If
        m_controls("TableName").Prop = TableNameProp
        m_controls("TableName").Refresh()
    End Sub

#End Region

#Region "Data Route groups"

    ''' <summary>
    ''' Adds the data route named in the "Name" field on the server, as AddRecipeGroup does for a
    ''' recipe. Returns True only when the server answers "Success".
    ''' </summary>
    Private Function AddDataRouteGroup() As Boolean
        Dim dataRouteName As String = m_controls("Name").GetTextBoxText
        If dataRouteName = "" Then
            MessageBox.Show("Please Enter a Data Route Name", "Add Data Route", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Dim resultsText() As String = Nothing
        Try
            Dim didGoOk = False
            Dim loUserEncryptedUser = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim loUserEncryptedPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim VerUserPass = New Ver_User_Pass_String With {.Version = 1}
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            VerUserPass.UserName = loUserEncryptedPassword.User
                            VerUserPass.EncryptedPassword = loUserEncryptedPassword.PasswordEncrypted
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            VerUserPass.UserName = ""
                            VerUserPass.EncryptedPassword = ComputeABAsString(loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted)
                        End If
                        VerUserPass.StringValue = dataRouteName
                        Dim ms As New MemoryStream()
                        Serializer.Serialize(ms, VerUserPass)
                        Dim sendBytes() As Byte = ms.ToArray()
                        ms = New MemoryStream()
                        Dim fenreVelPacket As New FENREVELPacket()
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            fenreVelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            fenreVelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                            fenreVelPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            fenreVelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        fenreVelPacket.CommandNumber = FENREVELPacket.FENREVELCommand.eSecureAddDataRoute
                        fenreVelPacket.DataAsBytes = sendBytes
                        Serializer.Serialize(ms, fenreVelPacket)
                        Dim retbytePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ms.ToArray(), loUserEncryptedUser.User, loUserEncryptedUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        resultsText = Serializer.Deserialize(Of String())(New MemoryStream(retbytePacket))
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            resultsText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureAddDataRoute", New Object() {1, loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted, dataRouteName}})))
                        Else
                            resultsText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureAddDataRoute", New Object() {1, loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted, dataRouteName}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            If resultsText Is Nothing Then
                MessageBox.Show("Data Route Was Not Added to " & ModuleNetworkConnect.OEM_Engine_Service, "Error Adding Data Route", MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf resultsText(0) = "Success" Then
                didGoOk = True
            Else
                MessageBox.Show(resultsText(1), "Error Adding Data Route", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            If didGoOk Then
                SetProperties(dataRouteName, True)
                btnAddTag.IsEnabled = True
                m_LoggingGroupSelected = True
                ' The handlers are attached only once, or a click would add or delete several times.
                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddDataRouteGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteDataRouteGroup()
                    m_TagHandlersAdded = True
                End If
                SecureGetDataRouteNames()

                m_NameChanged = False
                m_ApplyChanges = False
                btnApplyChanges.IsEnabled = False
                If m_IsGroupsMode Then
                    For Each item As TreeViewItem In TV.Items
                        If Not item Is Nothing Then
                            Dim newResults As New List(Of TreeViewItem)
                            SearchNode(item, dataRouteName, newResults)
                            If newResults.Count > 0 Then
                                BringRootIntoView(newResults(0))
                                newResults(0).IsSelected = True
                                Exit For
                            End If
                        End If
                    Next
                Else
                    For Each lvi As ListViewItem In LV.Items
                        If lvi.Tag = dataRouteName Then
                            LV.SelectedItem = lvi
                            Exit For
                        End If
                    Next
                    LV.Focus()
                    LVItemSelected()
                End If
                btnAddGroup.IsEnabled = True
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MessageBox.Show("Cannot Access " & ModuleNetworkConnect.OEM_Engine_Service & ". Error: " & ex.Message, "Data Route Was Not Added", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
        Return False
    End Function

    ''' <summary>
    ''' Removes the selected data route after two confirmations, as DeleteRecipeGroup does for a
    ''' recipe.
    ''' </summary>
    Private Sub DeleteDataRouteGroup()
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If m_IsGroupsMode Then
            If TV.SelectedItem Is Nothing OrElse CType(TV.SelectedItem, TreeViewItem).Tag = "@#+Folder" Then
                MessageBox.Show("Must Select Data Route to Delete", "No Data Route Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        ElseIf LV.SelectedItems.Count < 1 Then
            MessageBox.Show("Must Select Data Route to Delete", "No Data Route Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        If btnApplyChanges.IsEnabled Then
            If Not MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If
        End If
        btnApplyChanges.IsEnabled = False

        If Not MessageBox.Show("Delete Data Route", "Delete Selected Data Route", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Exit Sub
        End If

        Dim dataRouteName As String
        If m_IsGroupsMode Then
            dataRouteName = CType(CType(TV.SelectedItem, TreeViewItem).Tag, String)
        Else
            dataRouteName = CType(CType(LV.SelectedItem, ListViewItem).Tag, String)
        End If
        Dim resultsText() As String = Nothing
        Dim loUserEncryptedUser = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
            Dim loUserEncryptedPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim VerUserPass = New Ver_User_Pass_String With {.Version = 1}
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        VerUserPass.UserName = loUserEncryptedPassword.User
                        VerUserPass.EncryptedPassword = loUserEncryptedPassword.PasswordEncrypted
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                        VerUserPass.UserName = ""
                        VerUserPass.EncryptedPassword = ComputeABAsString(loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted)
                    End If
                    VerUserPass.StringValue = dataRouteName
                    Dim ms As New MemoryStream()
                    Serializer.Serialize(ms, VerUserPass)
                    Dim sendBytes() As Byte = ms.ToArray()
                    ms = New MemoryStream()
                    Dim fenreVelPacket As New FENREVELPacket()
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        fenreVelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        fenreVelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        fenreVelPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        fenreVelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    fenreVelPacket.CommandNumber = FENREVELCommands.RemoveDataRoute
                    fenreVelPacket.DataAsBytes = sendBytes
                    Serializer.Serialize(ms, fenreVelPacket)
                    Dim retbytePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(ms.ToArray(), loUserEncryptedUser.User, loUserEncryptedUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    resultsText = Serializer.Deserialize(Of String())(New MemoryStream(retbytePacket))
                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    resultsText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureRemoveDataRoute", New Object() {1, loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted, dataRouteName}})))
                Else
                    resultsText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureRemoveDataRoute", New Object() {1, loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted, dataRouteName}})))
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
            If resultsText Is Nothing Then
                MessageBox.Show("Error in Deleting Data Route", "Data Route Was Not Removed from " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            ElseIf resultsText(0) <> "Success" Then
                MessageBox.Show(resultsText(1), "Data Route Was Not Removed from " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        If m_IsGroupsMode Then
            Dim selTVI As TreeViewItem = CType(TV.SelectedItem, TreeViewItem)
            If selTVI.Parent Is Nothing Then
                MessageBox.Show("Error in Deleting Data Route from List", "Data Route Not Removed from List", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' Ancestors left empty are removed upward, as for recipes.
            If selTVI.Parent.GetType = GetType(TreeView) Then
                TV.Items.Remove(TV.SelectedItem)
            Else
                Dim parentTVI As TreeViewItem = CType(selTVI.Parent, TreeViewItem)
                parentTVI.Items.Remove(TV.SelectedItem)
                While parentTVI.Items.Count = 0
                    Dim oldParentTVI As TreeViewItem = parentTVI
                    If parentTVI.Parent.GetType = GetType(TreeView) Then
                        TV.Items.Remove(oldParentTVI)
                        Exit While
                    Else
                        parentTVI = CType(parentTVI.Parent, TreeViewItem)
                        parentTVI.Items.Remove(oldParentTVI)
                    End If
                End While
            End If
            If m_ListOfGroups.Contains(dataRouteName) Then
                m_ListOfGroups.Remove(dataRouteName)
            End If
        Else
            LV.Items.RemoveAt(LV.SelectedIndex)
        End If

        PromptForSaveChanges = True
        btnAddGroup.IsEnabled = False
        m_LoggingGroupSelected = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
    End Sub

#End Region

#Region "Version update"

    Friend Enum MessageType
        UpdateFailed
    End Enum

    Private m_Window_DebugText As Window_DebugText

    ''' <summary>
    ''' The progress log of a version update. The first progress line of an update opens it;
    ''' HideMe hides it again.
    ''' </summary>
    Friend ReadOnly Property Window_DebugText As Window_DebugText
        Get
            If m_Window_DebugText Is Nothing Then
                m_Window_DebugText = New Window_DebugText
                m_Window_DebugText.Owner = Window.GetWindow(Me)
                AddHandler m_Window_DebugText.Closed, Sub() m_Window_DebugText = Nothing
            End If
            If Not m_Window_DebugText.IsVisible Then
                m_Window_DebugText.TextBox_DebugText.Clear()
                m_Window_DebugText.Show()
            End If
            Return m_Window_DebugText
        End Get
    End Property

    ''' <summary>
    ''' Hides the update's progress log.
    ''' </summary>
    Private Sub HideMe()
        If m_Window_DebugText IsNot Nothing Then m_Window_DebugText.Hide()
    End Sub

    ''' <summary>
    ''' Before an engine older than 300 gets the update as one object-array call, which reports no
    ''' upload progress.
    ''' </summary>
    Private Sub CreateUpDateObject()
        Window_DebugText.TextBox_DebugText.AppendText("Sending update files to " & ModuleNetworkConnect.OEM_Engine_Service & "..." & vbCrLf)
        UpdateVersionMessage("*** Do not close Configure application during update process. ***" & vbNewLine & "Sending update files to " & ModuleNetworkConnect.OEM_Engine_Service & "." & vbNewLine & "*** Please wait. ***", "")
    End Sub

    ''' <summary>
    ''' The engine has taken the update files; it stops, updates itself and starts again.
    ''' </summary>
    Private Sub UpdateFunction()
        HideMe()
        UpdateVersionMessage("Update files were sent to " & ModuleNetworkConnect.OEM_Engine_Service & "." & vbNewLine & "The engine is stopped, updated and started again.", "")
        MessageBox.Show("Update files were sent to " & ModuleNetworkConnect.OEM_Engine_Service & "." & vbNewLine & "The engine is stopped, updated and started again.", "Update FENREVEL Version", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Reports a failure of the update in the status field and in a message box.
    ''' </summary>
    Private Sub NoBackupDialogsEvent(Type As MessageType, Message As String, ExMessage As String)
        Select Case Type
            Case MessageType.UpdateFailed
                HideMe()
                UpdateVersionMessage("*** Error ***" & vbNewLine & Message & vbNewLine & ExMessage, (Message & vbNewLine & ExMessage).Trim())
        End Select
    End Sub

    ''' <summary>
    ''' The two downloaded packages (the update application and the engine) of one update.
    ''' </summary>
    Friend Class Downloading
        Friend Form As PropertyForm
        Friend UpdateZipFilePath As String
        Friend FENREVELZipFilePath As String
        ''' <summary>
        ''' "" when the last step succeeded, else the error text.
        ''' </summary>
        Friend Result As String

        Friend Function ExtractUpdate() As String
            Return ExtractZip(UpdateZipFilePath, "Error extracting downloaded FENREVEL Update application.")
        End Function

        ''' <summary>
        ''' The update package was downloaded by an earlier update.
        ''' </summary>
        Friend Function ExtractZipFile() As String
            Return ExtractZip(UpdateZipFilePath, "Error extracting previously downloaded FENREVEL Update application.")
        End Function

        Friend Function ExtractFENREVELZip() As String
            Return ExtractZip(FENREVELZipFilePath, "Error extracting downloaded FENREVEL version.")
        End Function

        ''' <summary>
        ''' The engine package was downloaded by an earlier update.
        ''' </summary>
        Friend Function ExtractFENREVELZipFile() As String
            Return ExtractZip(FENREVELZipFilePath, "Error extracting previously downloaded FENREVEL version.")
        End Function

        ''' <summary>
        ''' Extracts a package beside itself, which also proves it whole before the engine is
        ''' stopped for it. Returns "" or the error text.
        ''' </summary>
        Private Function ExtractZip(ZipFilePath As String, ErrorText As String) As String
            Try
                Dim TargetDirectory As String = Path.GetDirectoryName(ZipFilePath)
                Using Archive As Compression.ZipArchive = Compression.ZipFile.OpenRead(ZipFilePath)
                    For Each Entry As Compression.ZipArchiveEntry In Archive.Entries
                        Dim EntryPath As String = Path.Combine(TargetDirectory, Entry.FullName)
                        If Entry.Name = "" Then
                            Directory.CreateDirectory(EntryPath)
                        Else
                            Directory.CreateDirectory(Path.GetDirectoryName(EntryPath))
                            Compression.ZipFileExtensions.ExtractToFile(Entry, EntryPath, True)
                        End If
                    Next
                End Using
                Return ""
            Catch ex As Exception
                Return ErrorText & vbCrLf & ex.Message
            End Try
        End Function

        Friend Function ReadFENREVELBytes() As Byte()
            Return File.ReadAllBytes(FENREVELZipFilePath)
        End Function

        Friend Function ReadUpdateBytes() As Byte()
            Return File.ReadAllBytes(UpdateZipFilePath)
        End Function

        Friend Sub FinishWithErrorMessage()
            FinishWithError(Result)
        End Sub

        Friend Sub FinishWithFENREVELErrorMessage()
            FinishWithError(Result)
        End Sub

        ''' <summary>
        ''' Ends an update that failed: the progress log is hidden and the error shown.
        ''' </summary>
        Friend Sub FinishWithError(Message As String)
            Form.HideMe()
            Form.UpdateVersionMessage("*** Error ***" & vbNewLine & Message & vbNewLine, Message)
        End Sub
    End Class

    Friend Class DownloadingFinishWithError
        Friend Instance As Downloading
        Friend e As Exception

        Friend Sub FinishWithFileReadErrorMessage()
            Instance.FinishWithError("Error reading downloaded files." & vbNewLine & e.Message)
        End Sub
    End Class

    Friend Class DownloadingTrap
        Friend Instance As Downloading
        Friend e As Exception

        Friend Sub FinishWithExceptionErrorMessage()
            Instance.FinishWithError("Error updating FENREVEL." & vbNewLine & e.Message)
        End Sub
    End Class

    Friend Class OldParamsType
        Friend Instance As Downloading
        Friend e As Exception

        Friend Sub FinishWithErrorMessage()
            Instance.FinishWithError("Error sending update to FENREVEL Engine." & vbNewLine & e.Message)
        End Sub
    End Class

    ''' <summary>
    ''' Credentials of the upload: NameAndPassword goes inside the request, UserAndPassword
    ''' authenticates the transport.
    ''' </summary>
    Friend Class UploadParams
        Friend Instance As Downloading
        Friend NameAndPassword As ClassUserAndPassword
        Friend UserAndPassword As ClassUserAndPassword
    End Class

    ''' <summary>
    ''' The update sent as one protobuf packet (command 18), with upload progress over TCP.
    ''' </summary>
    Friend Class ProtoType
        Friend Instance As UploadParams
        Friend NetStream As Byte()
        Friend ProtoResult As Result_And_ErrorString

        Friend Function SendProtoOverWCF() As Byte()
            Dim Form As PropertyForm = Instance.Instance.Form
            If TypeOf Form.m_OPCWCF Is OASTCP.OASTCPClient Then Return Form.m_OPCWCF.SecureFENREVELProtobufWithProgress(NetStream, Instance.UserAndPassword.User, Instance.UserAndPassword.PasswordEncrypted, Form.m_RemoteSCADAHostNameSelected <> "", AddressOf Form.UpdateUploadProgress)
            Return Form.m_OPCWCF.SecureFENREVELProtobuf(NetStream, Instance.UserAndPassword.User, Instance.UserAndPassword.PasswordEncrypted, Form.m_RemoteSCADAHostNameSelected <> "")
        End Function

        Friend Sub FinishWithErrorMessage()
            Instance.Instance.FinishWithError(ProtoResult.ErrorString)
        End Sub
    End Class

    ''' <summary>
    ''' The update sent to an engine older than 300 as the object-array call
    ''' "SecureUpdateFENREVELVersion"; methodargs holds its arguments.
    ''' </summary>
    Friend Class UpdateOldParams
        Friend Instance As UploadParams
        Friend Result As Object()
        Friend methodargs As Object()

        Friend Sub SendUpdateOverWCFOld()
            Dim Form As PropertyForm = Instance.Instance.Form
            Dim CallArgs As Object() = {1, Instance.NameAndPassword.User, Instance.NameAndPassword.PasswordEncrypted, methodargs}
            If Form.m_RemoteSCADAHostNameSelected <> "" Then
                Result = ClassByteConvert.FromByte(Form.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, Form.m_RemoteSCADAHostNameSelected, "", "SecureUpdateFENREVELVersion", CallArgs})))
            Else
                Result = ClassByteConvert.FromByte(Form.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureUpdateFENREVELVersion", CallArgs})))
            End If
        End Sub

        Friend Sub FinishWithErrorMessageOldVersion()
            Dim Message As String = "Error updating FENREVEL Engine."
            If Result IsNot Nothing AndAlso Result.Length > 1 AndAlso Result(1) IsNot Nothing Then Message = Result(1).ToString
            Instance.Instance.FinishWithError(Message)
        End Sub
    End Class

#End Region

End Class
