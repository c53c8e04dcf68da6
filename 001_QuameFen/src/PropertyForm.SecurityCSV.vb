' Moves a security configuration between CSV files on disk and the engine service behind m_OPCWCF,
' in both directions, and routes per-property CSV imports of security categories to CSVImportSec.
' Each operation starts from a file dialog. It then picks a wire format from
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and m_OPCWCF.UseProtobuf: a protobuf
' FENREVELPacket, an object array sent through SecureWelreZo, or a single-file format for the
' oldest servers. A non-empty m_RemoteSCADAHostNameSelected sends the request to a remote host
' instead of the local service. Replies are status arrays whose element 0 is "Success" or an error
' and whose element 1 is the message. A transport exception calls SetAsOffline.
Imports System.IO
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
Imports System.Xaml
Imports System.Runtime
Imports FENREVEL_DriverLibrary
Imports BeldaTo
Imports System.ServiceModel
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports System.ServiceModel.Description
Imports bcParser
Imports System.Web.Services.Description
Imports System.Runtime.InteropServices
Imports QRCoder
Imports System.Drawing
Imports System.Windows
Imports ProtoBuf
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "Security File Import"

    ''' <summary>
    ''' Imports one or more CSV files into the server's security configuration, then re-selects the
    ''' current host or node when the server reports success. It requires m_OPCWCF to be set first,
    ''' because every branch below calls into it.
    ''' </summary>
    Private Sub ImportCSVSecurityConfiguration()

        ' Guard before the dialog opens, so the user is never asked for a file that could not be
        ' sent anywhere.
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim theReader As StreamReader

        ' The filter only steers the dialog. The later code still handles a name that does not end
        ' in ".csv".
        Dim tagIO As OpenFileDialog = New OpenFileDialog()
        tagIO.Filter = "Text documents (.csv)|*.csv"
        If (tagIO.ShowDialog() = True) Then
            If tagIO.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' For server versions below 312, the import is flagged as needing a save both before
            ' the send and again after a successful import.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then
                PromptForSaveChanges = True
            End If

            ' TheBaseFileName keeps the full chosen path here. It is trimmed below only in the
            ' multi-file branch.
            Dim TheBaseFileName As String = tagIO.FileName
            ' Versions 280 and up import a set of files: the chosen file plus every sibling named
            ' "<base>_*.csv". Older versions fall to the single-file branch near the end.
            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 280) Then
                Dim allFiles As ArrayList = New ArrayList
                allFiles.Add(TheBaseFileName)
                ' Stripping the extension gives the stem for the sibling search. For example,
                ' "C:\Sec\Users.csv" becomes "C:\Sec\Users".
                If (TheBaseFileName.ToLower.EndsWith(".csv")) Then
                    TheBaseFileName = TheBaseFileName.Substring(0, TheBaseFileName.Length - 4)
                End If
                ' A result below 1 means there is no separator (-1) or only a leading one (0), so
                ' no directory can be split off and the import stops.
                Dim TheIndexOfSeparator As Integer = TheBaseFileName.LastIndexOf(Path.DirectorySeparatorChar)
                If (TheIndexOfSeparator < 1) Then
                    MessageBox.Show("File Name selected was not a full path with directory.", "Invalid File Path", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                ' Continuing the example, the directory is "C:\Sec" and the file stem is "Users".
                Dim TheDirectory As String = TheBaseFileName.Remove(TheIndexOfSeparator)
                Dim TheFileName As String = TheBaseFileName.Substring(TheIndexOfSeparator + 1)
                If (TheFileName = "") Then
                    MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                Dim dirInfo As DirectoryInfo
                dirInfo = New DirectoryInfo(TheDirectory)
                Dim thefiles() As FileInfo
                ' The pattern "Users_*.csv" finds files such as "Users_Alarms.csv". These are
                ' appended after the chosen file, which stays at index 0 of allFiles.
                thefiles = dirInfo.GetFiles(TheFileName & "_*.csv")

                Dim file As FileInfo
                For Each file In thefiles
                    allFiles.Add(file.FullName)
                Next

                ' These two lists are kept parallel. Index i of theTheCSVReadReturns is a file
                ' path, and index i of theTheCSVReadArrayStrings is that file's non-empty lines as
                ' a String(). Both are filled only after a file is read completely, so a file that
                ' fails to open is dropped from both lists together.
                Dim theTheCSVReadReturns As ArrayList = New ArrayList
                Dim theTheCSVReadArrayStrings As ArrayList = New ArrayList
                ' OK now we have a list of files
                For Each theRawFName In allFiles
                    Dim TheFName As String = theRawFName
                    Dim canReadFile As Boolean = False
                    ' Each file is read whole, skipping blank lines. A file that cannot be read is
                    ' reported and skipped, and the loop moves on to the remaining files.
                    Try
                        theReader = New StreamReader(TheFName)

                        Dim theLine As String
                        ' The seed value only lets the While loop start. It is replaced by the
                        ' first ReadLine before anything is added.
                        theLine = "temp"
                        canReadFile = True
                        Dim TheArrayList As New ArrayList
                        While Not theLine Is Nothing
                            theLine = theReader.ReadLine()
                            If Not theLine Is Nothing Then
                                If theLine.Length > 0 Then
                                    TheArrayList.Add(theLine)
                                End If
                            End If
                        End While
                        theReader.Close()
                        ' The lines are added before the path, and both Adds come after Close, so
                        ' the pair is recorded only for a fully read file.
                        theTheCSVReadArrayStrings.Add(TheArrayList.ToArray(GetType(String)))
                        theTheCSVReadReturns.Add(TheFName)
                    Catch ex As Exception
                        ' The lock warning is shown only when the open itself failed, because
                        ' canReadFile becomes True right after the StreamReader is created.
                        ' Failures during reading are silent.
                        If canReadFile Then
                        Else
                            MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbNewLine & "Exception: " & ex.Message, "Cannot open CSV file " & TheFName, MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                        ' This inner Try absorbs a second exception from Close, including when
                        ' theReader was never assigned.
                        Try
                            theReader.Close()
                        Catch
                        End Try
                    End Try
                Next
                ' The request is sent if at least one file was read. With none, the method ends
                ' without a message.
                If theTheCSVReadReturns.Count >= 1 Then  '3 versus 2v space separator, 4 versus 2 with sub arrays
                    ' theUAP holds the application-level credentials that go inside the request.
                    ' NetUAP holds the network credentials that SecureFENREVELProtobuf uses for
                    ' the transport itself.
                    Dim theUAP As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Dim NetUAP As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

                    Dim ReturnStrings() As String = Nothing
                    Try
                        ' The protobuf path needs both a server version of 300 or higher and a
                        ' connection with UseProtobuf set. Anything else uses the object-array
                        ' path in the Else branch.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            Dim TheCSVImportWithSubArrays As CSV_Import_With_SubArrays = New CSV_Import_With_SubArrays
                            TheCSVImportWithSubArrays.Version = 2
                            Dim CancelBecauseOfLDC As Boolean = False
                            ' Below version 311 the credentials travel inside the payload. From
                            ' 311 they are folded into the ConfigPack wrapping instead, which is
                            ' applied only for local requests.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                TheCSVImportWithSubArrays.UserName = theUAP.User
                                TheCSVImportWithSubArrays.EncryptedPassword = theUAP.PasswordEncrypted
                            Else
                                ' At 311 and up, a remote host cannot be served. The error reply
                                ' is built locally in the server's own [status, message] shape, so
                                ' the reporting code below treats it like any other failure.
                                If (m_RemoteSCADAHostNameSelected <> "") Then
                                    ReDim ReturnStrings(1)
                                    ReturnStrings(0) = "Error"
                                    ReturnStrings(1) = "Remote security configuration is not supported over Live Data Cloud"
                                    CancelBecauseOfLDC = True
                                End If
                            End If
                            If Not (CancelBecauseOfLDC) Then
                                ' The file paths and the line arrays are copied into parallel
                                ' arrays. SubStrings(i) wraps the lines of CSVStrings(i).
                                TheCSVImportWithSubArrays.CSVStrings = theTheCSVReadReturns.ToArray(GetType(String))
                                ' The upper bound is Count - 1, so the array holds exactly Count
                                ' elements. For example, 3 files give indices 0 to 2.
                                Dim SubArray1 As Array_of_Strings() = New Array_of_Strings(theTheCSVReadArrayStrings.Count - 1) {}
                                For CurrentIndex As Integer = 0 To theTheCSVReadArrayStrings.Count - 1
                                    Dim SubItem As New Array_of_Strings
                                    SubItem.StringValues = theTheCSVReadArrayStrings(CurrentIndex)
                                    SubArray1(CurrentIndex) = SubItem
                                Next
                                TheCSVImportWithSubArrays.SubStrings = SubArray1

                                Dim the1Stream As MemoryStream = New MemoryStream
                                ' The import message is serialized first. Its bytes then become
                                ' the DataAsBytes payload of the outer FENREVELPacket, which is
                                ' serialized in turn.
                                Serializer.Serialize(the1Stream, TheCSVImportWithSubArrays)
                                Dim TheBufferToSend() As Byte = the1Stream.ToArray
                                Dim the1NewStream As MemoryStream = New MemoryStream
                                Dim theSecFENREVELPack As New FENREVELPacket
                                ' A remote host switches the packet to the V2 remote-host version
                                ' and carries the host name in LDCHost.
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    theSecFENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    theSecFENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                                    theSecFENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    theSecFENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Only local requests on version 311 or later use command 1115
                                ' with a packed payload. All other cases send command 115 with the
                                ' plain serialized message.
                                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "") Then
                                    theSecFENREVELPack.CommandNumber = 1115
                                    ' ConfigPack takes a value computed from the user and
                                    ' encrypted password, plus the service's BaseInstanceID. The
                                    ' export path's ConfigUnPack uses the same pair of values in
                                    ' reverse.
                                    TheBufferToSend = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(theUAP.User, theUAP.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), TheBufferToSend)
                                Else
                                    theSecFENREVELPack.CommandNumber = 115
                                End If
                                ' TheBufferToSend may have been replaced by its packed form just
                                ' above, so it is assigned only after that choice.
                                theSecFENREVELPack.DataAsBytes = TheBufferToSend
                                Serializer.Serialize(the1NewStream, theSecFENREVELPack)
                                ' The last argument tells the service whether to forward the
                                ' request to the remote host.
                                Dim TheBufferFromServer() As Byte = m_OPCWCF.SecureFENREVELProtobuf(the1NewStream.ToArray, NetUAP.User, NetUAP.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                ' The reply is a protobuf String() laid out as [status, message].
                                ReturnStrings = Serializer.Deserialize(Of String())(New MemoryStream(TheBufferFromServer))
                            End If
                        Else
                            ' Argument 2 marks the multi-file layout: user, encrypted password,
                            ' file paths, then per-file line arrays. The single-file branch below
                            ' sends 1 with a single array of lines.
                            Dim TheParams As Object() = {2, theUAP.User, theUAP.PasswordEncrypted, theTheCSVReadReturns.ToArray(GetType(String)), theTheCSVReadArrayStrings.ToArray(GetType(Object))}
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' A remote call wraps the method name and arguments as {2, 1,
                                ' host, "", name, args}. A local call uses {1, name, args}. The
                                ' same envelope shapes are used throughout this file.
                                ReturnStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "SecureCSVImportSecurities", TheParams})))
                            Else
                                ReturnStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "SecureCSVImportSecurities", TheParams})))
                            End If
                        End If
                    Catch ex As Exception
                        ' Any transport or deserialization failure marks the connection offline.
                        ' ReturnStrings then stays Nothing and produces the generic error below.
                        SetAsOffline()
                    End Try

                    ' ReturnStrings is Nothing either after an exception or if the server returned
                    ' nothing.
                    If ReturnStrings Is Nothing Then
                        MessageBox.Show("Error Importing Security Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                    ' Only the exact string "Success" counts as success. Any other status shows
                    ' element 1 as the error text.
                    If ReturnStrings(0) = "Success" Then
                        MessageBox.Show(ReturnStrings(1), "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)

                        ' Re-selecting the current host or node after a successful import follows
                        ' the same rule in both branches of this method.
                        If LDCIsSelected Then
                            SelectRemoteSCADAHost()
                        Else
                            SelectNetworkNode(False, False, "", "")
                        End If
                        ' This repeats the save prompt set before the send, so a successful import
                        ' on a version below 312 always leaves it set.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then
                            PromptForSaveChanges = True
                        End If
                    Else
                        MessageBox.Show(ReturnStrings(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
            Else
                ' old system
                Dim theSecurityFileLineCount As Integer = 0
                Dim theSecurityStrings() As String
                Dim canReadFile As Boolean = False
                Try
                    theReader = New StreamReader(TheBaseFileName)
                    Dim theLine As String
                    ' The first ReadLine is stored before the loop. On an empty file, index 0
                    ' holds Nothing and the count stays 0.
                    theLine = theReader.ReadLine
                    ReDim Preserve theSecurityStrings(theSecurityFileLineCount)
                    theSecurityStrings(theSecurityFileLineCount) = theLine
                    canReadFile = True
                    ' theSecurityFileLineCount is the highest index used, not the number of lines.
                    ' For example, a header plus two data lines gives 2.
                    While Not theLine Is Nothing
                        theLine = theReader.ReadLine()

                        If Not theLine Is Nothing Then
                            If theLine.Length > 0 Then
                                theSecurityFileLineCount += 1
                                ReDim Preserve theSecurityStrings(theSecurityFileLineCount)
                                theSecurityStrings(theSecurityFileLineCount) = theLine
                            End If
                        End If
                    End While
                    theReader.Close()
                Catch ex As Exception
                    If canReadFile Then
                    Else
                        MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbNewLine & "Exception: " & ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                    Try
                        theReader.Close()
                    Catch
                    End Try
                End Try
                If theSecurityFileLineCount >= 1 Then  '3 versus 2v space separator, 4 versus 2 with sub arrays
                    Dim ReturnStrings() As Object = Nothing
                    ' Below version 128 no request is sent. ReturnStrings stays Nothing, so the
                    ' user sees the generic import error.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Dim theUAP As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Try
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' Argument 1 selects the single-array layout, with all lines
                                ' including the header in one String().
                                ReturnStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "SecureCSVImportSecurities", New Object() {1, theUAP.User, theUAP.PasswordEncrypted, theSecurityStrings}})))
                            Else
                                ReturnStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "SecureCSVImportSecurities", New Object() {1, theUAP.User, theUAP.PasswordEncrypted, theSecurityStrings}})))
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                        End Try
                    End If
                    ' The replies in this branch are Object(), so each element is converted with
                    ' ToString before it is compared or shown.
                    If ReturnStrings Is Nothing Then
                        MessageBox.Show("Error Importing Security Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                    ' The success handling matches the multi-file branch, including the
                    ' re-selection and the save prompt below version 312.
                    If ReturnStrings(0).ToString = "Success" Then
                        MessageBox.Show(ReturnStrings(1).ToString, "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                        If LDCIsSelected Then
                            SelectRemoteSCADAHost()
                        Else
                            SelectNetworkNode(False, False, "", "")
                        End If
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 312 Then
                            PromptForSaveChanges = True
                        End If
                    Else
                        MessageBox.Show(ReturnStrings(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the server's security configuration to CSV. Depending on the server version, the
    ''' output is one file at the chosen path or one file per name the server returns, all in the
    ''' chosen directory. Failures are split by phase: a problem while talking to the server sets
    ''' the connection offline, while a problem while writing reports that the file could not be
    ''' written.
    ''' </summary>
    Private Sub ExportCSVSecurityConfiguration()

        Dim tagIO As SaveFileDialog = New SaveFileDialog()
        tagIO.Filter = "Text documents (.csv)|*.csv"
        tagIO.FileName = ""

        If (tagIO.ShowDialog() = True) Then
            If tagIO.FileName = "" Then
                MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Try
                Dim theGroupNameHeader As String = ""
                Dim TheBaseFileName As String = tagIO.FileName
                ' Only versions 128 to 279 fetch a separate header line. It is written only by the
                ' single-file write further down; newer versions receive complete file contents
                ' from the server.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 And m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 280 Then
                    Try
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ' The header is element 0 of the reply array, converted with CStr.
                            theGroupNameHeader = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "CSVSecurityHeaderString", New Object() {1}})))(0))
                        Else
                            theGroupNameHeader = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "CSVSecurityHeaderString", New Object() {1}})))(0))
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                End If

                ' These are the network credentials used for the protobuf transport. theUAP below
                ' carries the application credentials.
                Dim theNetUAP As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim theUAP As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Dim WritingExportFile As Boolean = False
                    Try
                        ' This uses the same protobuf selection rule as the import: version 300 or
                        ' higher and UseProtobuf set.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            Dim TheCSVImportWithSubArrays As Ver_User_Pass_String = New Ver_User_Pass_String
                            ' The request is a Ver_User_Pass_String at version 1. The variable
                            ' name follows the import code, but the type here differs.
                            TheCSVImportWithSubArrays.Version = 1
                            ' The protobuf export runs only without a remote host. With a remote
                            ' host, the Else branch shows the Live Data Cloud error and sends
                            ' nothing.
                            If (m_RemoteSCADAHostNameSelected = "") Then
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    TheCSVImportWithSubArrays.UserName = theUAP.User
                                    TheCSVImportWithSubArrays.EncryptedPassword = theUAP.PasswordEncrypted
                                End If
                                ' The chosen path goes to the server in StringValue.
                                TheCSVImportWithSubArrays.StringValue = TheBaseFileName
                                Dim the1Stream As MemoryStream = New MemoryStream
                                Serializer.Serialize(the1Stream, TheCSVImportWithSubArrays)
                                Dim TheBufferToSend() As Byte = the1Stream.ToArray
                                Dim the1NewStream As MemoryStream = New MemoryStream
                                Dim theSecFENREVELPack As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    theSecFENREVELPack.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    theSecFENREVELPack.LDCMode = LDC_Handling_Modes.Remote_Request
                                    theSecFENREVELPack.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    theSecFENREVELPack.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command 113 requests the export, and its reply is a
                                ' CSV_DB_With_Fields_Export.
                                theSecFENREVELPack.CommandNumber = 113
                                theSecFENREVELPack.DataAsBytes = TheBufferToSend
                                Serializer.Serialize(the1NewStream, theSecFENREVELPack)
                                Dim TheBufferFromServer() As Byte = m_OPCWCF.SecureFENREVELProtobuf(the1NewStream.ToArray, theNetUAP.User, theNetUAP.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                Dim HadError As Boolean = False
                                ' From version 311 the reply arrives packed and must be unpacked
                                ' with the same credential value and instance ID that ConfigPack
                                ' uses on import. An unpack failure shows "Network Error" and
                                ' skips the writing step.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                    Dim TheABString As String = ""
                                    If (m_RemoteSCADAHostNameSelected = "") Then
                                        TheABString = m_OPCWCF.BaseInstanceID()
                                    Else
                                        TheABString = ABFunctions.ComputeABAsString(theUAP.User, theUAP.PasswordEncrypted)
                                    End If
                                    Try
                                        ' Any exception from ConfigUnPack is caught here, so it
                                        ' never reaches the offline handler.
                                        TheBufferFromServer = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUAP.User, theUAP.PasswordEncrypted), TheABString, TheBufferFromServer)
                                    Catch ex As Exception
                                        MessageBox.Show("Network Error", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                        HadError = True
                                    End Try
                                End If
                                If Not HadError Then
                                    ' CSVDBFields may be Nothing even when Success is true. In
                                    ' that case no file is written and no message is shown.
                                    Dim TheCSVDBAndFieldsForExport As CSV_DB_With_Fields_Export = Serializer.Deserialize(Of CSV_DB_With_Fields_Export)(New MemoryStream(TheBufferFromServer))
                                    If TheCSVDBAndFieldsForExport.Success Then
                                        If TheCSVDBAndFieldsForExport.CSVDBFields IsNot Nothing Then
                                            ' From here on, an exception is treated as a
                                            ' file-writing error, not a connection error.
                                            WritingExportFile = True
                                            For I As Integer = 0 To TheCSVDBAndFieldsForExport.CSVDBFields.Length - 1
                                                ' Each field entry becomes its own file, named by
                                                ' DBName and placed in the directory of the chosen
                                                ' path.
                                                Dim the1sw = New IO.StreamWriter(ExportFilePath(TheBaseFileName, TheCSVDBAndFieldsForExport.CSVDBFields(I).DBName))
                                                For Each TheString As String In TheCSVDBAndFieldsForExport.CSVDBFields(I).CSVStrings
                                                    the1sw.WriteLine(TheString)
                                                Next
                                                the1sw.Close()
                                            Next
                                        End If
                                    Else
                                        MessageBox.Show(TheCSVDBAndFieldsForExport.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    End If
                                End If
                            Else
                                ' Remote hosts are refused on the protobuf export path for every
                                ' version of 300 or higher, not just 311 and up as on import.
                                MessageBox.Show("Remote security configuration is not supported over Live Data Cloud", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            End If
                        Else

                            Dim ReturnStrings() As Object = Nothing
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                ' The parameters are version 1 with credentials. From version 280
                                ' the chosen path is appended as a fourth element.
                                Dim ParamString As Object() = {1, theUAP.User, theUAP.PasswordEncrypted}
                                ' The same parameter rule appears in both the remote and the local
                                ' branch. Only the envelope differs.
                                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 280) Then
                                    ParamString = {1, theUAP.User, theUAP.PasswordEncrypted, TheBaseFileName}
                                End If
                                ReturnStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVSecurityStrings", ParamString})))
                            Else
                                Dim ParamString As Object() = {1, theUAP.User, theUAP.PasswordEncrypted}
                                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 280) Then
                                    ParamString = {1, theUAP.User, theUAP.PasswordEncrypted, TheBaseFileName}
                                End If
                                ReturnStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "SecureGetCSVSecurityStrings", ParamString})))
                            End If

                            If ReturnStrings Is Nothing Then
                                MessageBox.Show("Error obtaining Security Groups for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Else
                                If ReturnStrings(0).ToString = "Success" Then
                                    If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 280) Then
                                        ' From version 280 the reply is [status, String() of file
                                        ' names, Object() whose element i is the String() of lines
                                        ' for file i]. The two arrays are read by the same index.
                                        Dim TheFileNames As String() = DirectCast(ReturnStrings(1), String())
                                        Dim TheSecurityStrings As Object() = DirectCast(ReturnStrings(2), Object())
                                        WritingExportFile = True
                                        For I As Integer = 0 To TheFileNames.GetLength(0) - 1
                                            Dim the1Sw = New IO.StreamWriter(ExportFilePath(TheBaseFileName, TheFileNames(I)))
                                            For Each TheString As String In DirectCast(TheSecurityStrings(I), String())
                                                the1Sw.WriteLine(TheString)
                                            Next
                                            the1Sw.Close()
                                        Next
                                    Else
                                        ' For versions below 280, the reply is [status, line,
                                        ' line, ...]. The fetched header is written first,
                                        ' followed by elements 1 onward into the chosen file
                                        ' itself.
                                        WritingExportFile = True
                                        Dim sw = New IO.StreamWriter(TheBaseFileName)
                                        sw.WriteLine(theGroupNameHeader)
                                        ' The loop starts at 1 to skip the status element. For
                                        ' example, a reply of length 4 writes three lines after
                                        ' the header.
                                        For I As Integer = 1 To ReturnStrings.GetLength(0) - 1
                                            sw.WriteLine(ReturnStrings(I).ToString)
                                        Next
                                        sw.Close()
                                    End If
                                Else
                                    MessageBox.Show(ReturnStrings(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                End If
                            End If
                        End If
                    Catch ex As Exception When WritingExportFile
                        ' The filter sends exceptions thrown after WritingExportFile is set to
                        ' this handler. Earlier exceptions, from building the request or talking
                        ' to the server, fall through to SetAsOffline.
                        MessageBox.Show("Cannot write export file." & vbNewLine & "Exception: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As Exception
                        ' Exceptions outside this inner Try, such as one while fetching network
                        ' credentials, reach the outer Catch and are discarded without a message.
                        SetAsOffline()
                    End Try
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds an output path in the directory of baseFileName. Path.GetFileName keeps only the last
    ''' segment of fileName. For example, base "C:\Out\sec.csv" with name "sub\Users.csv" gives
    ''' "C:\Out\Users.csv".
    ''' </summary>
    Private Shared Function ExportFilePath(ByVal baseFileName As String, ByVal fileName As String) As String
        Dim exportDirectory As String = Path.GetDirectoryName(Path.GetFullPath(baseFileName))
        ' GetFullPath on the base path resolves a relative path first, so GetDirectoryName has a
        ' directory to return.
        Return Path.Combine(exportDirectory, Path.GetFileName(fileName))
    End Function

#End Region

#Region "Security Categories"

    ''' <summary>
    ''' Event handler that asks for a CSV file and passes it to CSVImportSec. It uses the sender
    ''' property's input type to choose the category and passes the property's name along.
    ''' </summary>
    Private Sub CSVImportSecTags(ByVal Sender As Object, ByVal e As RoutedEventArgs)
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", OEM_Engine_Service & " Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Sender is assigned directly to FENREVELProp, so the handler depends on being attached to
        ' FENREVELProp elements.
        Dim i As FENREVELProp = Sender

        Dim tagIO As OpenFileDialog = New OpenFileDialog()
        tagIO.Filter = "Text documents (.csv)|*.csv"
        If (tagIO.ShowDialog() = True) Then
            If tagIO.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            Dim TheBaseFileName As String = tagIO.FileName

            ' Group inputs map to AlarmGroups and trend history list inputs map to TrendHistory.
            ' Every other input type is treated as Tags.
            Select Case i.Prop.PropInputType
                Case ClassProperty.ePropInputType.groups
                    CSVImportSec(TheBaseFileName, SecTagsType.AlarmGroups, i.Prop.PropName)

                Case ClassProperty.ePropInputType.TrendHistoryListFile
                    CSVImportSec(TheBaseFileName, SecTagsType.TrendHistory, i.Prop.PropName)

                Case Else
                    CSVImportSec(TheBaseFileName, SecTagsType.Tags, i.Prop.PropName)

            End Select
        End If
    End Sub

#End Region

End Class
