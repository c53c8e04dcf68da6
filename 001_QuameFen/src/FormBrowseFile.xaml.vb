' A WPF dialog for browsing directories and files on a network node, or on a remote SCADA host
' reached through it, and picking a file name. The constructor sets the starting name, the filter
' list and the title. On Loaded, GetAllDrives asks the server for its version and OS, fills the
' tree with root entries and, when a name is known, walks down toward it through directExpand and
' GetFilesAndFolder. After that, expanding a node calls GetFilesAndFolder for its children and
' files, and selecting a node or changing the filter calls GetFiles. Each request is sent either
' as a protobuf Browse_File packet (version 300 or above with UseProtobuf) or as a nested Object
' array through SecureWelreZo. m_FullFilePaths links the short names shown in the list to full
' paths, so a list selection can fill TextBoxFileName.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Public Class FormBrowseFile
    ''' <summary>
    ''' Service proxy used for every request. It is set once from the constructor argument and never
    ''' replaced.
    ''' </summary>
    Private mOPCWCF As IOPCWCF
    ''' <summary>
    ''' Server version that picks the request format. It starts as the constructor value and
    ''' GetAllDrives overwrites it from the version reply. Thresholds used: below 128 nothing is
    ''' browsed, 300 enables protobuf, 310 enables the config-file path and name trimming, and 311
    ''' changes how credentials are sent.
    ''' </summary>
    Dim m_LastSelectedWelreZoVersion As Integer
    Dim m_NetworkNode As String = ""
    ''' <summary>
    ''' An empty string means the request goes to the network node itself. Any other value routes
    ''' every request to that host, in remote-request packets or in the six-element send-on array,
    ''' and adds the host to the window title.
    ''' </summary>
    Dim m_RemoteSCADAHostNameSelected As String = ""
    ''' <summary>
    ''' Stays False until near the end of the constructor. That way the SelectionChanged raised when
    ''' ListBoxFileExt is filled and set to index 0 triggers no fetch, and every tree and list
    ''' handler checks it first.
    ''' </summary>
    Dim m_EnableSelectionEvents As Boolean = False
    ''' <summary>
    ''' Target path of the automatic walk. While it is non-empty, the expand and select handlers
    ''' leave TextBoxFileName alone. GetFilesAndFolder clears it when no child matches the next
    ''' segment.
    ''' </summary>
    Dim m_PreExpandFilePath As String = ""
    ''' <summary>
    ''' Segments of m_PreExpandFilePath split on m_OSSepChar. m_PreExpandIndex is the position of
    ''' the next segment that a child directory must match.
    ''' </summary>
    Dim m_PreExpandDirectories As String()
    Dim m_PreExpandIndex As Integer
    Dim m_lastSelectedNode As TreeViewItem
    Dim m_IsSave As Boolean = False
    ''' <summary>
    ''' Separator used for server paths when building names and pre-expansion segments. It becomes
    ''' "/" only when the server reports a Linux OS, and nothing sets it back.
    ''' </summary>
    Friend m_OSSepChar As String = "\"
    ''' <summary>
    ''' Becomes True only after GetAllDrives finishes. Expansions chained during the initial load
    ''' therefore never write into TextBoxFileName.
    ''' </summary>
    Dim m_Ready As Boolean = False
    Dim m_DirectoriesOnly As Boolean = False
    Dim m_FilesOnly As Boolean = False
    ''' <summary>
    ''' When set to False before the window loads, GetAllDrives fills only the roots and does not
    ''' walk toward the previous file name.
    ''' </summary>
    Friend m_PreExpand As Boolean = True
    Private WithEvents FolderContextMenu As System.Windows.Forms.ContextMenu
    ''' <summary>
    ''' Maps a short file name to its full path. The first path seen for a short name wins. Every
    ''' read and write takes the SyncRoot lock, and each listing clears the map.
    ''' </summary>
    Dim m_FullFilePaths As New Hashtable
    ''' <summary>
    ''' Separator used only to cut names down to their last segment for version 310 and above. It is
    ''' "/" when the caller passes isLinux, independent of m_OSSepChar, which comes from the server
    ''' reply.
    ''' </summary>
    Dim m_SepCharForFile As String = "\"

    ''' <summary>
    ''' Stores the service and node, sets up a recycling virtualized tree, then prepares the name
    ''' box, OK caption, filter list and title. No server call happens here; the first request waits
    ''' for the Loaded event.
    ''' </summary>
    Friend Sub New(ByRef SetOPCWCF As IOPCWCF, ByVal NetworkNodeName As String, ByVal RemoteSCADAHostName As String, ByVal FENREVELServiceVersion As Integer, _
                   ByVal PreviousFileName As String, ByVal FilterStrings As String(), _
                   ByVal SaveMode As Boolean, ByVal isLinux As Boolean)

        mOPCWCF = SetOPCWCF
        m_NetworkNode = NetworkNodeName
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        treeView1.SetValue(VirtualizingStackPanel.IsVirtualizingProperty, True)
        treeView1.SetValue(VirtualizingStackPanel.VirtualizationModeProperty, VirtualizationMode.Recycling)

        Dim wTitle As String

        ' From version 310 only the last segment of the previous name is kept. Example:
        ' "C:\Data\plant.cfg" has its last "\" at index 7, so Remove(0, 8) leaves "plant.cfg". A
        ' separator at index 0 alone is kept because the test is "> 0".
        If (FENREVELServiceVersion >= 310) Then
            If isLinux Then m_SepCharForFile = "/"
            Dim SepCharIndex As Integer = PreviousFileName.LastIndexOf(m_SepCharForFile)
            If (SepCharIndex > 0) Then
                PreviousFileName = PreviousFileName.Remove(0, SepCharIndex + 1)
            End If
        End If
        TextBoxFileName.Text = PreviousFileName
        ' In save mode the OK button reads "Save" and m_IsSave is set. The browsing requests below
        ' do not read m_IsSave.
        If (SaveMode) Then
            Me.ButtonOK.Content = "Save"
            m_IsSave = True
        End If
        ' With no filters given, a single "*" entry is added, so SelectedIndex 0 always exists and
        ' FileExtension always has a value to send.
        If (FilterStrings Is Nothing) OrElse (FilterStrings.GetLength(0) < 1) Then
            Me.ListBoxFileExt.Items.Add("*")
        Else
            For Each FilterString As String In FilterStrings
                Me.ListBoxFileExt.Items.Add(FilterString)
            Next
        End If

        ' This runs before m_EnableSelectionEvents turns True, so the SelectionChanged it raises
        ' is ignored and no file list is fetched yet.
        Me.ListBoxFileExt.SelectedIndex = 0

        m_EnableSelectionEvents = True
        ' Title example: node "NodeA" with remote host "HostB" gives "Browse Files - NodeA -
        ' HostB".
        wTitle = "Browse Files - " & NetworkNodeName
        If (RemoteSCADAHostName <> "") Then
            wTitle = wTitle & " - " & RemoteSCADAHostName
        End If
        m_RemoteSCADAHostNameSelected = RemoteSCADAHostName
        m_LastSelectedWelreZoVersion = FENREVELServiceVersion
        Me.Title = wTitle
    End Sub

    ''' <summary>
    ''' Hides the file name box, the filter list and the file list, and sets m_DirectoriesOnly.
    ''' Later browse requests then skip files and GetFilesAndFolder ignores any returned files.
    ''' </summary>
    Friend Sub BrowseDirectoriesOnly()
        Label1.Visibility = Visibility.Hidden
        TextBoxFileName.Visibility = Visibility.Hidden
        Label2.Visibility = Visibility.Hidden
        ListBoxFileExt.Visibility = Visibility.Hidden
        ButtonOK.Content = "Select"
        listView1.Visibility = Visibility.Hidden
        Splitter1.Visibility = Visibility.Hidden
        m_DirectoriesOnly = True
    End Sub

    ''' <summary>
    ''' Hides the tree and zeroes its column. Because GetAllDrives reads m_FilesOnly, call this
    ''' before the window loads; the initial fill then lists the config files directory instead of
    ''' drives.
    ''' </summary>
    Friend Sub BrowseFilesOnly()
        DirColumn.Width = New GridLength(0)
        treeView1.Visibility = Visibility.Hidden
        Splitter1.Visibility = Visibility.Hidden
        m_FilesOnly = True
    End Sub

    ''' <summary>
    ''' This first asks for the server version and OS, which may update
    ''' m_LastSelectedWelreZoVersion and m_OSSepChar. It then fills the tree with drives, or
    ''' lists the config files in files-only mode, and starts pre-expansion when there is a path to
    ''' follow.
    ''' </summary>
    Private Sub GetAllDrives()
        ' Both views and the path map are emptied first, so calling this again rebuilds from
        ' scratch.
        treeView1.Items.Clear()
        listView1.Items.Clear()
        SyncLock m_FullFilePaths.SyncRoot
            m_FullFilePaths.Clear()
        End SyncLock
        Dim IsLinux As Boolean = False
        Dim PreExpand As Boolean = False
        ' Below version 128 no request is made: the tree stays empty, PreExpand stays False and
        ' only m_Ready is set.
        If (m_LastSelectedWelreZoVersion >= 128) Then
            ' The network-node credentials authenticate the transport call. SelectedUser
            ' credentials, fetched later, travel inside the browse payload.
            Dim SelectedNetworkUser As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
            Dim NoProtobuf As Boolean = False
            If (m_LastSelectedWelreZoVersion >= 300) And (mOPCWCF.UseProtobuf) Then
                Try
                    Dim NewMemoryStream As New MemoryStream
                    ' The protobuf version request body is just the integer 6. The reply is read
                    ' as Response_GetVersion_6, which carries the version and a LinuxOS flag.
                    Dim VersionRequest As Integer = 6
                    ProtoBuf.Serializer.Serialize(NewMemoryStream, VersionRequest)
                    Dim TempParameters() As Byte = NewMemoryStream.ToArray
                    Dim ReturnMemoryStream As New MemoryStream
                    Dim FENREVELPacket As New FENREVELPacket
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    FENREVELPacket.CommandNumber = command.GetFENREVELVersion
                    FENREVELPacket.DataAsBytes = TempParameters
                    ProtoBuf.Serializer.Serialize(ReturnMemoryStream, FENREVELPacket)
                    Dim ByteResults() As Byte = ReturnMemoryStream.ToArray
                    Dim Results() As Byte = mOPCWCF.SecureFENREVELProtobuf(ByteResults, SelectedNetworkUser.User, SelectedNetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim typedResult = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New MemoryStream(Results))
                    ' A reported version below 1, or any exception in this block, marks protobuf
                    ' as unavailable. The legacy GetVersion call below then runs instead.
                    If typedResult.FENREVELVersion < 1 Then
                        NoProtobuf = True
                    Else
                        Me.m_LastSelectedWelreZoVersion = typedResult.FENREVELVersion
                        IsLinux = typedResult.LinuxOS
                    End If
                Catch ex As Exception
                    NoProtobuf = True
                End Try
            Else
                NoProtobuf = True
            End If
            Try
            If (NoProtobuf) Then
                ' Legacy call layout. Locally it is [1, "GetVersion", [6]]. For a remote host it
                ' is [2, 1, host, "", "GetVersion", [6]]. In the reply, element 0 is the version
                ' and element 3, when present, is the Linux flag; shorter replies leave IsLinux
                ' False.
                Dim wParameters(2) As Object
                Dim ParameterList(0) As Object
                ParameterList(0) = 6
                If (m_RemoteSCADAHostNameSelected <> "") Then
                    ReDim wParameters(5)
                    wParameters(0) = 2 'Send on to the remote SCADA Host
                    wParameters(1) = 1 'At the Network Node (this computer)
                    wParameters(2) = m_RemoteSCADAHostNameSelected 'To this node
                    wParameters(3) = "" 'Current Path
                    wParameters(4) = "GetVersion"
                    wParameters(5) = ParameterList
                Else
                    wParameters(0) = 1  'At the Network Node
                    wParameters(1) = "GetVersion"
                    wParameters(2) = ParameterList
                End If
                Dim resultsGetVersion() As Object = ClassByteConvert.FromByte(mOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(wParameters)))
                m_LastSelectedWelreZoVersion = resultsGetVersion(0)
                If (resultsGetVersion.GetLength(0) > 3) Then
                    IsLinux = resultsGetVersion(3)
                End If
            End If
            ' m_OSSepChar only ever moves to "/". Whatever this request learns is kept for every
            ' later path split and name build.
            If (IsLinux) Then m_OSSepChar = "/"
                ' In files-only mode no drives are listed. GetFilesAndFolder is called with
                ' Nothing as the node and the special path "ConfigFiles".
                If (m_FilesOnly) Then
                    Me.GetFilesAndFolder(Nothing, "ConfigFiles")
                Else
                    Dim SelectedUser As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
                    If (m_LastSelectedWelreZoVersion >= 300) And (mOPCWCF.UseProtobuf) Then
                        Dim SecureBrowse As New Browse_File
                        SecureBrowse.Version = 1
                        ' Credentials depend on version. Below 311 the user name and encrypted
                        ' password go as they are. From 311, only remote requests carry them, as
                        ' an empty UserName plus the ABFunctions.ComputeABAsString value. Local
                        ' requests at 311 and above carry neither.
                        If (m_LastSelectedWelreZoVersion < 311) Then
                            SecureBrowse.UserName = SelectedUser.User
                            SecureBrowse.EncryptedPassword = SelectedUser.PasswordEncrypted
                        Else
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                SecureBrowse.UserName = ""
                                SecureBrowse.EncryptedPassword = ABFunctions.ComputeABAsString(SelectedUser.User, SelectedUser.PasswordEncrypted)
                            End If
                        End If
                        ' GetDrives with an empty DirectoryPath asks only for the list of roots;
                        ' no directory or file listing is requested.
                        SecureBrowse.GetDrives = True
                        SecureBrowse.GetDirectories = False
                        SecureBrowse.GetFiles = False
                        SecureBrowse.DirectoryPath = ""
                        SecureBrowse.FileExtension = ""
                        Dim BrowseMemoryStream As New MemoryStream
                        ProtoBuf.Serializer.Serialize(BrowseMemoryStream, SecureBrowse)
                        Dim BrowseParameters() As Byte = BrowseMemoryStream.ToArray
                        Dim ReturnMemoryStream As New MemoryStream
                        Dim FENREVELPacket As New FENREVELPacket
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command number 15 is used for every Browse_File request in this file,
                        ' whether it asks for drives, directories or files.
                        FENREVELPacket.CommandNumber = 15
                        FENREVELPacket.DataAsBytes = BrowseParameters
                        ProtoBuf.Serializer.Serialize(ReturnMemoryStream, FENREVELPacket)
                        Dim ByteResults() As Byte = ReturnMemoryStream.ToArray
                        Dim Results() As Byte = mOPCWCF.SecureFENREVELProtobuf(ByteResults, SelectedNetworkUser.User, SelectedNetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim FilesProtoResular = ProtoBuf.Serializer.Deserialize(Of Browse_File_Result)(New MemoryStream(Results))
                        If (FilesProtoResular.Success) Then
                            If (FilesProtoResular.Drives IsNot Nothing) Then
                                For Each DriveString As String In FilesProtoResular.Drives
                                    ' Each root gets a single " " child so the tree shows an
                                    ' expander. The expand handlers clear it before loading the
                                    ' real children.
                                    Dim NewTreeItem As New TreeViewItem
                                    NewTreeItem.Header = DriveString
                                    NewTreeItem.Tag = DriveString
                                    NewTreeItem.Items.Add(" ")
                                    treeView1.Items.Add(NewTreeItem)
                                Next
                            End If
                            ' The walk is armed only when m_PreExpand allows it and there is a
                            ' previous name, or always on a Linux server.
                            If ((TextBoxFileName.Text <> "") Or IsLinux) And m_PreExpand Then
                                PreExpand = True
                            End If
                        Else
                            MessageBox.Show(FilesProtoResular.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        ' Legacy browse flags follow the Browse_File order: drives True,
                        ' directories False, files False, with an empty start path and extension.
                        Dim wParameters(5) As Object
                        wParameters(0) = 1   'Browse directories
                        wParameters(1) = True
                        wParameters(2) = False
                        wParameters(3) = False
                        wParameters(4) = ""   'Starting point
                        wParameters(5) = "" 'Empty file extension

                        ' The flags are wrapped with the selected user's credentials. The result
                        ' is then wrapped again in the remote send-on array or the local
                        ' three-element array.
                        Dim FileParameters(3) As Object
                        FileParameters(0) = 1 'Send this request to the OPCSystem program
                        FileParameters(1) = SelectedUser.User
                        FileParameters(2) = SelectedUser.PasswordEncrypted
                        FileParameters(3) = wParameters

                        Dim results() As Object
                        If (m_RemoteSCADAHostNameSelected <> "") Then   ' Secure browse file
                            Dim SendOnParameters(5) As Object
                            SendOnParameters(0) = 2 'Send this function on to the remote SCADA Host
                            SendOnParameters(1) = 1 'On the local Network Node
                            SendOnParameters(2) = m_RemoteSCADAHostNameSelected 'To the remote SCADA Host
                            SendOnParameters(3) = "" 'In this directory
                            SendOnParameters(4) = "SecureBrowseFile"
                            SendOnParameters(5) = FileParameters
                            results = ClassByteConvert.FromByte(mOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendOnParameters)))
                        Else
                            Dim SendToWelreZoProgramWCF(2) As Object
                            SendToWelreZoProgramWCF(0) = 1 'Send to this node
                            SendToWelreZoProgramWCF(1) = "SecureBrowseFile"
                            SendToWelreZoProgramWCF(2) = FileParameters
                            results = ClassByteConvert.FromByte(mOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendToWelreZoProgramWCF)))
                        End If

                        If (results Is Nothing) Then
                            MessageBox.Show("Error browsing for files", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Else
                            ' The reply's element 0 is compared as text with "Success". On success
                            ' element 1 holds the root names; otherwise it holds the error text
                            ' that is shown.
                            If (results(0).ToString = "Success") Then
                                For Each DriveString As String In results(1)
                                    Dim NewTreeItem As New TreeViewItem
                                    NewTreeItem.Header = DriveString
                                    NewTreeItem.Tag = DriveString
                                    NewTreeItem.Items.Add(" ")
                                    treeView1.Items.Add(NewTreeItem)
                                Next
                                If ((TextBoxFileName.Text <> "") Or IsLinux) And m_PreExpand Then
                                    PreExpand = True
                                End If
                            Else
                                MessageBox.Show(results(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception in the legacy call or the protobuf browse is reported here.
                ' PreExpand stays False in that case, so no walk follows.
                MessageBox.Show("Error browsing for files" & vbCrLf & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
        ' The walk runs outside the try block, so an exception inside it is not caught by the
        ' handler above.
        If Not m_FilesOnly Then
            If PreExpand Then
                Dim ExamineName = TextBoxFileName.Text
                ' On Linux with no previous name, the walk targets "/home".
                If (IsLinux) AndAlso (ExamineName = "") Then
                    ExamineName = "/home"
                End If
                For Each DirectoryTreeItem As TreeViewItem In treeView1.Items
                    ' The first root whose tag is a prefix of the target starts the walk. Example:
                    ' "C:\Data\plant.cfg" splits on "\" into ["C:", "Data", "plant.cfg"] and the
                    ' index starts at 1, so "Data" is the next segment to match. A target that
                    ' both starts and ends with the separator, such as "/home/", starts at index 2
                    ' instead.
                    If ExamineName.StartsWith(DirectoryTreeItem.Tag) Then
                        m_PreExpandFilePath = ExamineName
                        m_PreExpandDirectories = Me.m_PreExpandFilePath.Split(m_OSSepChar)
                        If (m_PreExpandFilePath.StartsWith(m_OSSepChar)) And (m_PreExpandFilePath.EndsWith(m_OSSepChar)) _
                            And (m_PreExpandFilePath.Length > 1) Then
                            m_PreExpandIndex = 2
                        Else
                            m_PreExpandIndex = 1
                        End If
                        ' Form1_Load registers the tree handlers only after GetAllDrives returns.
                        ' Setting IsExpanded here therefore raises no fetch, so directExpand loads
                        ' the children itself, and so on down the path.
                        DirectoryTreeItem.IsExpanded = True
                        directExpand(DirectoryTreeItem)
                        Exit For
                    End If
                Next
            End If
        End If
        ' Set last, so the chained directExpand and GetFilesAndFolder calls made during the walk
        ' do not write into TextBoxFileName.
        m_Ready = True
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Loaded
        ' The initial fill runs before the routed handlers are attached. This keeps the walk's
        ' programmatic expansions from fetching a second time.
        Me.GetAllDrives()
        ' These are routed events, so one handler on treeView1 catches Expanded and Selected from
        ' every TreeViewItem at any depth, with the item as OriginalSource.
        treeView1.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf treeView1_BeforeExpand))
        treeView1.AddHandler(TreeViewItem.SelectedEvent, New RoutedEventHandler(AddressOf treeView1_AfterSelect))
    End Sub


    Private Sub OnClickOK()
        ' Setting DialogResult on a window shown with ShowDialog closes it and returns True to the
        ' caller.
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Returns the ox value of each selected FileName in the list, in SelectedItems order. The list
    ''' is empty when nothing is selected.
    ''' </summary>
    Friend Function GetListOfFiles() As ArrayList
        Dim results As New ArrayList
        For Each theItem As FileName In listView1.SelectedItems
            results.Add(theItem.ox)
        Next
        Return results
    End Function

    ''' <summary>
    ''' Lists the directories and files under Path. Directories become children of tn, each with a
    ''' placeholder; files fill the list and m_FullFilePaths. When pre-expansion is active, it finds
    ''' the child matching the next segment and recurses into it through directExpand.
    ''' </summary>
    Private Sub GetFilesAndFolder(ByVal tn As TreeViewItem, ByVal Path As String)
        ' To get files from the tree you use the following code.  
        Dim NetworkUser As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
        Dim SelectedUser As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
        Dim ViewNodeTN As TreeViewItem = Nothing

        ' "ConfigFiles" is the files-only start. At version 310 with protobuf, a DirectoryPath of
        ' "GetBaseAndConfigFilesDir" returns a list, and its second entry is shown in
        ' TextBoxDirectory. The listing request below still sends "ConfigFiles" as its path.
        If (Path = "ConfigFiles") Then
            If (m_LastSelectedWelreZoVersion >= 310) And (mOPCWCF.UseProtobuf) Then
                Dim SecureBrowse As New Browse_File
                SecureBrowse.Version = 1
                If (m_LastSelectedWelreZoVersion < 311) Then
                    SecureBrowse.UserName = SelectedUser.User
                    SecureBrowse.EncryptedPassword = SelectedUser.PasswordEncrypted
                Else
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        SecureBrowse.UserName = ""
                        SecureBrowse.EncryptedPassword = ABFunctions.ComputeABAsString(SelectedUser.User, SelectedUser.PasswordEncrypted)
                    End If
                End If
                SecureBrowse.GetDrives = True
                SecureBrowse.GetDirectories = False
                SecureBrowse.GetFiles = False
                SecureBrowse.DirectoryPath = "GetBaseAndConfigFilesDir"
                SecureBrowse.FileExtension = ""
                Dim BrowseMemoryStream As New MemoryStream
                ProtoBuf.Serializer.Serialize(BrowseMemoryStream, SecureBrowse)
                Dim BrowseParameters() As Byte = BrowseMemoryStream.ToArray
                Dim ReturnMemoryStream As New MemoryStream
                Dim FENREVELPacket As New FENREVELPacket
                If (m_RemoteSCADAHostNameSelected <> "") Then
                    FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                    FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                FENREVELPacket.CommandNumber = 15
                FENREVELPacket.DataAsBytes = BrowseParameters
                ProtoBuf.Serializer.Serialize(ReturnMemoryStream, FENREVELPacket)
                Dim ByteResults() As Byte = ReturnMemoryStream.ToArray
                ' Transport authentication uses the network-node user; the selected user goes
                ' inside the Browse_File payload.
                Dim Results() As Byte = mOPCWCF.SecureFENREVELProtobuf(ByteResults, NetworkUser.User, NetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                Dim FilesProtoResular = ProtoBuf.Serializer.Deserialize(Of Browse_File_Result)(New MemoryStream(Results))
                If (FilesProtoResular.Success) Then
                    Dim Drives() As String = FilesProtoResular.Drives
                    TextBoxDirectory.Text = Drives(1)
                Else
                    MessageBox.Show(FilesProtoResular.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        Else
            TextBoxDirectory.Text = Path
        End If

        Try
            listView1.Items.Clear()
            SyncLock m_FullFilePaths.SyncRoot
                m_FullFilePaths.Clear()
            End SyncLock
            ' The arrays start empty, with an upper bound of -1. When the reply omits a list, the
            ' loops below then run zero times instead of failing on Nothing.
            Dim DirectoriesStrings(-1) As String
            Dim DirectoryShortStrings(-1) As String
            Dim FullFileNames(-1) As String
            Dim ShortFileNames(-1) As String
            Dim gotData As Boolean = False
            If (m_LastSelectedWelreZoVersion >= 128) Then
                If (m_LastSelectedWelreZoVersion >= 300) And (mOPCWCF.UseProtobuf) Then
                    Dim SecureBrowse As New Browse_File
                    SecureBrowse.Version = 1
                    If (m_LastSelectedWelreZoVersion < 311) Then
                        SecureBrowse.UserName = SelectedUser.User
                        SecureBrowse.EncryptedPassword = SelectedUser.PasswordEncrypted
                    Else
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            SecureBrowse.UserName = ""
                            SecureBrowse.EncryptedPassword = ABFunctions.ComputeABAsString(SelectedUser.User, SelectedUser.PasswordEncrypted)
                        End If
                    End If
                    ' Drives are not requested. Directories are requested unless in files-only
                    ' mode, and files unless in directories-only mode.
                    SecureBrowse.GetDrives = False
                    SecureBrowse.GetDirectories = Not m_FilesOnly
                    SecureBrowse.GetFiles = Not m_DirectoriesOnly
                    SecureBrowse.DirectoryPath = Path
                    ' The selected filter string, such as "*", is sent as it is for the server to
                    ' apply.
                    SecureBrowse.FileExtension = ListBoxFileExt.SelectedItem
                    Dim BrowseMemoryStream As New MemoryStream
                    ProtoBuf.Serializer.Serialize(BrowseMemoryStream, SecureBrowse)
                    Dim BrowseParameters() As Byte = BrowseMemoryStream.ToArray
                    Dim ReturnMemoryStream As New MemoryStream
                    Dim FENREVELPacket As New FENREVELPacket
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    FENREVELPacket.CommandNumber = 15
                    FENREVELPacket.DataAsBytes = BrowseParameters
                    ProtoBuf.Serializer.Serialize(ReturnMemoryStream, FENREVELPacket)
                    Dim ByteResults() As Byte = ReturnMemoryStream.ToArray
                    Dim Results() As Byte = mOPCWCF.SecureFENREVELProtobuf(ByteResults, NetworkUser.User, NetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim FilesProtoResular = ProtoBuf.Serializer.Deserialize(Of Browse_File_Result)(New MemoryStream(Results))
                    ' A list that is Nothing in the reply leaves its empty array in place. Files
                    ' are copied only when not in directories-only mode.
                    If (FilesProtoResular.Success) Then
                        If (FilesProtoResular.Directories IsNot Nothing) Then
                            DirectoriesStrings = FilesProtoResular.Directories
                        End If
                        If (FilesProtoResular.ShortDirectories IsNot Nothing) Then
                            DirectoryShortStrings = FilesProtoResular.ShortDirectories
                        End If
                        If (Not m_DirectoriesOnly) Then
                            If (FilesProtoResular.Files IsNot Nothing) Then
                                FullFileNames = FilesProtoResular.Files
                            End If
                            If (FilesProtoResular.ShortFileNames IsNot Nothing) Then
                                ShortFileNames = FilesProtoResular.ShortFileNames
                            End If
                            If (Not m_DirectoriesOnly) Then
                                If (FilesProtoResular.Files IsNot Nothing) Then
                                    FullFileNames = FilesProtoResular.Files
                                End If
                                If (FilesProtoResular.ShortFileNames IsNot Nothing) Then
                                    ShortFileNames = FilesProtoResular.ShortFileNames
                                End If
                            End If
                            gotData = True
                        End If
                        gotData = True
                    Else
                        MessageBox.Show(FilesProtoResular.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                Else
                    ' Legacy flags are drives False, directories unless files-only, and files
                    ' unless directories-only. On success the reply holds full directory paths at
                    ' index 2, short directory names at 3, full file paths at 4 and short file
                    ' names at 5.
                    Dim wParameters(5) As Object
                    wParameters(0) = 1   'Browse directories
                    wParameters(1) = False
                    wParameters(2) = Not m_FilesOnly
                    wParameters(3) = Not m_DirectoriesOnly
                    wParameters(4) = Path   'Starting point
                    wParameters(5) = ListBoxFileExt.SelectedItem 'File extension

                    Dim FileParameters(3) As Object
                    FileParameters(0) = 1 'Send this request to the WelreZo program
                    FileParameters(1) = SelectedUser.User
                    FileParameters(2) = SelectedUser.PasswordEncrypted
                    FileParameters(3) = wParameters

                    Dim results() As Object
                    ' If the call throws, results stays Nothing. The user then sees the exception
                    ' message and then the generic "Error browsing for files" box.
                    Try
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            Dim SendOnParameters(5) As Object
                            SendOnParameters(0) = 2 'Send this function on to the remote SCADA Host
                            SendOnParameters(1) = 1 'On the local Network Node
                            SendOnParameters(2) = m_RemoteSCADAHostNameSelected 'To the remote SCADA Host
                            SendOnParameters(3) = "" 'In this directory
                            SendOnParameters(4) = "SecureBrowseFile"
                            SendOnParameters(5) = FileParameters
                            results = ClassByteConvert.FromByte(mOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendOnParameters)))
                        Else
                            Dim SendToWelreZoProgramWCF(2) As Object
                            SendToWelreZoProgramWCF(0) = 1
                            SendToWelreZoProgramWCF(1) = "SecureBrowseFile"
                            SendToWelreZoProgramWCF(2) = FileParameters
                            results = ClassByteConvert.FromByte(mOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendToWelreZoProgramWCF)))
                        End If
                    Catch ex As Exception
                        MessageBox.Show("Error browsing for files" & vbCrLf & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try

                    If (results Is Nothing) Then
                        MessageBox.Show("Error browsing for files", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        If (results(0).ToString = "Success") Then
                            DirectoriesStrings = results(2)
                            DirectoryShortStrings = results(3)
                            If (Not m_DirectoriesOnly) Then
                                FullFileNames = results(4)
                                ShortFileNames = results(5)
                            End If
                            gotData = True
                        Else
                            MessageBox.Show(results(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If


            End If
            If (gotData) Then
                Dim Iterator1 As Integer
                Dim TreeName As String
                Dim ListName As String
                Dim TreeViewNode As TreeViewItem
                ' Each directory becomes a node whose Tag is the full path and whose Header is the
                ' short name. DirectoryShortStrings is indexed in step with DirectoriesStrings.
                For Iterator1 = 0 To DirectoriesStrings.GetLength(0) - 1
                    TreeName = DirectoriesStrings(Iterator1)
                    TreeViewNode = New TreeViewItem
                    ' A child continues the walk when its full path is a prefix of the target,
                    ' segments remain, and its short name equals the next segment. Example: at
                    ' index 1 for "C:\Data\plant.cfg", a child with header "Data" and tag
                    ' "C:\Data" matches, the index moves to 2, and that child is expanded next.
                    If (m_PreExpandFilePath <> "") _
                        AndAlso (m_PreExpandFilePath.StartsWith(TreeName)) _
                        AndAlso (m_PreExpandDirectories.GetLength(0) > Me.m_PreExpandIndex) _
                        AndAlso (DirectoryShortStrings(Iterator1) = m_PreExpandDirectories(Me.m_PreExpandIndex)) Then
                        Me.m_PreExpandIndex += 1
                        ViewNodeTN = TreeViewNode
                    End If
                    TreeViewNode.Tag = TreeName
                    TreeViewNode.Header = DirectoryShortStrings(Iterator1)
                    ' The placeholder gives each new child an expander. Its contents load only
                    ' when the child is expanded.
                    TreeViewNode.Items.Add(" ")
                    tn.Items.Add(TreeViewNode)
                Next
                SyncLock m_FullFilePaths.SyncRoot
                    ' Each short name is shown as a FileName entry. The map keeps the first full
                    ' path per short name, and a duplicate short name still appears in the list.
                    ' ShortFileNames is read in step with FullFileNames.
                    For Iterator1 = 0 To FullFileNames.GetLength(0) - 1
                        ListName = FullFileNames(Iterator1)
                        Dim NewFileName As New FileName(ShortFileNames(Iterator1))
                        listView1.Items.Add(NewFileName)
                        If (m_FullFilePaths.Contains(ShortFileNames(Iterator1)) = False) Then
                            m_FullFilePaths.Add(ShortFileNames(Iterator1), ListName)
                        End If
                    Next
                End SyncLock
            End If

            ' A matched child is expanded and listed through directExpand, which calls back into
            ' this method one level deeper. When no child matches, the target is cleared, which
            ' ends the walk and lets later handler calls write the selection into TextBoxFileName.
            If (ViewNodeTN IsNot Nothing) Then
                ViewNodeTN.IsExpanded = True
                Me.directExpand(ViewNodeTN)
            Else
                m_PreExpandFilePath = ""
            End If
        Catch ex As Exception
            ' Errors while building the tree or list, including those from the nested calls, are
            ' shown with the exception source as the caption.
            MessageBox.Show(ex.Message, ex.Source, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes only the file list and the directory box for Path; the tree is not touched. Called
    ''' on node selection and on a filter change.
    ''' </summary>
    Private Sub GetFiles(ByVal Path As String)
        Me.TextBoxDirectory.Text = Path
        Try
            listView1.Items.Clear()
            SyncLock m_FullFilePaths.SyncRoot
                m_FullFilePaths.Clear()
            End SyncLock
            Dim FullFileNames(-1) As String
            Dim ShortFileNames(-1) As String
            Dim gotData = False
            Dim FileData() As Object
            If m_LastSelectedWelreZoVersion >= 128 Then
                Dim SelectedNetworkUser As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
                Dim SelectedUser As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
                If (m_LastSelectedWelreZoVersion >= 300) And (mOPCWCF.UseProtobuf) Then
                    Dim SecureBrowse As New Browse_File
                    SecureBrowse.Version = 1
                    If (m_LastSelectedWelreZoVersion < 311) Then
                        SecureBrowse.UserName = SelectedUser.User
                        SecureBrowse.EncryptedPassword = SelectedUser.PasswordEncrypted
                    Else
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            SecureBrowse.UserName = ""
                            SecureBrowse.EncryptedPassword = ABFunctions.ComputeABAsString(SelectedUser.User, SelectedUser.PasswordEncrypted)
                        End If
                    End If
                    SecureBrowse.GetDrives = False
                    ' Only files are requested, filtered by the selected extension, using the same
                    ' credential and routing rules as the other browse requests.
                    SecureBrowse.GetDirectories = False
                    SecureBrowse.GetFiles = True
                    SecureBrowse.DirectoryPath = Path
                    SecureBrowse.FileExtension = ListBoxFileExt.SelectedItem
                    Dim BrowseMemoryStream As New MemoryStream
                    ProtoBuf.Serializer.Serialize(BrowseMemoryStream, SecureBrowse)
                    Dim BrowseParameters() As Byte = BrowseMemoryStream.ToArray
                    Dim ReturnMemoryStream As New MemoryStream
                    Dim FENREVELPacket As New FENREVELPacket
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        FENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        FENREVELPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        FENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        FENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    FENREVELPacket.CommandNumber = 15
                    FENREVELPacket.DataAsBytes = BrowseParameters
                    ProtoBuf.Serializer.Serialize(ReturnMemoryStream, FENREVELPacket)
                    Dim ByteResults() As Byte = ReturnMemoryStream.ToArray
                    Dim Results() As Byte = mOPCWCF.SecureFENREVELProtobuf(ByteResults, SelectedNetworkUser.User, SelectedNetworkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim FilesProtoResult = ProtoBuf.Serializer.Deserialize(Of Browse_File_Result)(New MemoryStream(Results))
                    If (FilesProtoResult.Success) Then
                        If (FilesProtoResult.Files IsNot Nothing) Then
                            FullFileNames = FilesProtoResult.Files
                        End If
                        If (FilesProtoResult.ShortFileNames IsNot Nothing) Then
                            ShortFileNames = FilesProtoResult.ShortFileNames
                        End If
                        gotData = True
                    Else
                        MessageBox.Show(FilesProtoResult.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                Else
                    ' The legacy request asks for files only. Reply indexes 4 and 5 hold full
                    ' paths and short names, the same layout GetFilesAndFolder reads.
                    Dim wParameters(5) As Object
                    wParameters(0) = 1   'Browse directories
                    wParameters(1) = False
                    wParameters(2) = False
                    wParameters(3) = True
                    wParameters(4) = Path   'Starting point
                    wParameters(5) = ListBoxFileExt.SelectedItem 'File Extension

                    Dim FileParameters(3) As Object
                    FileParameters(0) = 1 'Send this request to the OPCSystem program
                    FileParameters(1) = SelectedUser.User
                    FileParameters(2) = SelectedUser.PasswordEncrypted
                    FileParameters(3) = wParameters

                    Try
                        If (m_RemoteSCADAHostNameSelected <> "") Then   ' Secure browse file
                            Dim SendOnParameters(5) As Object
                            SendOnParameters(0) = 2 'Send this function on to the remote SCADA Host
                            SendOnParameters(1) = 1 'On the local Network Node
                            SendOnParameters(2) = m_RemoteSCADAHostNameSelected 'To the remote SCADA Host
                            SendOnParameters(3) = "" 'In this directory
                            SendOnParameters(4) = "SecureBrowseFile"
                            SendOnParameters(5) = FileParameters
                            FileData = ClassByteConvert.FromByte(mOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendOnParameters)))
                        Else
                            Dim SendToWelreZoProgramWCF(2) As Object
                            SendToWelreZoProgramWCF(0) = 1
                            SendToWelreZoProgramWCF(1) = "SecureBrowseFile"
                            SendToWelreZoProgramWCF(2) = FileParameters
                            FileData = ClassByteConvert.FromByte(mOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(SendToWelreZoProgramWCF)))
                        End If
                    Catch ex As Exception
                        MessageBox.Show("Error browsing for files" & vbCrLf & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try

                    ' FileData stays Nothing when the call above threw, so both that exception
                    ' message and this generic message are shown.
                    If (FileData Is Nothing) Then
                        MessageBox.Show("Error browsing for files", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        If (FileData(0).ToString = "Success") Then
                            FullFileNames = FileData(4)
                            ShortFileNames = FileData(5)
                            gotData = True
                        Else
                            MessageBox.Show(FileData(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                End If
                If (gotData) Then
                    Dim Iterator1 As Integer
                    Dim ListName As String
                    SyncLock m_FullFilePaths.SyncRoot
                        ' Rebuilds the list and the short-to-full map under the lock, keeping the
                        ' first full path for each short name.
                        For Iterator1 = 0 To FullFileNames.GetLength(0) - 1
                            ListName = FullFileNames(Iterator1)
                            Dim NewFileName As New FileName(ShortFileNames(Iterator1))
                            Dim NewListViewItem As New System.Windows.Forms.ListViewItem(ShortFileNames(Iterator1))
                            NewListViewItem.Tag = ListName
                            listView1.Items.Add(NewFileName)
                            If m_FullFilePaths.Contains(ShortFileNames(Iterator1)) = False Then
                                m_FullFilePaths.Add(ShortFileNames(Iterator1), ListName)
                            End If
                        Next
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, ex.Source, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the routed Selected event; OriginalSource is the selected TreeViewItem and is
    ''' accessed late-bound. The node's files are always listed. The name box is written only after
    ''' loading and outside a pre-expansion walk.
    ''' </summary>
    Private Sub treeView1_AfterSelect(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If (m_EnableSelectionEvents) Then
            If (e IsNot Nothing) AndAlso (e.OriginalSource IsNot Nothing) Then
                GetFiles(e.OriginalSource.Tag)
                m_lastSelectedNode = e.OriginalSource
                If (m_PreExpandFilePath = "") And (m_Ready) Then
                    Dim TagString As String = e.OriginalSource.Tag
                    ' A separator is appended when the node's parent has a Tag, meaning a nested
                    ' node under a tagged item, or whenever the server is Linux. Because Or
                    ' evaluates both sides, the Parent.Tag read still runs in the Linux case.
                    If (e.OriginalSource.Parent IsNot Nothing) Or (m_OSSepChar = "/") Then
                        If (e.OriginalSource.Parent.Tag IsNot Nothing) _
                            Or (m_OSSepChar = "/") Then
                            TagString = TagString & m_OSSepChar
                        End If
                    End If
                    ' From version 310 the name is cut to the text after the last
                    ' m_SepCharForFile. This is the same trimming used in the constructor and the
                    ' list handler.
                    If m_LastSelectedWelreZoVersion >= 310 Then
                        Dim SepCharIndex As Integer = TagString.LastIndexOf(m_SepCharForFile)
                        If (SepCharIndex > 0) Then
                            TagString = TagString.Remove(0, SepCharIndex + 1)
                        End If
                    End If
                    TextBoxFileName.Text = TagString
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the routed Expanded event, after the node has opened. The placeholder is cleared and
    ''' the children and files are loaded. When idle, the node's path is written and the node is
    ''' selected, which raises Selected, so treeView1_AfterSelect lists the files again.
    ''' </summary>
    Private Sub treeView1_BeforeExpand(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim tn As New TreeViewItem
        tn = CType(e.OriginalSource, TreeViewItem)
        If (m_EnableSelectionEvents) Then
            If (tn IsNot Nothing) Then
                tn.Items.Clear()
                GetFilesAndFolder(tn, tn.Tag)
                m_lastSelectedNode = tn
                If (m_PreExpandFilePath = "") And (m_Ready) Then
                    Dim TagString As String = tn.Tag
                    If (tn.Parent IsNot Nothing) Or (m_OSSepChar = "/") Then
                        Try
                            Dim ParentItem As System.Windows.Controls.TreeViewItem
                            ParentItem = tn.Parent
                            ' The test reads the expanded node's own Tag. Any exception is
                            ' swallowed, so the name is still written, just without a separator.
                            If (e.OriginalSource.Tag IsNot Nothing) _
                                Or (m_OSSepChar = "/") Then
                                TagString = TagString & m_OSSepChar
                            End If
                        Catch
                        End Try
                    End If
                    If m_LastSelectedWelreZoVersion >= 310 Then
                        Dim SepCharIndex As Integer = TagString.LastIndexOf(m_SepCharForFile)
                        If (SepCharIndex > 0) Then
                            TagString = TagString.Remove(0, SepCharIndex + 1)
                        End If
                    End If
                    TextBoxFileName.Text = TagString
                    tn.IsSelected = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same work as treeView1_BeforeExpand, but is called directly for the pre-expansion
    ''' walk, because during the initial fill no Expanded handler is registered yet.
    ''' </summary>
    Private Sub directExpand(ByRef TVI As System.Windows.Controls.TreeViewItem)
        If (m_EnableSelectionEvents) Then
            If (TVI IsNot Nothing) Then
                TVI.Items.Clear()
                GetFilesAndFolder(TVI, TVI.Tag)
                m_lastSelectedNode = TVI
                If (m_PreExpandFilePath = "") And (m_Ready) Then
                    Dim TagString As String = TVI.Tag
                    If (TVI.Parent IsNot Nothing) Or (m_OSSepChar = "/") Then
                        Try
                            ' When the parent is the TreeView itself, the cast throws and the
                            ' catch skips the separator. This happens even on Linux, since Or
                            ' evaluates the cast first.
                            If (CType(TVI.Parent, System.Windows.Controls.TreeViewItem).Tag IsNot Nothing) _
                                Or (m_OSSepChar = "/") Then
                                TagString = TagString & m_OSSepChar
                            End If
                        Catch
                        End Try
                    End If
                    If m_LastSelectedWelreZoVersion >= 310 Then
                        Dim SepCharIndex As Integer = TagString.LastIndexOf(m_SepCharForFile)
                        If (SepCharIndex > 0) Then
                            TagString = TagString.Remove(0, SepCharIndex + 1)
                        End If
                    End If
                    TextBoxFileName.Text = TagString
                    TVI.IsSelected = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses only the first selected item. Its ox value is the key into m_FullFilePaths, and the
    ''' full path, cut to its last segment from version 310, becomes the file name.
    ''' </summary>
    Private Sub ListView1_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles listView1.SelectionChanged
        If (m_EnableSelectionEvents AndAlso listView1.SelectedItems IsNot Nothing AndAlso listView1.SelectedItems.Count > 0) Then
            Dim TheSelectedItem As FileName = listView1.SelectedItems(0)
            Dim keyString = TheSelectedItem.ox
            SyncLock m_FullFilePaths.SyncRoot
                If m_FullFilePaths.Contains(keyString) Then
                    Dim SelectedFilePath As String = m_FullFilePaths(TheSelectedItem.ox)
                    If m_LastSelectedWelreZoVersion >= 310 Then
                        Dim SepCharIndex As Integer = SelectedFilePath.LastIndexOf(m_SepCharForFile)
                        If (SepCharIndex > 0) Then
                            SelectedFilePath = SelectedFilePath.Remove(0, SepCharIndex + 1)
                        End If
                    End If
                    TextBoxFileName.Text = SelectedFilePath
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' A new filter re-lists the files of the directory currently shown. Nothing is fetched before
    ''' any directory has been displayed.
    ''' </summary>
    Private Sub ListBoxFileExt_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ListBoxFileExt.SelectionChanged
        If (m_EnableSelectionEvents) Then
            If TextBoxDirectory.Text <> "" Then
                GetFiles(TextBoxDirectory.Text)
            End If
        End If
    End Sub

    Private Sub TextBoxFileName_TextChanged(sender As Object, e As System.EventArgs) Handles TextBoxFileName.TextChanged
        ' OK stays disabled while the name box is empty, including when trimming a directory path
        ' leaves nothing.
        ButtonOK.IsEnabled = (TextBoxFileName.Text <> "")
    End Sub

    Private Sub ButtonOK_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' The Enter key accepts the dialog the same way as OK, through OnClickOK.
        If e.Key = System.Windows.Input.Key.Enter Then
            OnClickOK()
        End If
    End Sub
End Class
