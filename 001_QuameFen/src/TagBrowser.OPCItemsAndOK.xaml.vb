' Lazily fills an OPC browse tree and confirms the dialog. When a branch node expands,
' OPCBranchSelected splits the node's Tag into node, server and reference path, then sends two
' requests for that path: one for child branches (command 284 or SecureGetOPCBranches4) and one
' for items (command 285 or SecureGetBrowseOPCItems3). Both use the same version-dependent
' protocol, chosen from m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, m_OPCWCF.UseProtobuf and
' m_RemoteSCADAHostNameSelected. Branch children get a placeholder child and this same expand
' handler, so the tree grows one level per expansion; item children are wired to OPCItemSelected,
' which fills the tag boxes. btnOK_Click checks the required fields for the key, id and topic
' modes before it sets the dialog result.
Imports System.IO
Imports System.ServiceModel
Imports Microsoft.Win32
Imports ProtoBuf
Imports Xceed.Wpf.Toolkit
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Markup
Imports System.Reflection.Emit
Imports System.Xaml
Imports System.ServiceModel.Security
Imports Newtonsoft.Json
Imports System.Windows.Threading.DispatcherPriority
Imports System.Windows.Media.Animation
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class TagBrowser
    Inherits MahApps.Metro.Controls.MetroWindow

    ''' <summary>
    ''' Handles Expanded on a Direct OPC branch node, both for a root node and for nodes it creates
    ''' itself. It replaces the node's children with the branches and then the items returned from
    ''' the server for that path.
    ''' </summary>
    Private Sub OPCBranchSelected(sender As Object, e As RoutedEventArgs)
        btnAddMultiple.Visibility = Visibility.Collapsed
        TextBoxGroup.Visibility = Visibility.Collapsed
        CheckBoxDirectOPC.IsChecked = True
        ' Expanded bubbles up, and ancestor nodes carry this same handler, so marking it handled
        ' stops parent branches from browsing again.
        e.Handled = True
        m_BranchSelected = True
        Dim NodeName As String
        Dim ServerName As String = sender.Tag
        ' The Tag must hold at least three "!"-separated parts, or the indexing below throws. For
        ' example, "Direct OPCPlant1!Srv!Area" gives NodeName "Plant1", ServerName "Srv" and
        ' ReferencePath "Area".
        Dim OPCServerSplit As String() = sender.tag.split("!")
        NodeName = OPCServerSplit(0).Replace("Direct OPC", "")
        ServerName = OPCServerSplit(1)
        Dim ReferencePath = OPCServerSplit(2)


        Dim SendAppGUID As String
        ' An empty node name gives an "L"-prefixed GUID and any other node an "R"-prefixed one,
        ' for example "L" & GUID for the local machine.
        If NodeName = "" Then
            SendAppGUID = "L" & ModuleNetworkConnect.GetInstanceGUID()
        Else
            SendAppGUID = "R" & ModuleNetworkConnect.GetInstanceGUID()
        End If
        TextBoxTag.Text = ""
        TextBoxOPCItem.Text = ""

        Dim i As Integer
        Dim RetStringArrayBranches() As String
        Dim ClassOfNodeRet() As String
        Dim ClassOfNode As ClassUserAndPassword
        ' These node credentials authenticate the transport call to SecureFENREVELProtobuf, while
        ' ClassOfUser below goes into the payload and the response unpacking.
        ClassOfNode = GetNetworkUserAndPassword(m_NetworkNode)
        ' Below version 128 no request is sent, RetStringArrayBranches stays Nothing, and the
        ' "Error Returning OPC Branches" box is shown.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Dim RetStringArrayUser() As String
            Dim ClassOfUser As ClassUserAndPassword
            ClassOfUser = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
            Try
                ' Protobuf is used only from 300 and when the connection allows it. Otherwise the
                ' legacy SecureWelreZo call sends the same fields as an object array.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim outputStream_ As New MemoryStream()
                    Dim GetOPCBranches4 As New Get_OPCBranches_4
                    GetOPCBranches4.Version = 1
                    ' Below 311 the plain user name and encrypted password travel in the payload.
                    ' From 311 on, only remote-host requests carry credentials, as an empty user
                    ' name plus the computed AB string; local requests leave both unset.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        GetOPCBranches4.UserName = ClassOfUser.User
                        GetOPCBranches4.EncryptedPassword = ClassOfUser.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            GetOPCBranches4.UserName = ""
                            GetOPCBranches4.EncryptedPassword = ABFunctions.ComputeABAsString(ClassOfUser.User, ClassOfUser.PasswordEncrypted)
                        End If
                    End If
                    GetOPCBranches4.NodeName = NodeName
                    GetOPCBranches4.SendAppGUID = SendAppGUID
                    GetOPCBranches4.ServerName = ServerName
                    GetOPCBranches4.ReferencePath = ReferencePath

                    ' The request is serialized twice: the inner message becomes DataAsBytes of an
                    ' outer FENREVELPacket, and that outer packet is what gets sent.
                    Serializer.Serialize(Of Get_OPCBranches_4)(outputStream_, GetOPCBranches4)
                    Dim buf = outputStream_.ToArray
                    Dim outputStream As New MemoryStream()
                    Dim FENREVELPacket As New FENREVELPacket
                    ' A selected remote SCADA host switches the packet to V2 with a remote LDC
                    ' request that names the host; otherwise V1 is used with no LDC fields.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    FENREVELPacket.CommandNumber = 284
                    FENREVELPacket.DataAsBytes = buf
                    Serializer.Serialize(Of FENREVELPacket)(outputStream, FENREVELPacket)
                    Dim b() As Byte = outputStream.ToArray
                    Dim bResult() As Byte = m_OPCWCF.SecureFENREVELProtobuf(b, ClassOfNode.User, ClassOfNode.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim IsError As Boolean = False
                    ' From 311 the reply is packed and must be unpacked before deserialization.
                    ' The second key is the user's AB string for a remote host or BaseInstanceID
                    ' locally, and an unpack failure becomes an "Invalid security access." error
                    ' array.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        Dim AB As String = ""
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            AB = ABFunctions.ComputeABAsString(ClassOfUser.User, ClassOfUser.PasswordEncrypted)
                        Else
                            AB = m_OPCWCF.BaseInstanceID
                        End If
                        Try
                            bResult = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(ClassOfUser.User, ClassOfUser.PasswordEncrypted), AB, bResult)
                        Catch ex As Exception
                            RetStringArrayUser = {"Error", "Invalid security access."}
                            IsError = True
                        End Try
                    End If
                    If Not IsError Then
                        RetStringArrayUser = Serializer.Deserialize(Of String())(New MemoryStream(bResult))
                    End If
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' Legacy path: the remote form prefixes the call with 2, 1, the host name
                        ' and an empty string, and the local form prefixes it with 1; both send
                        ' the same seven fields.
                        RetStringArrayUser = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetOPCBranches4", New Object() {1, ClassOfUser.User, ClassOfUser.PasswordEncrypted, NodeName, SendAppGUID, ServerName, ReferencePath}})))
                    Else
                        RetStringArrayUser = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "SecureGetOPCBranches4", New Object() {1, ClassOfUser.User, ClassOfUser.PasswordEncrypted, NodeName, SendAppGUID, ServerName, ReferencePath}})))
                    End If
                End If
            Catch ex As Exception
                ' On any exception the connection is marked offline, and the result stays Nothing,
                ' so the error box below is shown.
                SetAsOffline()
            End Try
            RetStringArrayBranches = RetStringArrayUser
        End If
        If RetStringArrayBranches Is Nothing Then
            MessageBox.Show("Error Returning OPC Branches", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        Else
            ' Element 0 is a status, and the rest is shifted down by one.
            ' {"Success","A","x","B","y"} becomes {"A","x","B","y"}; a bare {"Success"} gives an
            ' empty array, so no branches are added.
            If RetStringArrayBranches(0) = "Success" Then
                ClassOfNodeRet = New String(RetStringArrayBranches.GetLength(0) - 2) {}
                For i = 1 To RetStringArrayBranches.GetLength(0) - 1
                    ClassOfNodeRet(i - 1) = RetStringArrayBranches(i)
                Next
            Else
                ' A non-success reply must have its message in element 1.
                MessageBox.Show(RetStringArrayBranches(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        ' Clearing removes the empty placeholder child added when this node was created, before
        ' real branches and items are appended.
        sender.Items.Clear()

        If ClassOfNodeRet IsNot Nothing Then
            ' Branch replies are read as pairs: the even index is the branch name and the odd
            ' value is not used here. An array with a single element adds nothing.
            If ClassOfNodeRet.GetLength(0) > 1 Then
                If ClassOfNodeRet(0) = "Error" Then
                    MessageBox.Show(ClassOfNodeRet(1), "Error Returning Branches", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    If ClassOfNodeRet.GetLength(0) > 1 Then
                        i = 0
                        If ClassOfNodeRet(0) <> "Error" Then
                            For i = 0 To ClassOfNodeRet.GetLength(0) - 1 Step 2
                                Dim Hdr As New TextBlock
                                Hdr.Text = ClassOfNodeRet(i)
                                Dim tvi As New TreeViewItem()
                                AddHandler tvi.Expanded, AddressOf OPCBranchSelected
                                ' The child Tag extends the parent's, so its third "!" part
                                ' becomes a dotted path. "Direct OPCPlant1!Srv!Area" plus "A"
                                ' gives "...!Area.A" when the child later expands.
                                tvi.Tag = sender.Tag & "." & ClassOfNodeRet(i)
                                tvi.Header = Hdr
                                sender.Items.Add(tvi)
                                ' The empty placeholder makes the node show an expander, so
                                ' expanding it fires this handler for the child, which then loads
                                ' that level.
                                tvi.Items.Add(New TreeViewItem())
                                sender.IsExpanded = True
                            Next
                        End If
                    End If
                End If
            End If
        End If
        ' Second request, for the items directly under the same path. It uses the same protocol
        ' branches but command 285 or SecureGetBrowseOPCItems3.
        Dim RetStringArrayItems() As String
        Dim RetString() As String
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Dim RetStringArrayUser() As String
            Dim ClassOfUser As ClassUserAndPassword
            ClassOfUser = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                    Dim outputStream_ As New MemoryStream()
                    Dim GetOPCBranches4 As New Get_OPCBranches_4
                    GetOPCBranches4.Version = 1
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                        GetOPCBranches4.UserName = ClassOfUser.User
                        GetOPCBranches4.EncryptedPassword = ClassOfUser.PasswordEncrypted
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            GetOPCBranches4.UserName = ""
                            GetOPCBranches4.EncryptedPassword = ABFunctions.ComputeABAsString(ClassOfUser.User, ClassOfUser.PasswordEncrypted)
                        End If
                    End If
                    GetOPCBranches4.NodeName = NodeName
                    GetOPCBranches4.SendAppGUID = SendAppGUID
                    GetOPCBranches4.ServerName = ServerName
                    GetOPCBranches4.ReferencePath = ReferencePath

                    Serializer.Serialize(Of Get_OPCBranches_4)(outputStream_, GetOPCBranches4)

                    Dim buf = outputStream_.ToArray
                    Dim outputStream As New MemoryStream()
                    Dim FENREVELPacket As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    FENREVELPacket.CommandNumber = 285
                    FENREVELPacket.DataAsBytes = buf
                    Serializer.Serialize(Of FENREVELPacket)(outputStream, FENREVELPacket)
                    Dim b() As Byte = outputStream.ToArray
                    Dim bResult() As Byte = m_OPCWCF.SecureFENREVELProtobuf(b, ClassOfNode.User, ClassOfNode.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim IsError As Boolean = False
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                        Dim AB As String = ""
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            AB = ABFunctions.ComputeABAsString(ClassOfUser.User, ClassOfUser.PasswordEncrypted)
                        Else
                            AB = m_OPCWCF.BaseInstanceID
                        End If
                        Try
                            bResult = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(ClassOfUser.User, ClassOfUser.PasswordEncrypted), AB, bResult)
                        Catch ex As Exception
                            RetStringArrayUser = {"Error", "Invalid security access."}
                            IsError = True
                        End Try
                    End If
                    If Not IsError Then
                        RetStringArrayUser = Serializer.Deserialize(Of String())(New MemoryStream(bResult))
                    End If
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        RetStringArrayUser = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetBrowseOPCItems3", New Object() {1, ClassOfUser.User, ClassOfUser.PasswordEncrypted, NodeName, SendAppGUID, ServerName, ReferencePath}})))
                    Else
                        RetStringArrayUser = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "SecureGetBrowseOPCItems3", New Object() {1, ClassOfUser.User, ClassOfUser.PasswordEncrypted, NodeName, SendAppGUID, ServerName, ReferencePath}})))
                    End If
                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
            RetStringArrayItems = RetStringArrayUser
        End If
        If RetStringArrayItems Is Nothing Then
            MessageBox.Show("Error Returning OPC Items", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        Else
            If RetStringArrayItems(0) = "Success" Then
                ' Drops the status element exactly as for branches; {"Success"} alone yields an
                ' empty array.
                ReDim RetString(RetStringArrayItems.GetLength(0) - 2)
                For i = 1 To RetStringArrayItems.GetLength(0) - 1
                    RetString(i - 1) = RetStringArrayItems(i)
                Next
            Else
                MessageBox.Show(RetStringArrayItems(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If
        If RetString IsNot Nothing Then
            If RetString.GetLength(0) > 1 Then
                If RetString(0) <> "Error" Then
                    ' Item replies are also pairs, and both halves are used: the even index is the
                    ' display name and the odd index becomes the Tag. An odd-length reply would
                    ' make i + 1 go out of range. For example, {"Temp","Area.Temp"} adds one leaf
                    ' shown as "Temp" with Tag "Area.Temp".
                    For i = 0 To RetString.GetLength(0) - 1 Step 2
                        Dim Hdr As New TextBlock
                        Hdr.Text = RetString(i)
                        Dim tvi As New TreeViewItem()
                        ' Leaves get no placeholder and no Expanded handler; selecting one copies
                        ' its Tag into the tag fields.
                        AddHandler tvi.Selected, AddressOf OPCItemSelected
                        tvi.Tag = RetString(i + 1)
                        tvi.Header = Hdr
                        sender.Items.Add(tvi)
                        sender.IsExpanded = True
                    Next
                Else
                    MessageBox.Show(RetString(1), "Error Returning OPC Items", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Handles Selected on an item leaf. It sets the Direct OPC checkbox from the tree's root node
    ''' and copies the item's Tag into both tag text boxes.
    ''' </summary>
    Private Sub OPCItemSelected(sender As Object, e As RoutedEventArgs)
        btnAddMultiple.Visibility = Visibility.Collapsed
        TextBoxGroup.Visibility = Visibility.Collapsed

        'Check if this item is part of a direct OPC OPC DA.  If so then we will populate the CheckboxDirect.IsChecked as true 

        Try
            Dim RootNode As TreeViewItem = sender
            ' The walk climbs past the TreeViewItem ancestors. Once Parent is the TreeView,
            ' assigning it to a TreeViewItem variable throws, and the catch ends the loop with
            ' RootNode at the topmost item.
            While Not RootNode.Parent Is Nothing
                Try
                    RootNode = RootNode.Parent
                Catch
                    Exit While
                End Try
            End While
            ' Only a root whose Tag is exactly "Direct OPC" checks the box, and any other root
            ' clears it. If the outer block fails, the checkbox keeps its previous state.
            If RootNode.Tag = "Direct OPC" Then
                CheckBoxDirectOPC.IsChecked = True
            Else
                CheckBoxDirectOPC.IsChecked = False
            End If
        Catch ex As Exception

        End Try
        ' Both boxes get the same item Tag before UpdateFinalTag runs, so it sees the new values.
        TextBoxTag.Text = sender.Tag
        TextBoxOPCItem.Text = sender.Tag
        UpdateFinalTag()

    End Sub

    ''' <summary>
    ''' Confirms the dialog. In key, id or topic mode, both the alias box and the tag box must be
    ''' filled; in every other mode it confirms with no checks.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim Label As String = "Key"
        ' The label only shapes the error text. Id wins over Topic when both flags are set, and
        ' Key is the default, so ForTagAndId with ForTagAndTopic reports "Id cannot be blank".
        If ForKeysAndTags = True Or ForTagAndId = True Or ForTagAndTopic = True Then


            If ForTagAndTopic = True Then
                Label = "Topic"
            End If
            If ForTagAndId = True Then
                Label = "Id"
            End If
            If TextBoxAlias.Text = "" Then
                MessageBox.Show(Label & " cannot be blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' The alias box is checked first, so with both boxes empty only the label message is
            ' shown.
            If TextBoxTag.Text = "" Then
                MessageBox.Show("Tag cannot be blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        ' These flags are set before and after DialogResult so a caller reading them after the
        ' dialog closes sees a confirmed single selection. Setting DialogResult closes a window
        ' shown with ShowDialog.
        UseGroup = False
        OKSelected = True
        Me.DialogResult = True
        Done = True
    End Sub

End Class
