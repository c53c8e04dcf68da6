' Imports, CSV import and export, and deletion of Live Data Cloud server entries for the currently
' selected node or remote SCADA host. Each method first requires an open m_OPCWCF connection, then
' picks one of two wire formats from m_LastSelectedWelreZoVersionBaseOrRemoteSCADA. One format is
' a protobuf FENREVELPacket sent through SecureFENREVELProtobuf, used from 300 when UseProtobuf()
' reports it. The other is a nested object array sent through SecureWelreZo. A non-empty
' m_RemoteSCADAHostNameSelected redirects every request to that host, and the shared flags
' PromptForSaveChanges, m_ApplyChanges and m_NameChanged record whether the form holds unsaved
' edits.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.VisualBasic
Imports System.Threading.Thread
Imports System.Security.Cryptography
Imports Xceed.Wpf.Toolkit
Imports QuameFen.ModuleNetworkConnect
Imports QuameFen.ModuleConfigEvent
Imports System.ServiceModel
Imports System.Security.AccessControl
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits Controls.Control


    ''' <summary>
    ''' Reads every non-empty line of a chosen CSV file into ar and sends the whole array to the
    ''' server in one request. It then refreshes the view of the selected node or host and shows the
    ''' status text the server returned. The file is fully read and closed before any network call
    ''' is made.
    ''' </summary>
    Private Sub ImportCSVLiveDataCloudConfiguration()
        ' Every method here stops early without a connection, because all later steps call through
        ' m_OPCWCF.
        If IsNothing(m_OPCWCF) Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        Dim oReader As StreamReader
        Dim line As String

        Dim fd As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog
        fd.FileName = ""
        fd.Filter = "CSV Files | *.csv"
        Dim ar() As String
        Dim arsize As Integer
        Dim fail As Boolean

        ' There are two separate guards, one for unapplied edits (m_ApplyChanges) and one for
        ' unsaved edits (PromptForSaveChanges). Declining either prompt returns before the file
        ' dialog opens.
        If m_ApplyChanges = True Then
            If MessageBox.Show("Load Without Applying Recent Changes", "Changes have not been applied", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If

        If PromptForSaveChanges = True Then
            If MessageBox.Show("Load Without Saving Recent Changes", "Abort Recent Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If
        ' These flags are cleared as soon as the user agrees to discard changes, so they stay
        ' cleared even if the dialog is then cancelled.
        m_NameChanged = False
        m_ApplyChanges = False

        ' ShowDialog returns a nullable Boolean, and comparing it to True treats both False and
        ' Nothing as a cancel.
        If fd.ShowDialog() = True Then
            If fd.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                Dim path As String = fd.FileName
                Dim lineCount As Integer = 0

                fail = False

                Try
                    oReader = New StreamReader(path)
                    line = oReader.ReadLine()

                    ' The first line always goes into index 0, even when it is empty, so the
                    ' header row is always kept. Later lines are appended only when non-empty. For
                    ' example, lines "H", "", "r1", "r2" give ar = {H, r1, r2} and lineCount = 2.
                    ReDim Preserve ar(lineCount)
                    ar(lineCount) = line
                    ' fail becomes True only once the file is open and its first line read. The
                    ' catch therefore shows the file-in-use message only for failures at that
                    ' stage. A later read failure is silent and keeps the lines gathered so far.
                    fail = True

                    ' ReadLine returns Nothing at end of stream, which ends the loop. Blank lines
                    ' inside the file do not end it.
                    While (Not (line Is Nothing))
                        line = oReader.ReadLine()
                        If Not (line Is Nothing) Then
                            If line.Length > 0 Then
                                lineCount = lineCount + 1
                                ReDim Preserve ar(lineCount)
                                ar(lineCount) = line
                            End If
                        End If
                    End While
                    oReader.Close()
                Catch ex As Exception
                    If fail = False Then
                        MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbCrLf & "Exception: " & ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                    Try
                        oReader.Close()
                    Catch exclose As Exception
                    End Try
                End Try
                ' lineCount counts only the lines after index 0. A value below 1 means the file
                ' held nothing but a header, so the method returns without contacting the server
                ' or showing a status.
                arsize = lineCount
                If arsize < 1 Then
                    Exit Sub
                End If
            End If
        Else
            Exit Sub
        End If

        ' Two credential sets are used. The node credentials authenticate the transport call
        ' itself, and the user credentials travel inside the payload for the target server or
        ' remote host.
        Dim nodeUserCreds As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

        Dim userCreds As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

        Dim Status As String = "Failure"

        ' Versions below 60 jump straight to the label, showing the "Failure" status without
        ' sending anything or refreshing the view.
        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 60) Then
            GoTo Exit_ImportCSVLiveDataCloudConfiguration
        End If

        Dim outputList As String()

        Try
            ' The protobuf path needs version 300 or more and a connection that reports protobuf
            ' support. Otherwise the legacy object-array call is made, in a remote-host form or a
            ' direct form.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then

                Dim ups = New Ver_User_Pass_Strings

                ups.Version = 1

                ' Below 311 the plain user name and encrypted password go into the payload. From
                ' 311 only a remote-host request fills the fields, with an empty user name and the
                ' ComputeABAsString result. A direct request leaves them unset, because its
                ' credentials go into ConfigPack below.
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                    ups.UserName = userCreds.User
                    ups.EncryptedPassword = userCreds.PasswordEncrypted
                Else
                    If (m_RemoteSCADAHostNameSelected <> "") Then
                        ups.UserName = ""
                        ups.EncryptedPassword = ABFunctions.ComputeABAsString(userCreds.User, userCreds.PasswordEncrypted)
                    End If
                End If
                ups.StringValues = ar
                Dim ms As MemoryStream = New MemoryStream()
                ProtoBuf.Serializer.Serialize(ms, ups)
                Dim b() As Byte = ms.ToArray()

                Dim ms2 As MemoryStream = New MemoryStream()
                Dim cp As New FENREVELPacket()
                ' A non-empty host name selects a V2 packet marked as a remote request addressed
                ' to that host. An empty one selects V1 for the main plugin.
                If (m_RemoteSCADAHostNameSelected <> "") Then
                    cp.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    cp.LDCMode = LDC_Handling_Modes.Remote_Request
                    cp.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                    cp.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' From 311, a direct request uses command 1175 and wraps the serialized payload
                ' with ConfigPack. The key is derived from the user credentials, together with
                ' BaseInstanceID. Remote-host requests and older versions use command 175 and send
                ' the payload unwrapped.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                    cp.CommandNumber = 1175
                    b = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(userCreds.User, userCreds.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), b)
                Else
                    cp.CommandNumber = 175
                End If
                cp.DataAsBytes = b
                ProtoBuf.Serializer.Serialize(ms2, cp)
                Dim packetBytesToSign() As Byte = ms2.ToArray()

                ' The final argument tells SecureFENREVELProtobuf whether the packet is meant for
                ' a remote host. The reply is deserialized as a string array.
                Dim responseBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(packetBytesToSign, nodeUserCreds.User, nodeUserCreds.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                Dim ms3 As MemoryStream = New MemoryStream(responseBytes)
                outputList = ProtoBuf.Serializer.Deserialize(Of String())(ms3)

            ElseIf (m_RemoteSCADAHostNameSelected <> "") Then
                ' The remote legacy form puts 2, 1, the host name and an empty string ahead of the
                ' method name. The inner array carries 1, the user credentials, the operation name
                ' and the CSV lines.
                outputList = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, userCreds.User, userCreds.PasswordEncrypted, "RemoteSCADAHostServersCSVImport", ar}})))
            Else
                outputList = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, userCreds.User, userCreds.PasswordEncrypted, "RemoteSCADAHostServersCSVImport", ar}})))
            End If

        Catch ex As Exception
            ' On any exception the connection is marked offline and outputList stays Nothing, so
            ' the generic import error becomes the status.
            SetAsOffline()
        End Try

        If IsNothing(outputList) Then
            Status = "Error Importing LiveDataCloud Interfaces"
        Else
            ' Element 1 of the reply is shown as the status. Element 0 is not examined here.
            Status = outputList(1)
        End If
        ' The view of whichever target is currently selected is reloaded so that it reflects the
        ' imported entries.
        If (LDCIsSelected) Then
            SelectRemoteSCADAHost()
        Else
            SelectNetworkNode(False, False, "", "")
        End If

        PromptForSaveChanges = True

