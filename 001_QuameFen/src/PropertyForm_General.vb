' Recipe and report actions on the property form talk to the selected server through m_OPCWCF. The
' wire format depends on the server version in m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and
' on m_OPCWCF.UseProtobuf. ExportCSVReportConfiguration fetches a CSV header string and a list of
' report rows and writes them to a file the user picks. AddRecipeGroup and DeleteRecipeGroup send
' one recipe name to the server and then bring the tree view or list view in line with the reply.
' Each request goes to m_RemoteSCADAHostNameSelected when it is non-empty, otherwise to the main
' plugin, and a failed transport call goes through SetAsOffline. Row and recipe replies are string
' arrays whose first element is "Success" or an error status, with the message in the second
' element.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports QuameFen.MainWindow
Imports FENREVEL_DriverLibrary
Imports FENREVEL_DriverLibrary.FENREVEL_Driver
Imports ProtoBuf

Partial Public Class PropertyForm
    Inherits Control


    ''' <summary>
    ''' The export takes two round trips, the header string first and then the rows. The file is
    ''' created only once a non-empty header is in hand, so a failed header call leaves nothing on
    ''' disk.
    ''' </summary>
    Private Sub ExportCSVReportConfiguration()
        Dim objFileDialog As SaveFileDialog = New SaveFileDialog
        objFileDialog.Filter = "Text documents (.csv)|*.csv"
        objFileDialog.FileName = ""

        ' A cancelled dialog returns False, so the export ends with no message and no file.
        If objFileDialog.ShowDialog().Value = True Then
            If objFileDialog.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' sw stays Nothing until a header arrives; the steps below test it to tell whether the
            ' file was opened.
            Dim sw As StreamWriter
            Try
                Dim csvHeader As String = ""
                Dim sFileName As String = objFileDialog.FileName


                ' These are the network-level credentials, passed as the outer user and password
                ' on every protobuf call. They are separate from the per-host credentials fetched
                ' for the rows request.
                Dim loUserEncryptedUser = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
                ' Servers at 128 and above take the secure calls. From 300 on, and only when
                ' UseProtobuf is set, the request goes as a protobuf packet; otherwise it goes as
                ' an object array through SecureWelreZo.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            'Get Report Configuration irrespective if it is LDC or not, we need the configuration.
                            Dim ms As MemoryStream = New MemoryStream()
                            ' With a non-empty remote host the packet becomes a V2 remote request
                            ' carrying the host name; otherwise it goes to the main plugin as V1.
                            Dim fenreVelPacket As FENREVELPacket = New FENREVELPacket()
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                fenreVelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                fenreVelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                fenreVelPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                fenreVelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' The header request carries no DataAsBytes payload, unlike the rows
                            ' request below.
                            fenreVelPacket.CommandNumber = FENREVELPacket.FENREVELCommand.eSecureGetCSVReportConfiguration
                            Serializer.Serialize(ms, fenreVelPacket)
                            Dim bytePacket As Byte() = ms.ToArray()
                            ' The last argument tells the service whether the call is for a remote
                            ' host.
                            Dim retbytePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytePacket, loUserEncryptedUser.User, loUserEncryptedUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ms = New MemoryStream(retbytePacket)
                            ' The header reply is one serialized string, not the status array used
                            ' by the row and recipe requests.
                            csvHeader = Serializer.Deserialize(Of String)(ms)

                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' This is the legacy object-array form. For a remote host the
                                ' array starts with 2, 1, the host name and an empty string before
                                ' the method name; the local form starts with 1 and the method
                                ' name.
                                csvHeader = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "CSVReportHeaderString", New Object() {1}})))(0)
                            Else
                                csvHeader = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "CSVReportHeaderString", New Object() {1}})))(0)
                            End If
                        End If
                    Catch ex As Exception
                        ' A transport failure marks the connection offline and leaves csvHeader
                        ' empty, so no file is created.
                        SetAsOffline()
                    End Try
                End If
                ' Creating the StreamWriter with a path overwrites any existing file of that name.
                If csvHeader <> "" Then
                    sw = New StreamWriter(sFileName)
                    sw.WriteLine(csvHeader)
                End If

                Dim rowArray() As String = Nothing
                Dim reportRows() As String = Nothing
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    ' These credentials also depend on the remote host. They travel inside the
                    ' payload rather than as the outer call's user.
                    Dim loUserEncryptedPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            Dim ms As MemoryStream = New MemoryStream()
                            ' From 314 the payload is a Ver_User_Pass_String carrying the local
                            ' instance id read from instance.guid; below 314 it is the plain
                            ' Ver_User_Pass.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 314 Then
                                Dim myGuid As String = ""
                                Try
                                    ' If instance.guid is missing or unreadable, the exception is
                                    ' swallowed and an empty id is sent.
                                    Dim bytes() As Byte = System.IO.File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory + "instance.guid")
                                    myGuid = System.Text.Encoding.UTF8.GetString(bytes)
                                Catch ex As Exception

                                End Try
                                Dim VerUserPass = New Ver_User_Pass_String With {.Version = 1}
                                ' For a remote host the user name is blanked and the password
                                ' field carries ComputeABAsString of the user and encrypted
                                ' password. For the local server both fields stay unset.
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    VerUserPass.UserName = ""
                                    VerUserPass.EncryptedPassword = ComputeABAsString(loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted)
                                End If
                                VerUserPass.StringValue = myGuid
                                Serializer.Serialize(ms, VerUserPass)
                            Else
                                Dim VerUserPass = New Ver_User_Pass With {.Version = 1}
                                ' Credential fields follow version cut-offs. Below 311 the raw
                                ' user and encrypted password are sent. From 311 only a remote
                                ' host gets the computed string and the local server gets none.
                                ' For example, 305 sends raw values, while 312 on the local server
                                ' sends neither.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    VerUserPass.UserName = loUserEncryptedPassword.User
                                    VerUserPass.EncryptedPassword = loUserEncryptedPassword.PasswordEncrypted
                                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                    VerUserPass.UserName = ""
                                    VerUserPass.EncryptedPassword = ComputeABAsString(loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted)
                                End If
                                Serializer.Serialize(ms, VerUserPass)
                            End If
                            ' The inner payload is serialized first and then embedded as
                            ' DataAsBytes, so the outer packet holds one serialized message inside
                            ' another.
                            Dim sendBytes() As Byte = ms.ToArray()
                            ms = New MemoryStream()
                            Dim fenreVelPacket As FENREVELPacket = New FENREVELPacket()
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                fenreVelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                fenreVelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                fenreVelPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                fenreVelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            fenreVelPacket.CommandNumber = FENREVELPacket.FENREVELCommand.eSecureGetCSVReportStrings
                            fenreVelPacket.DataAsBytes = sendBytes
                            Serializer.Serialize(ms, fenreVelPacket)
                            Dim bytePacket As Byte() = ms.ToArray()
                            Dim retbytePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytePacket, loUserEncryptedUser.User, loUserEncryptedUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ' useModernText is set when unpacking fails, so the error array built
                            ' in the catch is kept and not replaced by deserialization.
                            Dim useModernText = False
                            ' From 311 the reply must pass through ConfigUnPack before it can be
                            ' deserialized. The second source text is the computed string for a
                            ' remote host, or the server's BaseInstanceID for the local one.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                Dim privateKeySourceText As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    privateKeySourceText = ComputeABAsString(loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted)
                                Else
                                    privateKeySourceText = m_OPCWCF.BaseInstanceID()
                                End If
                                Try
                                    retbytePacket = ConfigUnPack(ComputeABAsString(loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted),
                                                                 privateKeySourceText,
                                                                 retbytePacket)
                                Catch ex As Exception
                                    ' This array imitates a server error reply, so the shared
                                    ' handling below shows "Invalid security access." as the
                                    ' message.
                                    rowArray = {"Error", "Invalid security access."}
                                    useModernText = True
                                End Try
                            End If
                            If Not useModernText Then
                                ms = New MemoryStream(retbytePacket)
                                rowArray = Serializer.Deserialize(Of String())(ms)
                            End If
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' In the legacy form the credentials follow the leading 1 in the
                                ' inner argument array.
                                rowArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVReportStrings", New Object() {1, loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted}})))
                            Else
                                rowArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetCSVReportStrings", New Object() {1, loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted}})))
                            End If
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                End If
                ' Nothing here means either no call was made, because the version is below 128, or
                ' the call failed.
                If rowArray Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error obtaining Report Groups for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf rowArray(0) = "Success" Then
                    ' In a success reply element 0 is the status and the rest are rows. A
                    ' 4-element reply gives reportRows an upper bound of 2, holding elements 1 to
                    ' 3. A reply of just "Success" gives an empty but non-Nothing array, so a
                    ' header-only file results.
                    ReDim reportRows(rowArray.GetLength(0) - 2)
                    For i = 1 To rowArray.GetLength(0) - 1
                        reportRows(i - 1) = rowArray(i)
                    Next
                Else
                    ' Any other status shows element 1 as the message, so an error reply must
                    ' carry at least two elements.
                    Xceed.Wpf.Toolkit.MessageBox.Show(rowArray(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                ' Without the header there is no file, and the rows are not written: an import
                ' takes the first line as the header.
                If reportRows IsNot Nothing AndAlso sw Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error obtaining Report Header for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf reportRows IsNot Nothing Then
                    ' Each row is written on its own line after the header, unchanged.
                    For Each rowHeader In reportRows
                        sw.WriteLine(rowHeader)
                    Next
                End If

                ' Any failure while writing drops into the handler below, which closes the file
                ' and reports the error.
                If sw IsNot Nothing Then sw.Close()

            Catch ex As Exception
                ' Failures outside the inner handlers land here, such as deserializing, indexing
                ' or writing. The nested Try swallows the close failure when the writer was never
                ' opened.
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Exporting Configuration: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Try
                    sw.Close()
                Catch ex1 As Exception
                End Try
            End Try
        End If

    End Sub

    ''' <summary>
    ''' This launches the report designer from the ReportDesigner folder under the application
    ''' directory. A missing executable or any launch failure is ignored without a message.
    ''' </summary>
    Private Sub RunReportDesigner()
        Try
            System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory + "ReportDesigner\ReportDesigner.exe")
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the server replies "Success". On success the new recipe is shown and
    ''' selected; otherwise the selection flag and apply state are reset and False is returned.
    ''' </summary>
    Private Function AddRecipeGroup() As Boolean
        ' The name comes from the form's "Name" text box, and an empty name stops before any
        ' server call.
        Dim recipeName As String = m_controls("Name").GetTextBoxText
        If recipeName = "" Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Please Enter a Recipe Group Name", "Add Recipe Group", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Dim resultsText() As String
        Try
            Dim didGoOk = False
            ' The outer network credentials are used for the protobuf call, and the per-host ones
            ' go inside the payload.
            Dim loUserEncryptedUser = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim loUserEncryptedPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    ' This uses the same protobuf and legacy split as the export. The recipe name
                    ' rides in StringValue, and the credential fields follow the 311 cut-off.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim VerUserPass = New Ver_User_Pass_String With {.Version = 1}
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            VerUserPass.UserName = loUserEncryptedPassword.User
                            VerUserPass.EncryptedPassword = loUserEncryptedPassword.PasswordEncrypted
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            VerUserPass.UserName = ""
                            VerUserPass.EncryptedPassword = ComputeABAsString(loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted)
                        End If
                        VerUserPass.StringValue = recipeName
                        Dim ms As MemoryStream = New MemoryStream()
                        Serializer.Serialize(ms, VerUserPass)
                        Dim sendBytes() As Byte = ms.ToArray()
                        ms = New MemoryStream()
                        Dim fenreVelPacket As FENREVELPacket = New FENREVELPacket()
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            fenreVelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            fenreVelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                            fenreVelPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            fenreVelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        fenreVelPacket.CommandNumber = FENREVELPacket.FENREVELCommand.eSecureAddRecipe
                        fenreVelPacket.DataAsBytes = sendBytes
                        Serializer.Serialize(ms, fenreVelPacket)
                        Dim bytePacket As Byte() = ms.ToArray()
                        Dim retbytePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytePacket, loUserEncryptedUser.User, loUserEncryptedUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        ms = New MemoryStream(retbytePacket)
                        ' The reply is a status array: "Success", or an error with its message in
                        ' element 1.
                        resultsText = Serializer.Deserialize(Of String())(ms)


                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ' The recipe name is the last entry in the inner argument array, after
                            ' the credentials.
                            resultsText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureAddRecipe", New Object() {1, loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted, recipeName}})))
                        Else
                            resultsText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureAddRecipe", New Object() {1, loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted, recipeName}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            If resultsText Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Alarm Logging Group Was Not Added to " & ModuleNetworkConnect.OEM_Engine_Service, "Error Adding Alarm Logging Group", MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf resultsText(0) = "Success" Then
                didGoOk = True
            Else
                ' A non-success status shows the server's message from element 1.
                Xceed.Wpf.Toolkit.MessageBox.Show(resultsText(1), "Error Adding Alarm Logging Group", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            If didGoOk Then

                'Add recipe to List View
                SetProperties(recipeName, True)
                btnAddTag.IsEnabled = True
                m_LoggingGroupSelected = True
                ' m_TagHandlersAdded guards these handlers, so repeated successful adds do not
                ' attach more Click handlers.
                If Not m_TagHandlersAdded Then
                    AddHandler btnAddTag.Click, Sub() AddRecipeGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteRecipeGroup()
                    m_TagHandlersAdded = True
                End If
                ' The recipe names are refreshed before the lookup below, which expects to find
                ' the new name in TV or LV.
                SecureGetRecipeNames()

                m_NameChanged = False
                m_ApplyChanges = False
                btnApplyChanges.IsEnabled = False
                ' In groups mode each root is searched with SearchNode, and the first match is
                ' scrolled into view and selected. In list mode the item whose Tag equals the name
                ' is selected, and LVItemSelected runs as if the user had clicked it.
                If m_IsGroupsMode Then
                    For Each item As TreeViewItem In TV.Items
                        If Not item Is Nothing Then
                            Dim newResults As New List(Of TreeViewItem)
                            SearchNode(item, recipeName, newResults)
                            If newResults.Count > 0 Then
                                BringRootIntoView(newResults(0))
                                newResults(0).IsSelected = True
                                Exit For
                            End If
                        End If
                    Next
                Else
                    For Each lvi As ListViewItem In LV.Items
                        If lvi.Tag = recipeName Then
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
            ' Exceptions outside the inner handler show this message and then fall through to the
            ' reset below.
            Xceed.Wpf.Toolkit.MessageBox.Show("Cannot Access " & ModuleNetworkConnect.OEM_Engine_Service & ". Error: " & ex.Message, "Recipe Was Not Added", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' This is the shared failure path: it clears the selected-group flag and the name and
        ' apply flags, and disables the add and apply buttons.
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
        Return False
    End Function


    ''' <summary>
    ''' Asks for confirmation, removes the selected recipe on the server, and then removes it from
    ''' the tree or list. A refused or failed server call leaves the view unchanged.
    ''' </summary>
    Private Sub DeleteRecipeGroup()

        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If m_IsGroupsMode Then
            If TV.SelectedItem Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Recipe to Delete", "No Recipe Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            ElseIf CType(TV.SelectedItem, TreeViewItem).Tag = "@#+Folder" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Recipe to Delete", "No Recipe Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        ElseIf LV.SelectedItems.Count < 1 Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select Recipe to Delete", "No Recipe Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Pending edits, shown by an enabled apply button, must be discarded explicitly. Answering
        ' No exits and leaves them in place.
        If btnApplyChanges.IsEnabled Then
            If Not Xceed.Wpf.Toolkit.MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If
        End If

        ' The apply button is disabled before the second prompt, so declining the delete still
        ' drops the pending changes.
        btnApplyChanges.IsEnabled = False

        If Not Xceed.Wpf.Toolkit.MessageBox.Show("Delete Recipe", "Delete Selected Recipe", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Exit Sub
        End If

        Dim recipeName As String

        If m_IsGroupsMode Then
            ' In the tree the recipe name is the item's Tag; in the list it is read from the item
            ' content's Text.
            recipeName = CType(CType(TV.SelectedItem, TreeViewItem).Tag, String)
        Else
            Dim LVRecipe As New ListViewItem
            LVRecipe = CType(LV.SelectedItem, ListViewItem)
            recipeName = LVRecipe.Content.Text
        End If
        Dim resultsText() As String
        Dim loUserEncryptedUser = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)


        ' Servers below 195 are not contacted, and the recipe is removed from the view only.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim loUserEncryptedPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    ' The request mirrors AddRecipeGroup, with eSecureRemoveRecipe as the command
                    ' and the name carried in StringValue.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim VerUserPass = New Ver_User_Pass_String With {.Version = 1}
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            VerUserPass.UserName = loUserEncryptedPassword.User
                            VerUserPass.EncryptedPassword = loUserEncryptedPassword.PasswordEncrypted
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            VerUserPass.UserName = ""
                            VerUserPass.EncryptedPassword = ComputeABAsString(loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted)
                        End If
                        VerUserPass.StringValue = recipeName
                        Dim ms As MemoryStream = New MemoryStream()
                        Serializer.Serialize(ms, VerUserPass)
                        Dim sendBytes() As Byte = ms.ToArray()
                        ms = New MemoryStream()
                        Dim fenreVelPacket As FENREVELPacket = New FENREVELPacket()
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            fenreVelPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            fenreVelPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                            fenreVelPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            fenreVelPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        fenreVelPacket.CommandNumber = FENREVELPacket.FENREVELCommand.eSecureRemoveRecipe
                        fenreVelPacket.DataAsBytes = sendBytes
                        Serializer.Serialize(ms, fenreVelPacket)
                        Dim bytePacket As Byte() = ms.ToArray()
                        Dim retbytePacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(bytePacket, loUserEncryptedUser.User, loUserEncryptedUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        ms = New MemoryStream(retbytePacket)
                        resultsText = Serializer.Deserialize(Of String())(ms)

                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ' In the legacy form the recipe name follows the credentials in the
                            ' inner argument array.
                            resultsText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureRemoveRecipe", New Object() {1, loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted, recipeName}})))

                        Else
                            resultsText = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureRemoveRecipe", New Object() {1, loUserEncryptedPassword.User, loUserEncryptedPassword.PasswordEncrypted, recipeName}})))

                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            ' A Nothing reply or a non-success status exits before the view is touched, so the
            ' item stays listed.
            If resultsText Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Error in Deleting Recipe", "Recipe Was Not Removed from " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            ElseIf resultsText(0) <> "Success" Then
                Xceed.Wpf.Toolkit.MessageBox.Show(resultsText(1), "Recipe Was Not Removed from " & ModuleNetworkConnect.OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        If m_IsGroupsMode Then
            Dim selTVI As TreeViewItem = CType(TV.SelectedItem, TreeViewItem)


            'remove from the Tree View
            If selTVI.Parent Is Nothing Then
                ' By this point the server call has already succeeded, so stopping here leaves the
                ' item listed although the server reported success.
                Xceed.Wpf.Toolkit.MessageBox.Show("Error in Deleting Recipe from List", "Recipe Not Removed from List", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' A top-level item is removed directly from TV; a nested one is removed from its
            ' parent TreeViewItem.
            If selTVI.Parent.GetType = GetType(TreeView) Then
                TV.Items.Remove(TV.SelectedItem)
            Else
                Dim parentTVI As TreeViewItem = CType(selTVI.Parent, TreeViewItem)
                parentTVI.Items.Remove(TV.SelectedItem)
                ' Emptied folders are pruned upward: each parent left with no items is removed
                ' from its own parent, stopping at the first non-empty one or after removing an
                ' empty top-level item. For example, deleting the only recipe in folder B under A,
                ' where A also holds C, removes B and keeps A.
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
            ' m_ListOfGroups is kept in step with the tree only in groups mode.
            If m_ListOfGroups.Contains(recipeName) Then
                m_ListOfGroups.Remove(recipeName)
            End If
        Else
            'remove from the list view
            LV.Items.RemoveAt(LV.SelectedIndex)
        End If

        ' This marks the form as needing a save prompt. The remaining lines leave no group
        ' selected, clear the name and apply flags, and disable the add and apply buttons.
        PromptForSaveChanges = True
        btnAddGroup.IsEnabled = False
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
    End Sub

End Class
