' A WPF dialog that browses a controller's programs and tags through a service client and lets the
' user pick one tag address. CheckIfNewServer stores the node, remote host and driver and then
' calls RefreshBrowseView, which fills the program list. Picking a program calls GetVariables,
' which fills the tag list. Picking a tag sets the address text box and the data type combo boxes.
' Both loaders first ask the server for its version, which decides between protobuf packets and
' the older object-array commands. Friend flags report the outcome to the caller, and closing only
' hides the window so the same instance and its cached state can be reused.
Imports OAS_DriverLibrary
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xaml
Imports System.Linq
Imports System.ComponentModel
Imports Xceed.Wpf.Toolkit
Imports BeldaTo
Imports System.IO
Imports ProtoBuf

Public Class FormBrowseABAddress


    Dim itemforList As ListViewItem
    ''' <summary>
    ''' Each loader sets this False when it starts and True only after a load completes with no
    ''' error, so it stays False after any failed or aborted browse.
    ''' </summary>
    Dim EnableBrowseSelection As Boolean

    ''' <summary>
    ''' The service client used for every request; it must be assigned before CheckIfNewServer or
    ''' ButtonRefresh triggers a browse.
    ''' </summary>
    Private mOPCWCF As IOPCWCF
    Friend Property OPCWCF As IOPCWCF
        Get
            Return mOPCWCF
        End Get
        Set(value As IOPCWCF)
            mOPCWCF = value
        End Set
    End Property


    ''' <summary>
    ''' The last node, remote host and driver sent to the server; an empty remote host name means
    ''' the request goes straight to the node rather than being forwarded.
    ''' </summary>
    Dim m_NetworkNodeNameSelected As String = ""
    Dim m_RemoteSCADAHostNameSelected As String = ""
    Dim m_InstanceGUIDFromForm As String = ""
    Dim m_DriverName As String = ""
    ''' <summary>
    ''' Set by OK, Cancel and closing so the caller can tell the dialog has finished; nothing in
    ''' this class resets it to False.
    ''' </summary>
    Friend Done As Boolean = False
    ''' <summary>
    ''' Only ButtonOK_Click sets this, so the caller can tell OK apart from Cancel or closing the
    ''' window.
    ''' </summary>
    Friend OKSelected As Boolean = False
    ''' <summary>
    ''' True only after the most recent program or tag load succeeded; every error path sets it back
    ''' to False.
    ''' </summary>
    Friend OKToShow As Boolean = False
    ''' <summary>
    ''' Starts at 0, which sends the first version query down the object-array path. Each later
    ''' query overwrites it, and values of 300 and above allow the protobuf path to be tried.
    ''' </summary>
    Friend m_NodeWelreZoVersion As Integer = 0


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Runs a new browse only when the node, remote host or driver differs from the last call.
    ''' Calling it again with the same three values keeps the current lists without another server
    ''' round trip.
    ''' </summary>
    Friend Sub CheckIfNewServer(NewNetworkNodeSelected As String, NewRemoteSCADAHostNameSelected As String, DriverName As String)
        If m_NetworkNodeNameSelected = NewNetworkNodeSelected And m_RemoteSCADAHostNameSelected = NewRemoteSCADAHostNameSelected And m_DriverName = DriverName Then
            Exit Sub
        End If

        m_NetworkNodeNameSelected = NewNetworkNodeSelected
        m_RemoteSCADAHostNameSelected = NewRemoteSCADAHostNameSelected
        ' The first underscore in WPF label text is taken as an access key marker. The added
        ' leading underscore takes that role so the name's own underscores still display:
        ' "My_Driver" becomes "_My_Driver" and shows as My_Driver.
        If DriverName.Contains("_") Then
            LabelDriver.Content = "_" + DriverName
        Else
            LabelDriver.Content = DriverName
        End If
        m_DriverName = DriverName
        RefreshBrowseView()
    End Sub

    ''' <summary>
    ''' Creates a random identifier from 16 bytes of cryptographic randomness the first time it is
    ''' called, caches it in m_InstanceGUIDFromForm, and returns the same string on every later
    ''' call.
    ''' </summary>
    Private Function LocalInstanceGUID() As String
        If m_InstanceGUIDFromForm = "" Then
            ' generate unique ID in Local Cluster
            Dim bytes As Byte() = New Byte(15) {}
            Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
            Dim uuid As New Guid(bytes)
            m_InstanceGUIDFromForm = uuid.ToString
        End If
        Return m_InstanceGUIDFromForm
    End Function

    ''' <summary>
    ''' SelectionChanged also fires when the list is cleared and the selection goes to -1; that case
    ''' is skipped so no tag load runs without a program.
    ''' </summary>
    Private Sub listBox_Programs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles listBox_Programs.SelectionChanged
        If listBox_Programs.SelectedIndex <> -1 Then
            GetVariables(CStr(listBox_Programs.SelectedItem))
        End If
    End Sub
    ''' <summary>
    ''' Filters the tag list in place by hiding rows instead of removing them, so the loaded items
    ''' and their order stay intact and clearing the search box shows every row again.
    ''' </summary>
    Private Sub textBoxSearch_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles textBoxSearch.TextChanged
        If ABTagListView Is Nothing Then Return

        ' Both the search text and the tag fields are lowered with the invariant culture, so the
        ' match ignores case; an empty search matches every row because Contains("") is True.
        Dim searchText = textBoxSearch.Text.ToLowerInvariant()


        Try

            ' Any row whose content is not an AB_Tag is skipped and keeps its current visibility.
            For Each viewItem As ListViewItem In ABTagListView.Items
                Dim abTag = TryCast(viewItem.Content, AB_Tag)
                If abTag Is Nothing Then Continue For

                ' Determine if this item matches the search text
                Dim isVisible = abTag.TagName.ToLowerInvariant().Contains(searchText) _
                            OrElse abTag.TagAddress.ToString().ToLowerInvariant().Contains(searchText)

                ' Collapsed rows take up no space in the list but remain in Items.
                viewItem.Visibility = If(isVisible, Visibility.Visible, Visibility.Collapsed)
            Next
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Converts the selected tag's type name into positions in the two data type combo boxes. The
    ''' numbers are indexes into those boxes' item lists, so reordering the items in the markup
    ''' changes their meaning.
    ''' </summary>
    Private Sub ABTagListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ABTagListView.SelectionChanged
        If ABTagListView.SelectedItems.Count > 0 Then
            ' Each row in ABTagListView is a ListViewItem wrapping an AB_Tag, as GetVariables
            ' builds them, so the selection is unwrapped twice.
            Dim aB_Tag As AB_Tag = DirectCast(DirectCast(ABTagListView.SelectedItem, ListViewItem).Content, AB_Tag)
            ' A type name that contains STRING anywhere in it, in any case, takes this branch
            ' before the exact-name table below is checked.
            If aB_Tag.TagDataType.ToUpper.Contains("STRING") Then

                ComboBox_Value_DataType.SelectedIndex = 11 ' string
                ComboBoxABDataType.SelectedIndex = 1
            Else
                ' The type name is upper-cased first, so for example "dint" matches the DINT case
                ' and selects index 6.
                Select Case aB_Tag.TagDataType.ToUpper()
                    Case "BOOL"
                        ComboBox_Value_DataType.SelectedIndex = 10 'Bool
                    Case "SINT"
                        ComboBox_Value_DataType.SelectedIndex = 4 ' 8 bit Signed
                    Case "DINT"
                        ComboBox_Value_DataType.SelectedIndex = 6 ' 32 bit signed
                    Case "REAL"
                        ComboBox_Value_DataType.SelectedIndex = 1 ' Single 32 bit
                    Case "LINT"
                        ComboBox_Value_DataType.SelectedIndex = 8 ' 64 bit signed
                    Case "USINT"
                        ComboBox_Value_DataType.SelectedIndex = 5 ' unsigned 8 bit
                    Case "UDINT"
                        ComboBox_Value_DataType.SelectedIndex = 7 ' unsigned 32 bit
                    Case "ULINT"
                        ComboBox_Value_DataType.SelectedIndex = 8 ' 64 bit
                    Case "LREAL"
                        ComboBox_Value_DataType.SelectedIndex = 0 'Double
                    Case "DWORD"
                        ComboBox_Value_DataType.SelectedIndex = 6 ' 32 bit
                    Case "INT"
                        ComboBox_Value_DataType.SelectedIndex = 6 ' 32 bit signed
                    Case "UINT"
                        ComboBox_Value_DataType.SelectedIndex = 7 ' 32 bit unsigned
                    ' Any type name not listed, such as a user-defined structure, selects index
                    ' 18.
                    Case Else
                        ComboBox_Value_DataType.SelectedIndex = 18 ' Do not set DataType
                End Select
                ComboBoxABDataType.SelectedIndex = 0 ' Logix Data type
            End If

            ' The address placed here is the tag's TagAddress, the full program-and-tag string the
            ' server returned, not the short TagName.
            TextBoxABAddress.Text = aB_Tag.TagAddress
        End If
    End Sub



    ''' <summary>
    ''' Clears both lists, works out the server version, then asks for program names with GetABTags
    ''' False and an empty ProgramName. Every failure shows a message box and leaves both lists
    ''' empty.
    ''' </summary>
    Private Sub RefreshBrowseView()
        EnableBrowseSelection = False
        listBox_Programs.Items.Clear()
        ABTagListView.Items.Clear()

        ' The network credentials authenticate the transport call itself; the user credentials
        ' fetched further down go inside the browse request.
        Dim newnetworkuser = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

        Try
            Dim CanNotDoProtobuf As Boolean = False
            ' VB's And does not short-circuit, so UseProtobuf is called even when the version is
            ' below 300. With the version still 0, as on the first call, this goes straight to the
            ' object-array query.
            If m_NodeWelreZoVersion >= 300 And OPCWCF.UseProtobuf() Then
                Try ' if not able to use protobuf, 
                    ' Convert Data to Serialized Byte
                    Dim memStream1 As New MemoryStream()
                    ' The 6 is sent as the request's data, and the reply is read as
                    ' Response_GetVersion_6; the fallback query below sends the same 6 as its
                    ' single parameter.
                    Dim VersionRequest As Integer = 6
                    ProtoBuf.Serializer.Serialize(Of Integer)(memStream1, VersionRequest)
                    Dim ByteArray As Byte() = memStream1.ToArray


                    Dim memstream2 As New MemoryStream
                    Dim NewOASPacket As New OASPacket
                    ' A non-empty remote host switches the packet to the remote-host form and
                    ' names that host, so the node forwards the request there.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        NewOASPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        NewOASPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        NewOASPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        NewOASPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    NewOASPacket.CommandNumber = command.GetFENREVELVersion 'get Version
                    NewOASPacket.DataAsBytes = ByteArray

                    Serializer.Serialize(Of OASPacket)(memstream2, NewOASPacket)

                    Dim OASPacketAsBytes As Byte() = memstream2.ToArray

                    ' The last argument tells the service whether the request is for a remote
                    ' host.
                    Dim byteResult As Byte() = OPCWCF.SecureFENREVELProtobuf(OASPacketAsBytes, newnetworkuser.User, newnetworkuser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim AnswerStreamas As System.IO.MemoryStream = New MemoryStream(byteResult)
                    Dim Result As Response_GetVersion_6
                    Result = Serializer.Deserialize(Of Response_GetVersion_6)(AnswerStreamas)
                    ' A version below 1, or any exception in this block, drops to the object-array
                    ' query instead of failing the browse.
                    If Result.FENREVELVersion < 1 Then
                        CanNotDoProtobuf = True

                    Else
                        m_NodeWelreZoVersion = Result.FENREVELVersion
                    End If
                Catch ex As Exception
                    CanNotDoProtobuf = True
                End Try
            Else
                CanNotDoProtobuf = True
            End If

            ' The older path encodes the command as an object array. Locally it is {1,
            ' "GetVersion", Param}; when forwarding, the remote host name and an empty string come
            ' before the command name.
            If CanNotDoProtobuf Then

                Dim Command(2) As Object
                Dim Param(0) As Object
                Param(0) = 6

                ' The arrays assigned here replace the three-element Command array declared above,
                ' so its declared size has no effect.
                If m_RemoteSCADAHostNameSelected <> "" Then
                    Command = {2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersion", Param}
                Else
                    Command = {1, "GetVersion", Param}
                End If
                ' The reply's first element is taken as the version number, and an exception here
                ' is caught by the outer handler.
                Dim passbag As Object() = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Command)))
                m_NodeWelreZoVersion = CInt(passbag(0))
            End If

        Catch ex As Exception
            OKToShow = False
            Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Program Names", ex.Message, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        ' A version below 1 means neither query gave a usable answer, so the browse stops before
        ' any program request is sent.
        If m_NodeWelreZoVersion < 1 Then
            OKToShow = False
            Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Program Names", OEM_Engine_Service + " is not reachable.", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Example: if the server reports 310, the protobuf request below is used and, because 310
        ' is below 311, the plain user and encrypted password are placed in it. From 311 up they
        ' are set only for a remote host, as an empty user name and a value from
        ' ABFunctions.ComputeABAsString, and a local request leaves both fields unset.
        Dim NewUserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)
        ' The check is repeated with the version just obtained, so a server first seen as 0 can
        ' use protobuf for the browse once its version is known.
        If m_NodeWelreZoVersion >= 300 And OPCWCF.UseProtobuf() Then
            Try ' if not able to use protobuf, 
                Dim memStream1 As New MemoryStream()
                Dim NewABBrowse As New AB_Browse
                NewABBrowse.Version = 1

                If m_NodeWelreZoVersion < 311 Then
                    NewABBrowse.UserName = NewUserAndPassword.User
                    NewABBrowse.EncryptedPassword = NewUserAndPassword.PasswordEncrypted
                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    NewABBrowse.UserName = ""
                    NewABBrowse.EncryptedPassword = ABFunctions.ComputeABAsString(NewUserAndPassword.User, NewUserAndPassword.PasswordEncrypted)
                End If

                ' GetABTags False with an empty ProgramName asks for program names only;
                ' GetVariables sends the same request with True and a program name.
                NewABBrowse.DriverName = m_DriverName
                NewABBrowse.GetABTags = False
                NewABBrowse.ProgramName = ""


                Serializer.Serialize(Of AB_Browse)(memStream1, NewABBrowse)
                Dim ByteArray As Byte() = memStream1.ToArray

                Dim memstream2 As New MemoryStream
                Dim NewOASPacket As New OASPacket
                If m_RemoteSCADAHostNameSelected <> "" Then
                    NewOASPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    NewOASPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                    NewOASPacket.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    NewOASPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If

                ' Command number 14 selects the browse operation on the server, while the version
                ' query above uses the GetFENREVELVersion member of the command enumeration.
                NewOASPacket.CommandNumber = 14 ' AB Browse
                NewOASPacket.DataAsBytes = ByteArray

                Serializer.Serialize(Of OASPacket)(memstream2, NewOASPacket)

                Dim OASPacketAsBytes As Byte() = memstream2.ToArray

                Dim byteResult As Byte() = OPCWCF.SecureFENREVELProtobuf(OASPacketAsBytes, newnetworkuser.User, newnetworkuser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                Dim AnswerStreamas As System.IO.MemoryStream = New MemoryStream(byteResult)
                Dim Result As AB_Browse_Result

                Result = Serializer.Deserialize(Of AB_Browse_Result)(AnswerStreamas)
                ' Only ProgramAndTag is read from each returned entry here; it becomes one line in
                ' the program list.
                If Result.Success = True Then
                    For Each aABTag In Result.ABTags
                        Me.listBox_Programs.Items.Add(aABTag.ProgramAndTag)
                    Next
                    OKToShow = True
                Else
                    OKToShow = False
                    Xceed.Wpf.Toolkit.MessageBox.Show(Result.ErrorString, "Error Program Names", MessageBoxButton.OK, MessageBoxImage.Error)
                    ' Clearing the stored driver name means the next CheckIfNewServer call no
                    ' longer matches, so it refreshes again even when it passes the same driver.
                    If Result.ErrorString.Contains("Unable to reach PLC") Then
                        m_DriverName = "" ' disable future return
                    End If
                    Exit Sub
                End If
            Catch ex As Exception
                OKToShow = False
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Program Names", ex.Message, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
        Else
            ' The object-array form carries the same fields as the protobuf request, by position:
            ' display mode 1, the driver, the GetABTags flag and the program name.
            Dim OneWayComm(3) As Object
            OneWayComm(0) = 1 ' displayname
            OneWayComm(1) = m_DriverName
            OneWayComm(2) = False 'GetABTags
            OneWayComm(3) = "" 'ProgramName"


            ' Param adds a leading 1 and the user credentials ahead of the request fields.
            Dim Command(2) As Object
            Dim Param(3) As Object
            Param(0) = 1
            Param(1) = NewUserAndPassword.User
            Param(2) = NewUserAndPassword.PasswordEncrypted
            Param(3) = OneWayComm

            Dim passbag As Object()
            Try
                If m_RemoteSCADAHostNameSelected <> "" Then
                    Command = {2, 1, m_RemoteSCADAHostNameSelected, "", "ABBrowse", Param}
                Else
                    Command = {1, "ABBrowse", Param}
                End If
                ' The exception handler covers only the call and its decoding; a reply that
                ' decodes to Nothing is handled just below.
                passbag = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Command)))
            Catch ex As Exception
                OKToShow = False
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Program Names", ex.Message, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
            ' An empty reply is reported as an error instead of being indexed.
            If passbag Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Program Names", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                OKToShow = False
                Exit Sub
            End If
            ' A reply starting with "Success" carries the program names as a string array in
            ' element 1. Any other first element means element 1 holds the error text.
            If passbag(0).ToString = "Success" Then
                Dim PrgArray As String() = DirectCast(passbag(1), String())
                If Not PrgArray Is Nothing Then
                    For Each prg In PrgArray
                        Me.listBox_Programs.Items.Add(prg)
                    Next
                End If
                OKToShow = True
            Else
                OKToShow = False
                Xceed.Wpf.Toolkit.MessageBox.Show(passbag(1).ToString, "Error Program Names", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        ' This is reached only after the program list has been filled without error.
        EnableBrowseSelection = True
    End Sub


    ''' <summary>
    ''' Loads the tags of one program into the tag list. It repeats RefreshBrowseView's version
    ''' check, then sends the same browse request with GetABTags True and the chosen program name.
    ''' Only the tag list is cleared, so the program list and its selection stay in place.
    ''' </summary>
    Private Sub GetVariables(ProgramName As String)
        ' The tag list is emptied before any server call, so a failed load leaves it empty instead
        ' of showing the previous program's tags.
        EnableBrowseSelection = False
        ABTagListView.Items.Clear()
        Dim newnetworkuser = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)
        Try
            Dim CanNotDoProtobuf As Boolean = False
            ' As in RefreshBrowseView, the version is asked for again on every call, so each tag
            ' load costs a version round trip before the browse itself.
            If m_NodeWelreZoVersion >= 300 And OPCWCF.UseProtobuf() Then
                Try ' if not able to use protobuf, 
                    ' Convert Data to Serialized Byte
                    Dim memStream1 As New MemoryStream()
                    Dim VersionRequest As Integer = 6
                    ProtoBuf.Serializer.Serialize(Of Integer)(memStream1, VersionRequest)
                    Dim ByteArray As Byte() = memStream1.ToArray


                    Dim memstream2 As New MemoryStream
                    Dim NewOASPacket As New OASPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        NewOASPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        NewOASPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        NewOASPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        NewOASPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    NewOASPacket.CommandNumber = command.GetFENREVELVersion 'get Version
                    NewOASPacket.DataAsBytes = ByteArray

                    Serializer.Serialize(Of OASPacket)(memstream2, NewOASPacket)

                    Dim OASPacketAsBytes As Byte() = memstream2.ToArray

                    Dim byteResult As Byte() = OPCWCF.SecureFENREVELProtobuf(OASPacketAsBytes, newnetworkuser.User, newnetworkuser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim AnswerStreamas As System.IO.MemoryStream = New MemoryStream(byteResult)
                    Dim Result As Response_GetVersion_6
                    Result = Serializer.Deserialize(Of Response_GetVersion_6)(AnswerStreamas)
                    If Result.FENREVELVersion < 1 Then
                        CanNotDoProtobuf = True

                    Else
                        m_NodeWelreZoVersion = Result.FENREVELVersion
                    End If
                Catch ex As Exception
                    CanNotDoProtobuf = True
                End Try
            Else
                CanNotDoProtobuf = True
            End If

            If CanNotDoProtobuf Then

                Dim Command(2) As Object
                Dim Param(0) As Object
                Param(0) = 6
                If m_RemoteSCADAHostNameSelected <> "" Then
                    Command = {2, 1, m_RemoteSCADAHostNameSelected, "", "GetVersion", Param}
                Else
                    Command = {1, "GetVersion", Param}
                End If
                Dim passbag As Object() = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Command)))
                m_NodeWelreZoVersion = CInt(passbag(0))
            End If
        Catch ex As Exception
            OKToShow = False
            Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Program Names", ex.Message, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        ' The error text here still refers to program names even though this method loads tags.
        If m_NodeWelreZoVersion < 1 Then
            OKToShow = False
            Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Program Names", OEM_Engine_Service + " is not reachable.", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim NewUserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)
        ' The same credential rules apply as in RefreshBrowseView: below 311 plain credentials are
        ' sent, and from 311 up they are sent only for a remote host.
        If m_NodeWelreZoVersion >= 300 And OPCWCF.UseProtobuf() Then
            Try ' if not able to use protobuf, 
                Dim memStream1 As New MemoryStream()
                Dim NewABBrowse As New AB_Browse
                NewABBrowse.Version = 1
                If m_NodeWelreZoVersion < 311 Then
                    NewABBrowse.UserName = NewUserAndPassword.User
                    NewABBrowse.EncryptedPassword = NewUserAndPassword.PasswordEncrypted
                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    NewABBrowse.UserName = ""
                    NewABBrowse.EncryptedPassword = ABFunctions.ComputeABAsString(NewUserAndPassword.User, NewUserAndPassword.PasswordEncrypted)
                End If

                NewABBrowse.DriverName = m_DriverName
                ' GetABTags True asks for the tags of the named program rather than the program
                ' list.
                NewABBrowse.GetABTags = True
                NewABBrowse.ProgramName = ProgramName


                Serializer.Serialize(Of AB_Browse)(memStream1, NewABBrowse)
                Dim ByteArray As Byte() = memStream1.ToArray

                Dim memstream2 As New MemoryStream
                Dim NewOASPacket As New OASPacket
                If m_RemoteSCADAHostNameSelected <> "" Then
                    NewOASPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    NewOASPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                    NewOASPacket.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    NewOASPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If

                NewOASPacket.CommandNumber = 14 ' AB Browse
                NewOASPacket.DataAsBytes = ByteArray

                Serializer.Serialize(Of OASPacket)(memstream2, NewOASPacket)

                Dim OASPacketAsBytes As Byte() = memstream2.ToArray

                Dim byteResult As Byte() = OPCWCF.SecureFENREVELProtobuf(OASPacketAsBytes, newnetworkuser.User, newnetworkuser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                Dim AnswerStreamas As System.IO.MemoryStream = New MemoryStream(byteResult)
                Dim Result As AB_Browse_Result

                Result = Serializer.Deserialize(Of AB_Browse_Result)(AnswerStreamas)
                ' Each returned entry becomes one row: ProgramAndTag is the address copied into
                ' TextBoxABAddress on selection, LogixType drives the combo mapping, and Tag is
                ' the name the search also matches.
                If Result.Success = True Then
                    For Each aABTag In Result.ABTags
                        Dim item As New ListViewItem
                        Dim v As New AB_Tag
                        v.TagAddress = aABTag.ProgramAndTag
                        v.TagDataType = aABTag.LogixType
                        v.TagName = aABTag.Tag
                        item.Content = v
                        Me.ABTagListView.Items.Add(item)
                    Next
                    OKToShow = True
                Else
                    OKToShow = False
                    Xceed.Wpf.Toolkit.MessageBox.Show(Result.ErrorString, "Error Program Names", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            Catch ex As Exception
                OKToShow = False
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Program Names", ex.Message, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
        Else
            ' The fields are in the same order as in RefreshBrowseView's request, with GetABTags
            ' True and the selected program in the last slot.
            Dim OneWayComm(3) As Object
            OneWayComm(0) = 1 ' displayname
            OneWayComm(1) = m_DriverName
            OneWayComm(2) = True 'GetABTags
            OneWayComm(3) = ProgramName


            Dim Command(2) As Object
            Dim Param(3) As Object
            Param(0) = 1
            Param(1) = NewUserAndPassword.User
            Param(2) = NewUserAndPassword.PasswordEncrypted
            Param(3) = OneWayComm

            Dim passbag As Object()
            Try
                If m_RemoteSCADAHostNameSelected <> "" Then
                    Command = {2, 1, m_RemoteSCADAHostNameSelected, "", "ABBrowse", Param}
                Else
                    Command = {1, "ABBrowse", Param}
                End If
                passbag = ClassByteConvert.FromByte(OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(Command)))
            Catch ex As Exception
                OKToShow = False
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Program Names", ex.Message, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
            If passbag Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Error Returning Variables", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                OKToShow = False
                Exit Sub
            End If
            ' Unlike the program reply, a successful tag reply holds an object array of rows in
            ' element 1.
            If passbag(0).ToString = "Success" Then
                Dim VariableArray As Object() = DirectCast(passbag(1), Object())
                If VariableArray IsNot Nothing Then
                    ' Each row is read by position: element 0 is the address, 1 the data type and
                    ' 2 the tag name, all converted with CStr.
                    For Each oneVariable As Object() In VariableArray
                        Dim item As New ListViewItem
                        Dim v As New AB_Tag
                        v.TagAddress = CStr(oneVariable(0))
                        v.TagDataType = CStr(oneVariable(1))
                        v.TagName = CStr(oneVariable(2))
                        item.Content = v
                        Me.ABTagListView.Items.Add(item)
                    Next
                End If
                OKToShow = True
            Else
                OKToShow = False
                Xceed.Wpf.Toolkit.MessageBox.Show(passbag(1).ToString, "Error Returning Variables", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        ' This is reached only after the tag list has been filled without error.
        EnableBrowseSelection = True
    End Sub


    ''' <summary>
    ''' Reloads the program list for the current node and driver without the same-values check in
    ''' CheckIfNewServer.
    ''' </summary>
    Private Sub ButtonRefresh_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ButtonRefresh.Click
        RefreshBrowseView()

    End Sub

    ''' <summary>
    ''' Setting DialogResult closes a window shown with ShowDialog; the Closing handler below then
    ''' hides it instead of destroying it.
    ''' </summary>
    Private Sub ButtonOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ButtonOK.Click
        OKSelected = True
        Done = True
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Cancel leaves OKSelected unchanged and otherwise ends the dialog the same way as OK.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ButtonCancel.Click
        Done = True
        Me.DialogResult = True
    End Sub
    ''' <summary>
    ''' Cancelling the close and hiding the window keeps this instance alive, so the caller can show
    ''' it again with its cached version, driver and lists.
    ''' </summary>
    Private Sub FormBrowseOPCUA_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Because every close is cancelled here, the window cannot be closed through this path; it
        ' can only be hidden.
        e.Cancel = True
        Me.Visibility = Visibility.Hidden
        Done = True
    End Sub

End Class