' Both the normal path and the low-version jump arrive here, so exactly one status box is shown
' once the file stage has succeeded.
Exit_ImportCSVLiveDataCloudConfiguration:
        MessageBox.Show(Status, "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Writes the header line supplied by the server, then one line per row the server returns, to
    ''' a chosen CSV file. The header needs version 128 or more and the rows need 60 or more. The
    ''' two are fetched in separate requests, and the file is created between them.
    ''' </summary>
    Private Sub ExportCSVLiveDataCloudConfiguration()
        If IsNothing(m_OPCWCF) Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim outFile As StreamWriter
        Dim badVar As Boolean = False
        Dim SaveCSVDialog As New Microsoft.Win32.SaveFileDialog()

        SaveCSVDialog.Filter = "Text documents (.csv)|*.csv"
        SaveCSVDialog.FileName = ""

        Dim line, path As String
        Dim ar() As String
        Dim result As Boolean

        SaveCSVDialog.Filter = "CSV Files | *.csv"

        ' Value unwraps the nullable dialog result.
        result = SaveCSVDialog.ShowDialog().Value
        If result = True Then

            If SaveCSVDialog.FileName = "" Then
                MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Else

                Try

                    line = ""
                    path = SaveCSVDialog.FileName

                    Dim nodeUserCreds As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                    ' Below 128 no header is requested, so line stays empty. The check below then
                    ' stops the method before any file is created.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Dim userCreds As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                        Dim ret As Object()
                        Try

                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then

                                Dim ms As MemoryStream = New MemoryStream()
                                Dim cp As New FENREVELPacket()
                                If (m_RemoteSCADAHostNameSelected <> "") Then
                                    cp.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    cp.LDCMode = LDC_Handling_Modes.Remote_Request
                                    cp.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    cp.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command 181 carries no payload. Its reply deserializes as a
                                ' single string, which is the header line.
                                cp.CommandNumber = 181
                                ProtoBuf.Serializer.Serialize(ms, cp)
                                Dim packetBytesToSign() As Byte = ms.ToArray()

                                Dim responseBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(packetBytesToSign, nodeUserCreds.User, nodeUserCreds.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                                Dim ms2 As MemoryStream = New MemoryStream(responseBytes)
                                Dim lineVal = ProtoBuf.Serializer.Deserialize(Of String)(ms2)

                                line = lineVal
                            Else
                                If (m_RemoteSCADAHostNameSelected <> "") Then
                                    ret = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetWelreZoObject", New Object() {1, userCreds.User, userCreds.PasswordEncrypted, "RemoteSCADAHostServersCSVHeaderString"}})))
                                Else
                                    ret = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetWelreZoObject", New Object() {1, userCreds.User, userCreds.PasswordEncrypted, "RemoteSCADAHostServersCSVHeaderString"}})))
                                End If

                                If IsNothing(ret) Then
                                    MessageBox.Show("Error obtaining Live Data Cloud Servers CSV Header String", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                ElseIf ret(0).ToString = "Success" Then
                                    line = ret(1).ToString
                                Else
                                    MessageBox.Show(ret(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Exit Sub
                                End If

                            End If
                        Catch ex As Exception
                            ' After an exception line is still empty, so the empty-header check
                            ' below reports the error and returns.
                            SetAsOffline()
                        End Try
                    End If

                    ' An empty header stops the method before the StreamWriter is created, so no
                    ' file is written in that case.
                    If line = "" Then
                        MessageBox.Show("Error obtaining Live Data Cloud Servers CSV Header String", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If

                    ' The StreamWriter creates the file, or overwrites an existing one, only after
                    ' a header has been obtained.
                    outFile = New StreamWriter(path)
                    outFile.WriteLine(line)

                    ' Below 60 no rows are requested, and the file ends up holding only the
                    ' header.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60 Then

                        Dim userCreds As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                        Try

                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then

                                Dim up = New Ver_User_Pass

                                up.Version = 1

                                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                                    up.UserName = userCreds.User
                                    up.EncryptedPassword = userCreds.PasswordEncrypted
                                Else
                                    If (m_RemoteSCADAHostNameSelected <> "") Then
                                        up.UserName = ""
                                        up.EncryptedPassword = ABFunctions.ComputeABAsString(userCreds.User, userCreds.PasswordEncrypted)
                                    End If
                                End If

                                Dim ms As MemoryStream = New MemoryStream()
                                ProtoBuf.Serializer.Serialize(ms, up)
                                Dim b() As Byte = ms.ToArray()

                                Dim ms2 As MemoryStream = New MemoryStream()
                                Dim cp As New FENREVELPacket()
                                If (m_RemoteSCADAHostNameSelected <> "") Then
                                    cp.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    cp.LDCMode = LDC_Handling_Modes.Remote_Request
                                    cp.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    cp.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' Command 189 carries only the credential payload. The server
                                ' returns the row lines.
                                cp.CommandNumber = 189
                                cp.DataAsBytes = b
                                ProtoBuf.Serializer.Serialize(ms2, cp)
                                Dim packetBytesToSign() As Byte = ms2.ToArray()

                                Dim responseBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(packetBytesToSign, nodeUserCreds.User, nodeUserCreds.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))

                                Dim responsedontDecompress = False
                                Dim outputList As String()

                                ' From 311 the reply is wrapped and must pass through ConfigUnPack
                                ' before deserializing. The key is the credential-derived string
                                ' together with either that same string (remote host) or
                                ' BaseInstanceID (direct). This mirrors how import packs its
                                ' request. An unpack failure becomes a synthetic {"Error",
                                ' "Invalid security access."} reply and skips deserialization.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                    Dim l_BaseInstanceIDorSessionID As String = ""
                                    If (m_RemoteSCADAHostNameSelected <> "") Then
                                        l_BaseInstanceIDorSessionID = ABFunctions.ComputeABAsString(userCreds.User, userCreds.PasswordEncrypted)
                                    Else
                                        l_BaseInstanceIDorSessionID = m_OPCWCF.BaseInstanceID()
                                    End If
                                    Try
                                        responseBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(userCreds.User, userCreds.PasswordEncrypted), l_BaseInstanceIDorSessionID, responseBytes)
                                    Catch exunpack As Exception
                                        outputList = New String(1) {}
                                        outputList(0) = "Error"
                                        outputList(1) = "Invalid security access."
                                        responsedontDecompress = True
                                    End Try
                                End If
                                If responsedontDecompress = False Then
                                    Dim ms3 As MemoryStream = New MemoryStream(responseBytes)
                                    outputList = ProtoBuf.Serializer.Deserialize(Of String())(ms3)
                                End If

                                ' On an error reply, the file is closed holding only the header,
                                ' element 1 is shown, and the method returns.
                                If outputList.Length > 0 AndAlso outputList(0) = "Error" Then
                                    Try
                                        outFile.Close()
                                    Catch ex As Exception
                                    End Try
                                    MessageBox.Show(outputList(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Exit Sub
                                End If

                                ' On success the whole array is treated as row lines, with no
                                ' status element in front. Each element is written as its own
                                ' line.
                                ar = outputList
                                If IsNothing(ar) Then
                                    MessageBox.Show("Error", "Error Exporting CSV Live Data Cloud Servers Configuration", MessageBoxButton.OK, MessageBoxImage.Error)
                                    badVar = True
                                End If

                                If badVar = False Then
                                    For Each item In ar
                                        outFile.WriteLine(item)
                                    Next
                                End If

                            Else
                                ' The legacy reply uses the same Success/error layout as the
                                ' header request, with the rows as a string array in element 1.
                                Dim ret As Object()
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ret = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetWelreZoObject", New Object() {1, userCreds.User, userCreds.PasswordEncrypted, "RemoteSCADAHostServersCSVExport"}})))
                                Else
                                    ret = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetWelreZoObject", New Object() {1, userCreds.User, userCreds.PasswordEncrypted, "RemoteSCADAHostServersCSVExport"}})))
                                End If
                                If IsNothing(ret) Then
                                    Try
                                        outFile.Close()
                                    Catch ex As Exception
                                    End Try
                                    MessageBox.Show("Error obtaining LiveDataCloud Interfaces for Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Exit Sub
                                ElseIf ret(0).ToString = "Success" Then
                                    ar = CType(ret(1), String())
                                    If IsNothing(ar) Then
                                        MessageBox.Show("Error", "Error Exporting CSV Live Data Cloud Servers Configuration", MessageBoxButton.OK, MessageBoxImage.Error)
                                        badVar = True
                                    End If

                                    If badVar = False Then
                                        For Each item In ar
                                            outFile.WriteLine(item)
                                        Next
                                    End If
                                Else
                                    Try
                                        outFile.Close()
                                    Catch ex As Exception
                                    End Try
                                    MessageBox.Show(ret(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Exit Sub
                                End If
                            End If

                        Catch ex As Exception
                            ' A failure while fetching rows marks the connection offline. The outer
                            ' handler then closes the file with only its header and shows the error.
                            SetAsOffline()
                            Throw
                        End Try
                    End If

                    ' Closing on the normal path flushes the buffered lines to disk.
                    outFile.Close()

                Catch ex As Exception
                    ' The outer catch covers failures in creating or writing the file as well as
                    ' fetch failures rethrown from the inner handler. Closing is attempted in case
                    ' the file was already opened.
                    Try
                        outFile.Close()
                    Catch ex3 As Exception

                    End Try
                    MessageBox.Show("Error obtaining LiveDataCloud Interfaces for Export" & vbCrLf & "Exception: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End Try


            End If

        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Removes the selected Live Data Cloud entry. From version 195 the server is asked to delete
    ''' it first, and the list view is updated only after the server reports success. Below 195 only
    ''' the list view entry is removed.
    ''' </summary>
    Private Sub DeleteLiveDataCloud()

        If IsNothing(m_OPCWCF) Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        If LV.SelectedItems.Count < 1 Then
            MessageBox.Show("Must Select Live Data Cloud to Delete", "No Live Data Cloud Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' An enabled Apply button signals pending edits, and the user must agree to discard them
        ' before deleting.
        If (btnApplyChanges.IsEnabled) Then
            If MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If
        End If

        ' The button is disabled before the deletion prompt, so it stays disabled even if the user
        ' then declines the deletion.
        btnApplyChanges.IsEnabled = False

        If (MessageBox.Show("Delete Live Data Cloud", "Delete Selected Live Data Cloud", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) = False) Then
            Exit Sub
        End If

        Dim myitem As New ListViewItem
        ' The entry is identified by the Text of the selected ListViewItem's Content. Only
        ' SelectedItem is used, even when more than one item is selected.
        Dim itemText As String = CType(LV.SelectedItem, ListViewItem).Content.Text
        ' The legacy call takes {1, name} as its input list.
        Dim inputList = New Object(1) {}
        inputList(0) = 1
        inputList(1) = itemText

        Dim nodeUserCreds As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

        ' Below 195 the Else branch runs straight away, removing the entry from the list without
        ' any server request.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
            Dim userCreds As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            Dim outputList As String()
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() = True Then


                        Dim ms As MemoryStream = New MemoryStream()
                        Dim up = New Ver_User_Pass_String
                        up.Version = 1
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                            up.UserName = userCreds.User
                            up.EncryptedPassword = userCreds.PasswordEncrypted
                        Else
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                up.UserName = ""
                                up.EncryptedPassword = ABFunctions.ComputeABAsString(userCreds.User, userCreds.PasswordEncrypted)
                            End If
                        End If
                        ' The entry name goes in StringValue and is sent with command 198. The
                        ' credential fields follow the same version 311 rules as import.
                        up.StringValue = itemText
                        ProtoBuf.Serializer.Serialize(ms, up)
                        Dim b() As Byte = ms.ToArray()

                        Dim ms2 As MemoryStream = New MemoryStream()
                        Dim cp As New FENREVELPacket()

                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            cp.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            cp.LDCMode = LDC_Handling_Modes.Remote_Request
                            cp.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            cp.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        cp.CommandNumber = 198
                        cp.DataAsBytes = b

                        ProtoBuf.Serializer.Serialize(ms2, cp)
                        Dim packetBytesToSign() As Byte = ms2.ToArray()

                        Dim responseBytes() As Byte = m_OPCWCF.SecureFENREVELProtobuf(packetBytesToSign, nodeUserCreds.User, nodeUserCreds.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                        Dim ms3 As MemoryStream = New MemoryStream(responseBytes)
                        outputList = ProtoBuf.Serializer.Deserialize(Of String())(ms3)
                    Else
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            ' Remote form of the legacy delete call, with the same leading layout
                            ' as import and the operation name DeleteRemoteSCADAHostServer.
                            outputList = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, userCreds.User, userCreds.PasswordEncrypted, "DeleteRemoteSCADAHostServer", inputList}})))
                        Else
                            outputList = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureSetWelreZoObject", New Object() {1, userCreds.User, userCreds.PasswordEncrypted, "DeleteRemoteSCADAHostServer", inputList}})))
                        End If
                    End If
                Catch ex As Exception
                    ' A failed call marks the connection offline and leaves outputList Nothing,
                    ' which is then reported as a delete error.
                    SetAsOffline()
                End Try
            End If

            If IsNothing(outputList) Then
                MessageBox.Show("Error in Deleting Live Data Cloud", "Live Data Cloud Was Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                ' On success the GoTo jumps to the label inside the Else branch, so a server
                ' delete shares the local removal steps with the low-version path.
                If outputList(0) = "Success" Then
                    GoTo DeleteLiveDataCloud
                Else
                    ' Element 1 of a non-success reply carries the server's reason, and the list
                    ' entry is kept.
                    MessageBox.Show(outputList(1), "Live Data Cloud Was Not Removed from " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        Else
DeleteLiveDataCloud:
            ' The row at SelectedIndex is removed, which is the same item whose text was sent to
            ' the server.
            LV.Items.RemoveAt(LV.SelectedIndex)
            ' The change is marked as unsaved so the user is prompted to save. The editing flags
            ' and buttons are reset because no entry is selected any more.
            PromptForSaveChanges = True
            btnAddGroup.IsEnabled = False
            m_LoggingGroupSelected = False
            btnAddGroup.IsEnabled = False
            m_NameChanged = False
            m_ApplyChanges = False
            btnApplyChanges.IsEnabled = False
        End If

    End Sub

End Class
