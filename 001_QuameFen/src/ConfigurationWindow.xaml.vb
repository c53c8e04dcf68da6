' Three handlers move configuration between the user and the engine service held in m_OPCWCF. One
' sends the lines of a chosen CSV file to be imported as driver interfaces. One fetches a header
' row and driver interface rows and writes them to a CSV file. One asks the service to load a
' chosen .DataLog file. Each handler requires m_OPCWCF to be set and picks its request form from
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and UseProtobuf, sending to the host in
' m_RemoteSCADAHostNameSelected when that is non-empty; an exception in a service call calls
' SetAsOffline and leaves the reply Nothing, which the handler then reports as an error.
Imports System.IO
Imports System.Windows
Imports Microsoft.Win32
Imports BeldaTo
Imports FENREVEL_DriverLibrary
Imports ProtoBuf
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control



    ''' <summary>
    ''' Reads the chosen CSV file into thelines, keeping the first line and every later non-empty
    ''' line, and sends the whole array to the service in one request. The reply's element 1 is
    ''' shown as the status. Afterwards the current node or remote host is selected again so the
    ''' displayed configuration reflects the import, and the form is marked as having unsaved
    ''' changes.
    ''' </summary>
    Private Sub ImportCSVDriverConfiguration()
        ' Every request below goes through m_OPCWCF, so nothing is read or sent until an engine
        ' service connection exists.
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If


        Dim theStreamReader As StreamReader
        Dim thefileNameAndPath As String
        Dim theLine As String
        Dim thelines() As String
        Dim theLoopCount As Integer
        Dim BrowseForConfigFileDialog As OpenFileDialog
        BrowseForConfigFileDialog = New OpenFileDialog
        BrowseForConfigFileDialog.FileName = ""
        BrowseForConfigFileDialog.Filter = "CSV Files | *.csv"

        Dim theImportCSVFileWasFound As Boolean

        ' ShowDialog returns a nullable Boolean; cancelling gives False, so the method ends with
        ' no message.
        If BrowseForConfigFileDialog.ShowDialog() Then
            If BrowseForConfigFileDialog.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                thefileNameAndPath = BrowseForConfigFileDialog.FileName
            End If

            ' theLoopCount is the index of the last stored line, so it counts the stored lines
            ' after the first one.
            theLoopCount = 0
            theImportCSVFileWasFound = False

            Try
                theStreamReader = New StreamReader(thefileNameAndPath)
                theLine = theStreamReader.ReadLine

                ' The first line is stored at index 0 without a length check, so a blank first
                ' line is kept and an empty file leaves Nothing there with theLoopCount at 0.
                ReDim Preserve thelines(theLoopCount)
                thelines(theLoopCount) = theLine

                ' Set only after the open and the first read succeed, so the Catch below can tell
                ' a failure to open the file from a failure later in the read.
                theImportCSVFileWasFound = True

                While (theLine IsNot Nothing)
                    theLine = theStreamReader.ReadLine
                    If (theLine IsNot Nothing) Then
                        ' Blank lines after the first are dropped, so they never reach the service
                        ' and do not advance theLoopCount.
                        If theLine.Length > 0 Then
                            theLoopCount = theLoopCount + 1
                            ReDim Preserve thelines(theLoopCount)
                            thelines(theLoopCount) = theLine
                        End If
                    End If
                End While
                theStreamReader.Close()
            Catch ex As Exception
                ' The explanatory message appears only when the file could not be opened; a
                ' failure after the first line shows nothing here, and whatever lines were already
                ' stored are still sent below.
                If Not theImportCSVFileWasFound Then
                    MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbCrLf &
                                "Exception: " & ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                Try
                    theStreamReader.Close()
                Catch ex2 As Exception

                End Try

            End Try
            ' Sending needs at least one stored line after the first. Example: a header plus three
            ' non-blank rows gives theLoopCount 3 and a four-element thelines; a file holding only
            ' a header gives 0, and the method ends without any message.
            If theLoopCount >= 1 Then
                ' Stays "Failure" when the service version is below 60, since no request is sent
                ' in that case, and it is still shown in the status box below.
                Dim theStatus As String = "Failure"
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60) Then

                    ' Two credential sets are used: theUserAndPassword goes inside the command
                    ' payload, while theNetworkUserAndPassword is passed to SecureFENREVELProtobuf
                    ' for the transport call itself.
                    Dim theUserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Dim theNetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                    Dim theReturnVal() As String = Nothing
                    Try
                        ' The protobuf path needs version 300 and UseProtobuf on the connection.
                        ' Otherwise the named method is called through SecureWelreZo with the
                        ' credentials passed in the clear, and with the host form of ToByte when a
                        ' remote host is named.
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                            Dim theV As Ver_User_Pass_Strings
                            theV = New Ver_User_Pass_Strings
                            theV.Version = 1
                            ' Below 311 the user name and encrypted password go into the payload
                            ' as they are. From 311 with a remote host the user name is blank and
                            ' the password field carries the ComputeABAsString result. From 311
                            ' without a remote host both fields stay unset, and the credentials
                            ' are instead applied to the packed data further down.
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                                theV.UserName = theUserAndPassword.User
                                theV.EncryptedPassword = theUserAndPassword.PasswordEncrypted
                            Else
                                If Not (m_RemoteSCADAHostNameSelected = "") Then
                                    theV.UserName = ""
                                    theV.EncryptedPassword = ComputeABAsString(theUserAndPassword.User,
                                                                theUserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            ' The header line at index 0 is sent along with the data lines, so the
                            ' service receives the file exactly as it was kept.
                            theV.StringValues = thelines
                            Dim theMemoryStream As MemoryStream
                            theMemoryStream = New MemoryStream
                            ' The payload is serialized on its own first; its bytes become
                            ' DataAsBytes of the outer packet, which is then serialized into a
                            ' fresh MemoryStream.
                            Serializer.Serialize(Of Ver_User_Pass_Strings)(theMemoryStream, theV)
                            Dim theData() As Byte = theMemoryStream.ToArray

                            theMemoryStream = New MemoryStream
                            Dim theOPCPacket As New FENREVELPacket
                            ' A named remote host turns the packet into Version 2 with LDCMode 1
                            ' and LDCHost set. With no remote host it stays Version 1. The last
                            ' argument to SecureFENREVELProtobuf is True under the same condition.
                            If Not (m_RemoteSCADAHostNameSelected = "") Then
                                theOPCPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                theOPCPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                theOPCPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                theOPCPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Only from version 311 with no remote host is command 1179 used, and
                            ' its payload is first passed through ConfigPack with the
                            ' ComputeABAsString value and the connection's BaseInstanceID. Every
                            ' other protobuf case sends the unpacked payload as command 179.
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                theOPCPacket.CommandNumber = 1179
                                theData = ConfigPack(ComputeABAsString(theUserAndPassword.User, theUserAndPassword.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), theData)
                            Else
                                theOPCPacket.CommandNumber = 179
                            End If
                            theOPCPacket.DataAsBytes = theData
                            Serializer.Serialize(Of FENREVELPacket)(theMemoryStream, theOPCPacket)
                            Dim thebyte() As Byte
                            thebyte = theMemoryStream.ToArray
                            Dim RetVal As Byte() = m_OPCWCF.SecureFENREVELProtobuf(thebyte, theNetworkUserAndPassword.User, theNetworkUserAndPassword.PasswordEncrypted, Not (m_RemoteSCADAHostNameSelected = ""))
                            ' The reply bytes are read back as a protobuf string array; element 1
                            ' supplies the status text shown below.
                            theReturnVal = Serializer.Deserialize(Of String())(New System.IO.MemoryStream(RetVal))
                        Else
                            If Not (m_RemoteSCADAHostNameSelected = "") Then
                                theReturnVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "SecureCSVImportDriverInterfaces",
                                    New Object() {1, theUserAndPassword.User, theUserAndPassword.PasswordEncrypted, thelines})))
                            Else
                                theReturnVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(1, "SecureCSVImportDriverInterfaces",
                                New Object() {1, theUserAndPassword.User, theUserAndPassword.PasswordEncrypted, thelines})))
                            End If
                        End If
                    Catch ex As Exception
                        ' The failure is not reported here; theReturnVal stays Nothing and the
                        ' generic import error text is shown below.
                        SetAsOffline()
                    End Try
                    If theReturnVal Is Nothing Then
                        theStatus = "Error Importing Driver Interfaces"
                    Else
                        ' Element 1 is shown whatever element 0 says, so a failure reported by the
                        ' service appears in the same informational box as a success.
                        theStatus = theReturnVal(1)
                    End If
                    ' The selection is reloaded even when the import failed or threw, so the form
                    ' always reflects what the service now holds.
                    If LDCIsSelected Then
                        SelectRemoteSCADAHost()
                    Else
                        SelectNetworkNode(False, False, "", "")
                    End If
                    ' Set after any attempted import, so leaving or loading later asks whether to
                    ' save.
                    PromptForSaveChanges = True
                End If
                MessageBox.Show(theStatus, "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the export file in two steps: an optional header row fetched from the service, then
    ''' the driver interface rows. The file is created between those steps, so a failure while
    ''' fetching the rows leaves a file that holds at most the header.
    ''' </summary>
    Private Sub ExportCSVDriverConfiguration()

        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim thestreamWriter As StreamWriter
        Dim thefileNameAndPath As String
        Dim BrowseForConfigFileDialog As SaveFileDialog
        BrowseForConfigFileDialog = New SaveFileDialog
        ' The second Filter assignment below replaces this one, so the dialog shows only the "CSV
        ' Files" filter.
        BrowseForConfigFileDialog.Filter = "Text documents (.csv)|*.csv"
        BrowseForConfigFileDialog.FileName = ""
        BrowseForConfigFileDialog.Filter = "CSV Files | *.csv"


        If BrowseForConfigFileDialog.ShowDialog() Then
            If BrowseForConfigFileDialog.FileName = "" Then
                MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                Try
                    Dim theHeaderRow As String
                    theHeaderRow = ""
                    thefileNameAndPath = BrowseForConfigFileDialog.FileName
                    Dim theNetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                    ' The header row is requested only from version 128; below that theHeaderRow
                    ' stays "" and the file starts directly with data rows.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Try
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                                Dim theMemoryStream As MemoryStream
                                theMemoryStream = New MemoryStream
                                Dim theOPCPacket As New FENREVELPacket
                                If Not (m_RemoteSCADAHostNameSelected = "") Then
                                    theOPCPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    theOPCPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                    theOPCPacket.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    theOPCPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command 185 needs no payload, so the packet carries only its
                                ' version, routing fields and command number.
                                theOPCPacket.CommandNumber = 185
                                Serializer.Serialize(Of FENREVELPacket)(theMemoryStream, theOPCPacket)
                                Dim thebyte() As Byte
                                thebyte = theMemoryStream.ToArray
                                Dim RetVal As Byte() = m_OPCWCF.SecureFENREVELProtobuf(thebyte, theNetworkUserAndPassword.User, theNetworkUserAndPassword.PasswordEncrypted, Not (m_RemoteSCADAHostNameSelected = ""))
                                theHeaderRow = Serializer.Deserialize(Of String)(New System.IO.MemoryStream(RetVal))
                            Else
                                If Not (m_RemoteSCADAHostNameSelected = "") Then
                                    ' The non-protobuf reply is an array; element 0 holds the
                                    ' header string.
                                    theHeaderRow = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "CSVDriverInterfaceHeaderString",
                                            New Object() {1})))(0))
                                Else
                                    theHeaderRow = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(1, "CSVDriverInterfaceHeaderString",
                                New Object() {1})))(0))
                                End If
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                        End Try
                    End If


                    ' StreamWriter creates the file or overwrites an existing one at this point,
                    ' before any data rows are requested.
                    thestreamWriter = New StreamWriter(thefileNameAndPath)
                    ' An empty header, from an old service version, a failed call or an empty
                    ' reply, writes no line at all rather than a blank one.
                    If Not (theHeaderRow = "") Then
                        thestreamWriter.WriteLine(theHeaderRow)
                    End If

                    Dim theResults() As String
                    Dim OPCInterfaceCSVData() As String = Nothing
                    Dim theCSVData As String
                    ' Rows are requested only from version 60; below that theResults stays Nothing
                    ' and the file holds just the header, if there is one.
                    If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60) Then
                        Dim theUserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Try
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                                Dim theV As Ver_User_Pass
                                theV = New Ver_User_Pass
                                theV.Version = 1
                                ' Same credential rules as the import: plain credentials below
                                ' 311, a blank user name and the ComputeABAsString value for a
                                ' remote host from 311, and unset fields for the local service
                                ' from 311.
                                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                                    theV.UserName = theUserAndPassword.User
                                    theV.EncryptedPassword = theUserAndPassword.PasswordEncrypted
                                Else
                                    If Not (m_RemoteSCADAHostNameSelected = "") Then
                                        theV.UserName = ""
                                        theV.EncryptedPassword = ComputeABAsString(theUserAndPassword.User,
                                                                theUserAndPassword.PasswordEncrypted)
                                    End If
                                End If


                                Dim theMemoryStream As MemoryStream
                                theMemoryStream = New MemoryStream
                                Serializer.Serialize(Of Ver_User_Pass)(theMemoryStream, theV)
                                Dim theData() As Byte = theMemoryStream.ToArray
                                theMemoryStream = New MemoryStream
                                Dim theOPCPacket As New FENREVELPacket
                                If Not (m_RemoteSCADAHostNameSelected = "") Then
                                    theOPCPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    theOPCPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                    theOPCPacket.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    theOPCPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command 208 returns the rows; its payload is a Ver_User_Pass,
                                ' with no string values, because the request only reads data.
                                theOPCPacket.CommandNumber = 208
                                theOPCPacket.DataAsBytes = theData
                                Serializer.Serialize(Of FENREVELPacket)(theMemoryStream, theOPCPacket)
                                Dim thebyte() As Byte
                                thebyte = theMemoryStream.ToArray
                                Dim RetVal As Byte() = m_OPCWCF.SecureFENREVELProtobuf(thebyte, theNetworkUserAndPassword.User, theNetworkUserAndPassword.PasswordEncrypted, Not (m_RemoteSCADAHostNameSelected = ""))
                                Dim ErrorInUnpacking As Boolean = False
                                ' From version 311 the reply must be passed through ConfigUnPack
                                ' before it can be deserialized. The key is the ComputeABAsString
                                ' value in both cases, and the instance ID depends on routing: for
                                ' a remote host it is that same ComputeABAsString value, for the
                                ' local service it is BaseInstanceID.
                                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) Then
                                    Dim theInstanceID As String = ""
                                    If (Not (m_RemoteSCADAHostNameSelected = "")) Then
                                        theInstanceID = ComputeABAsString(theUserAndPassword.User, theUserAndPassword.PasswordEncrypted)
                                    Else
                                        theInstanceID = m_OPCWCF.BaseInstanceID
                                    End If
                                    Try
                                        RetVal = ConfigUnPack(ComputeABAsString(theUserAndPassword.User,
                                                                                theUserAndPassword.PasswordEncrypted), theInstanceID, RetVal)
                                    Catch ex As Exception
                                        ' A failed unpack is turned into an error reply shaped
                                        ' like the service's own, so the status check below shows
                                        ' "Invalid security access." through its normal error
                                        ' path.
                                        OPCInterfaceCSVData = {"Error", "Invalid security access."}
                                        ErrorInUnpacking = True
                                    End Try
                                End If

                                If Not ErrorInUnpacking Then OPCInterfaceCSVData = Serializer.Deserialize(Of String())(New System.IO.MemoryStream(RetVal))
                            Else
                                If Not (m_RemoteSCADAHostNameSelected = "") Then
                                    OPCInterfaceCSVData = DirectCast(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVDriverInterfaces",
                                            New Object() {1, theUserAndPassword.User, theUserAndPassword.PasswordEncrypted}))), String())
                                Else
                                    OPCInterfaceCSVData = DirectCast(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(1, "SecureGetCSVDriverInterfaces",
                                New Object() {1, theUserAndPassword.User, theUserAndPassword.PasswordEncrypted}))), String())
                                End If
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                        End Try

                        ' Nothing here means the request threw or was never sent. The writer is
                        ' closed first so the file is released; the file keeps whatever header was
                        ' already written.
                        If OPCInterfaceCSVData Is Nothing Then
                            Try
                                thestreamWriter.Close()
                            Catch ex As Exception

                            End Try
                            MessageBox.Show("Error obtaining Driver Interfaces for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If
                        ' The reply is a status word followed by one CSV row per element. Example:
                        ' {"Success", "a,b", "c,d"} has length 3, so theResults is sized to
                        ' indexes 0 to 1 and receives "a,b" and "c,d". A lone "Success" gives an
                        ' empty array and no rows.
                        If OPCInterfaceCSVData(0) = "Success" Then
                            ReDim theResults(OPCInterfaceCSVData.GetLength(0) - 2)
                            For j = 1 To OPCInterfaceCSVData.GetLength(0) - 1
                                theResults(j - 1) = OPCInterfaceCSVData(j)
                            Next
                        Else
                            Try
                                thestreamWriter.Close()
                            Catch ex As Exception

                            End Try
                            ' Element 1 carries the service's message, or the unpack error set
                            ' above.
                            MessageBox.Show(OPCInterfaceCSVData(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If
                    End If

                    ' Nothing when the version is below 60; otherwise the rows are written in the
                    ' order the service returned them.
                    If Not (theResults Is Nothing) Then
                        For Each theCSVData In theResults
                            thestreamWriter.WriteLine(theCSVData)
                        Next
                    End If
                    thestreamWriter.Close()
                Catch ex As Exception
                    Try
                        thestreamWriter.Close()
                    Catch ex2 As Exception

                    End Try
                    MessageBox.Show("Error obtaining Driver Interfaces for Export" & vbCrLf &
                                "Exception: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Asks the service to load a .DataLog configuration chosen by the user, starting the browse at
    ''' the file the service last used. Unapplied or unsaved edits are discarded only after the user
    ''' agrees. A Success or Warning reply clears the form's change flags, and any reply refreshes
    ''' the database names.
    ''' </summary>
    Private Sub LoadDataLogConfiguration(sender As Object, e As EventArgs)

        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)

            Exit Sub
        End If

        Dim BrowseForDataLogFileDialog As OpenFileDialog
        BrowseForDataLogFileDialog = New OpenFileDialog
        BrowseForDataLogFileDialog.FileName = ""
        BrowseForDataLogFileDialog.Filter = "Data Logging Files | *.DataLog"

        ' Two separate confirmations can appear in turn, one for unapplied and one for unsaved
        ' changes; answering No to either ends the method before anything is sent.
        If m_ApplyChanges Then
            Dim theResult As MessageBoxResult = MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If Not theResult.Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If
        End If
        If PromptForSaveChanges Then
            Dim theResult As MessageBoxResult = MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If Not theResult.Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If
        End If
        ' The change flags are cleared only after the server reports that the file was loaded.
        Dim theLastLoadedData As String = ""
        Dim theReturnValConfigFilePath As String = ""
        Dim theNetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        ' Below version 128 the last-used path is not requested, and theReturnValConfigFilePath
        ' stays "" as the starting point for the browse.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                    Dim theMemoryStream As MemoryStream
                    theMemoryStream = New MemoryStream
                    Dim theOPCPacket As New FENREVELPacket
                    If Not (m_RemoteSCADAHostNameSelected = "") Then
                        theOPCPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        theOPCPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                        theOPCPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        theOPCPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    ' Command 128 carries no payload; the reply is a single protobuf string
                    ' holding the path.
                    theOPCPacket.CommandNumber = 128
                    Serializer.Serialize(Of FENREVELPacket)(theMemoryStream, theOPCPacket)
                    Dim thebyte() As Byte
                    thebyte = theMemoryStream.ToArray
                    Dim RetVal As Byte() = m_OPCWCF.SecureFENREVELProtobuf(thebyte, theNetworkUserAndPassword.User, theNetworkUserAndPassword.PasswordEncrypted, Not (m_RemoteSCADAHostNameSelected = ""))
                    theReturnValConfigFilePath = Serializer.Deserialize(Of String)(New System.IO.MemoryStream(RetVal))
                Else
                    If Not (m_RemoteSCADAHostNameSelected = "") Then
                        theReturnValConfigFilePath = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "GetLastUsedDBConfigurationFilePath",
                                    New Object() {1})))(0))
                    Else

                        theReturnValConfigFilePath = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(1, "GetLastUsedDBConfigurationFilePath",
                                New Object() {1})))(0))
                    End If

                End If
            Catch ex As Exception
                SetAsOffline()
            End Try
        End If
        ' Set only when the user confirms a file in whichever browser is shown; cancelling either
        ' one sends nothing.
        Dim theFileWasSelected As Boolean = False
        ' The service-side browser is used from version 310 on, or from 257 on when the target is
        ' not the local machine: a remote host is named or the node is not "localhost". Otherwise
        ' the local OpenFileDialog is used. This check reads m_LastSelectedWelreZoVersion,
        ' while the commands below read m_LastSelectedWelreZoVersionBaseOrRemoteSCADA.
        If (m_LastSelectedWelreZoVersion >= 310) Or ((m_LastSelectedWelreZoVersion >= 257) And ((Not (m_RemoteSCADAHostNameSelected = "")) Or (Not m_SelectedNetworkNode = "localhost"))) Then
            Dim theFormBrowseForFiles As FormBrowseFile
            Dim FilesWithExtensions(0) As String
            FilesWithExtensions(0) = ".DataLog"
            ' FormBrowseFile is given the connection, node, host, version and last-used path, so
            ' it can list files on the service side and start from that path. Only names ending in
            ' .DataLog are offered.
            theFormBrowseForFiles = New FormBrowseFile(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, theReturnValConfigFilePath, FilesWithExtensions, False, m_IsLinuxOS)
            If m_LastSelectedWelreZoVersion >= 310 Then
                theFormBrowseForFiles.BrowseFilesOnly()
            End If
            ' The form is shown as a WPF Window, and the chosen name is read from its
            ' TextBoxFileName.
            If DirectCast(theFormBrowseForFiles, Window).ShowDialog() Then
                theFileWasSelected = True
                theLastLoadedData = theFormBrowseForFiles.TextBoxFileName.Text
            End If
        Else
            ' The local dialog is preset with the last-used path, so a path that exists on this
            ' machine is offered again.
            BrowseForDataLogFileDialog.FileName = theReturnValConfigFilePath
            If BrowseForDataLogFileDialog.ShowDialog() Then
                theFileWasSelected = True
                theLastLoadedData = BrowseForDataLogFileDialog.FileName
            End If
        End If

        If theFileWasSelected Then
            Dim theReturnVal() As String = Nothing
            ' Below version 128 no load request is sent, theReturnVal stays Nothing, and the user
            ' sees the load error message even after picking a file.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim theUserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf Then
                        Dim theV As Ver_User_Pass_String
                        theV = New Ver_User_Pass_String
                        theV.Version = 1
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                            theV.UserName = theUserAndPassword.User
                            theV.EncryptedPassword = theUserAndPassword.PasswordEncrypted
                        Else
                            If Not (m_RemoteSCADAHostNameSelected = "") Then
                                theV.UserName = ""
                                theV.EncryptedPassword = ComputeABAsString(theUserAndPassword.User,
                                                        theUserAndPassword.PasswordEncrypted)
                            End If
                        End If
                        ' The path goes to the service as text, so it names a file as seen from
                        ' the service side when FormBrowseFile was used.
                        theV.StringValue = theLastLoadedData
                        Dim theMemoryStream As MemoryStream
                        theMemoryStream = New MemoryStream
                        Serializer.Serialize(Of Ver_User_Pass_String)(theMemoryStream, theV)
                        Dim theData() As Byte = theMemoryStream.ToArray

                        theMemoryStream = New MemoryStream
                        Dim theOPCPacket As New FENREVELPacket
                        If Not (m_RemoteSCADAHostNameSelected = "") Then
                            theOPCPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            theOPCPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                            theOPCPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            theOPCPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command 90 is used in every protobuf case. Unlike the CSV requests, this
                        ' payload is not passed through ConfigPack from 311 on, so at 311 or above
                        ' without a remote host it carries no credentials.
                        theOPCPacket.CommandNumber = 90
                        theOPCPacket.DataAsBytes = theData
                        Serializer.Serialize(Of FENREVELPacket)(theMemoryStream, theOPCPacket)
                        Dim thebyte() As Byte
                        thebyte = theMemoryStream.ToArray
                        Dim RetVal As Byte() = m_OPCWCF.SecureFENREVELProtobuf(thebyte, theNetworkUserAndPassword.User, theNetworkUserAndPassword.PasswordEncrypted, Not (m_RemoteSCADAHostNameSelected = ""))
                        theReturnVal = Serializer.Deserialize(Of String())(New System.IO.MemoryStream(RetVal))
                    Else
                        If Not (m_RemoteSCADAHostNameSelected = "") Then
                            theReturnVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "SecureLoadDBConfiguration",
                                New Object() {1, theUserAndPassword.User, theUserAndPassword.PasswordEncrypted, theLastLoadedData})))
                        Else
                            theReturnVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(1, "SecureLoadDBConfiguration",
                                New Object() {1, theUserAndPassword.User, theUserAndPassword.PasswordEncrypted, theLastLoadedData})))
                        End If

                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If

            If theReturnVal Is Nothing Then
                MessageBox.Show("Error Loading Data Log Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                ' "Success" shows no message. "Warning" shows element 1 as a warning, and any
                ' other status shows element 1 as an error.
                If Not theReturnVal(0) = "Success" Then
                    If theReturnVal(0) = "Warning" Then
                        MessageBox.Show(theReturnVal(1), "Warning",
                                MessageBoxButton.OK, MessageBoxImage.Warning)
                    Else
                        MessageBox.Show(theReturnVal(1), "Error",
                                MessageBoxButton.OK, MessageBoxImage.Error)
                    End If

                End If
                ' A warning still counts as a completed load, so the change flags are cleared in
                ' that case too; an error keeps them so the earlier prompts appear again next
                ' time.
                If theReturnVal(0) = "Success" OrElse theReturnVal(0) = "Warning" Then
                    PromptForSaveChanges = False
                    m_NameChanged = False
                    m_ApplyChanges = False
                End If

                ' Called after every reply, including errors, so the list of database names
                ' matches the service's current state.
                SecureGetDBNames()
            End If
        End If
    End Sub

End Class
