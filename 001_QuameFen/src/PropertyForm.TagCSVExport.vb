' Exports the selected node's tag configuration to a CSV file in three phases: fetch the CSV
' header and column names from the service, let the user pick columns and remember that pick in
' settings, then request the tag rows and write header plus rows to a file the user chooses. The
' version in m_LastSelectedWelreZoVersionBaseOrRemoteSCADA selects each wire format. From 300,
' when the service reports UseProtobuf, requests are protobuf FENREVELPacket messages; otherwise
' they are positional object arrays sent through SecureWelreZo, with older layouts below 225 and
' 141 and no header or tag request at all below 128. A non-empty m_RemoteSCADAHostNameSelected
' routes every request to that remote host. errorStep is advanced as the method runs, so each
' failure message reports how far it got.
Imports System.Net.Mail
Imports System.IO
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Math

Imports System.Net.NetworkInformation

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Runs on the calling UI thread and blocks on each service call and both dialogs. It returns
    ''' early, after showing a message box, on any failure or cancel.
    ''' </summary>
    Private Sub ExportCSVTagConfiguration()
        ' Every later step calls through m_OPCWCF, so the export stops before anything is asked of
        ' the user when no service is selected.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & ModuleNetworkConnect.OEM_Engine_Service & " First", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
            Exit Sub
        End If
        Dim writer As StreamWriter = Nothing
        Dim headerString As String = Nothing
        Dim columns As String() = Nothing
        ' Breadcrumb only. It is overwritten before each risky step and shown in the error boxes,
        ' so the number identifies the phase that failed.
        Dim errorStep As Integer = 0
        ' These network credentials authenticate the protobuf transport calls. They are separate
        ' from the user credentials fetched at the tag step, which travel inside the request
        ' payload.
        Dim networkUser As ClassUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
        Dim saveDialog As Microsoft.Win32.SaveFileDialog
        Dim packet As FENREVELPacket
        Dim packetBytes As Byte()
        Dim responseBytes As Byte()
        Dim results As Object()
        Dim remoteArgs As Object()
        Dim remoteParams As Object()
        Dim localArgs As Object()
        Dim localParams As Object()
        Dim headerParts As String()
        Dim headerPart As String
        Dim partIndex As Integer
        Dim columnsWindow As WindowCSVColumnsSelection
        Dim setResult As String
        Dim delimiter As String
        Dim tagIndex As Integer
        Dim lastColumns As ArrayList
        Dim columnName As String
        Dim headerColumns As String()
        Dim selectedTable As Hashtable
        Dim settingsChanged As Boolean
        Dim oldColumn As String
        Dim removeList As ArrayList
        Dim addDelimiter As Boolean = False
        Dim desiredTable As Hashtable
        Dim dialogResult As Nullable(Of Boolean)
        Try
            errorStep = 2
            ' Below 128 the header is never fetched, so headerString stays Nothing and the
            ' selection phase below is also skipped, because it needs 141.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                errorStep = 3
                Try
                    ' The protobuf path needs both the version threshold and the service's own
                    ' UseProtobuf answer. Otherwise the object-array protocol below is used.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim packetStream As New MemoryStream()
                        packet = New FENREVELPacket()
                        ' A selected remote host switches the packet to the V2 remote form that
                        ' carries the host name. Otherwise the V1 main-plugin form is sent with no
                        ' host fields.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command 102 carries no payload. The reply bytes are read directly as a
                        ' CSV_Header_String holding the header line and the column array.
                        packet.CommandNumber = 102
                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(packetStream, packet)
                        packetBytes = packetStream.ToArray()
                        responseBytes = m_OPCWCF.SecureFENREVELProtobuf(packetBytes, networkUser.User, networkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim headerResult As CSV_Header_String = ProtoBuf.Serializer.Deserialize(Of CSV_Header_String)(New MemoryStream(responseBytes))
                        headerString = headerResult.Header
                        columns = headerResult.Columns
                    Else
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            remoteArgs = New Object(5) {}
                            remoteArgs(0) = 2
                            remoteArgs(1) = 1
                            remoteArgs(2) = m_RemoteSCADAHostNameSelected
                            remoteArgs(3) = ""
                            remoteArgs(4) = "CSVHeaderString"
                            remoteParams = New Object(0) {}
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 225 Then
                                remoteParams(0) = 2
                            Else
                                remoteParams(0) = 1
                            End If
                            remoteArgs(5) = remoteParams
                            results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(remoteArgs)))
                        Else
                            localArgs = New Object(2) {}
                            localArgs(0) = 1
                            localArgs(1) = "CSVHeaderString"
                            localParams = New Object(0) {}
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 225 Then
                                localParams(0) = 2
                            Else
                                localParams(0) = 1
                            End If
                            localArgs(2) = localParams
                            results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(localArgs)))
                        End If
                        ' From 225 the reply has two items, header string then column array. Below
                        ' 225 only the header arrives, and the columns are derived from it.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 225 Then
                            headerString = CStr(results(0))
                            columns = CType(results(1), String())
                        Else
                            headerString = CStr(results(0))
                            ' Columns are the comma-separated header pieces with " - " turned into
                            ' ".", so "Tag,Alarm - High" gives columns {"Tag", "Alarm.High"}.
                            headerParts = headerString.Split(New Char() {","c})
                            columns = New String(headerParts.GetLength(0) - 1) {}
                            For partIndex = 0 To headerParts.GetLength(0) - 1
                                headerPart = headerParts(partIndex)
                                headerPart = headerPart.Replace(" - ", ".")
                                columns(partIndex) = headerPart
                            Next
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure while fetching the header marks the connection offline and
                    ' aborts, so no dialog or file is shown.
                    errorStep = 6
                    SetAsOffline()
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error accessing Service for CSV Hearder" & vbCrLf & "Error Step: " & errorStep.ToString(), "CSV Export Aborted", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
                    Exit Sub
                End Try
            End If
            errorStep = 7
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 141 Then
                errorStep = 8
                columnsWindow = New WindowCSVColumnsSelection()
                ' The delimiter defaults to a comma and is replaced by the single character right
                ' after the first "Tag" in the header. For "Tag;Desc" it becomes ";". When "Tag"
                ' is absent or ends the string, the comma stays.
                delimiter = ","
                tagIndex = headerString.IndexOf("Tag")
                If tagIndex >= 0 AndAlso headerString.Length > tagIndex + 3 Then
                    delimiter = headerString.Substring(tagIndex + 3, 1)
                End If
                lastColumns = New ArrayList()
                ' Copies the remembered column choice so the dialog can preselect what the user
                ' picked last time.
                If ModuleNetworkConnect.Settings_LastSelectedCSVTagColumns.Count > 0 Then
                    For Each columnName In ModuleNetworkConnect.Settings_LastSelectedCSVTagColumns
                        lastColumns.Add(columnName)
                    Next
                End If
                headerColumns = headerString.Split(New Char() {CChar(delimiter)})
                ' SetAvailableFields reports "Success" or an error text, and any other text aborts
                ' the export.
                setResult = columnsWindow.SetAvailableFields(headerString, columns, CType(lastColumns.ToArray(GetType(String)), String()))
                If setResult <> "Success" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error setting available field in CSV Column Selection dialog" & vbCrLf & setResult, "CSV Export Aborted", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
                    Exit Sub
                End If
                dialogResult = columnsWindow.ShowDialog()
                ' Cancelling the column dialog ends the export before the saved settings are
                ' touched.
                If Not dialogResult.Value Then
                    Exit Sub
                End If
                columns = columnsWindow.DesiredFields()
                errorStep = 9
                selectedTable = New Hashtable()
                settingsChanged = False
                ' Syncs the persisted selection to the new choice. It adds newly chosen names here
                ' and removes unchosen ones below. selectedTable is a lookup set that ignores
                ' duplicates from the dialog.
                For Each columnName In columns
                    If Not ModuleNetworkConnect.Settings_LastSelectedCSVTagColumns.Contains(columnName) Then
                        ModuleNetworkConnect.Settings_LastSelectedCSVTagColumns.Add(columnName)
                        settingsChanged = True
                    End If
                    If Not selectedTable.Contains(columnName) Then
                        selectedTable.Add(columnName, columnName)
                    End If
                Next
                ' Removals are collected first so the settings collection is not changed while it
                ' is being enumerated.
                removeList = New ArrayList()
                For Each oldColumn In ModuleNetworkConnect.Settings_LastSelectedCSVTagColumns
                    If Not selectedTable.Contains(oldColumn) Then
                        removeList.Add(oldColumn)
                    End If
                Next
                For Each oldColumn In removeList
                    If ModuleNetworkConnect.Settings_LastSelectedCSVTagColumns.Contains(oldColumn) Then
                        ModuleNetworkConnect.Settings_LastSelectedCSVTagColumns.Remove(oldColumn)
                        settingsChanged = True
                    End If
                Next
                ' Settings are written only when something was actually added or removed.
                If settingsChanged Then
                    ModuleNetworkConnect.SaveSettings()
                End If
                errorStep = 10
                ' Rebuilds the header from only the chosen columns, in server order, joined by the
                ' detected delimiter. For header "Tag,Desc,Units" and chosen {"Units","Tag"}, the
                ' result is "Tag,Units". addDelimiter stops a leading delimiter.
                headerString = ""
                desiredTable = New Hashtable()
                For Each columnName In columns
                    If Not desiredTable.Contains(columnName) Then
                        desiredTable.Add(columnName, columnName)
                    End If
                Next
                For Each columnName In headerColumns
                    If desiredTable.Contains(columnName) Then
                        If addDelimiter Then
                            headerString &= delimiter
                        End If
                        headerString &= columnName
                        addDelimiter = True
                    End If
                Next
            End If
        Catch ex As Exception
            Xceed.Wpf.Toolkit.MessageBox.Show("Error accessing Service" & vbCrLf & "Error Step: " & errorStep.ToString(), "CSV Export Aborted", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
            Exit Sub
        End Try
        ' Reached for every version, including those that skipped the selection step. In that case
        ' headerString is the unfiltered server header, or Nothing below 128.
        saveDialog = New Microsoft.Win32.SaveFileDialog()
        saveDialog.FileName = ""
        saveDialog.Filter = "CSV Files | *.csv"
        dialogResult = saveDialog.ShowDialog()
        Dim fileName As String
        Dim tagLines As String() = Nothing
        Dim tagLine As String
        Dim tagResults As String() = Nothing
        ' Cancelling the save dialog ends the method silently.
        If dialogResult.Value Then
            errorStep = 11
            If saveDialog.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
                Exit Sub
            End If
            Try
                fileName = saveDialog.FileName
                errorStep = 12
                ' The file is created or overwritten and the header written before the tag request
                ' is made. A later failure can therefore leave a file holding only the header
                ' line.
                writer = New StreamWriter(fileName)
                errorStep = 13
                writer.WriteLine(headerString)
                errorStep = 14
                errorStep = 15
                Dim errorMessage As String = ""
                ' Below 128 no tag request is made, so tagResults stays Nothing and the "returned
                ' strings was blank" message appears.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    ' These user credentials go inside the request or its payload. The transport
                    ' still uses networkUser.
                    Dim userAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    errorStep = 17
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim requestData As New Ver_User_Pass_Strings()
                            requestData.Version = 1
                            ' Credentials in the payload depend on version and target. Below 311
                            ' the plain user and encrypted password are sent. From 311 a remote
                            ' request sends an empty user and a value computed by
                            ' ComputeABAsString. From 311 a local request leaves both fields
                            ' unset.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                requestData.UserName = userAndPassword.User
                                requestData.EncryptedPassword = userAndPassword.PasswordEncrypted
                            ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                requestData.UserName = ""
                                requestData.EncryptedPassword = ABFunctions.ComputeABAsString(userAndPassword.User, userAndPassword.PasswordEncrypted)
                            End If
                            ' The chosen columns go with the request so the server returns only
                            ' those fields. For versions that skipped the dialog, the server's
                            ' full column list is sent.
                            requestData.StringValues = columns
                            Dim dataStream As New MemoryStream()
                            ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_Strings)(dataStream, requestData)
                            Dim dataBytes As Byte() = dataStream.ToArray()
                            Dim requestStream As New MemoryStream()
                            Dim requestPacket As New FENREVELPacket()
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                requestPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                requestPacket.LDCMode = LDC_Handling_Modes.Remote_Request
                                requestPacket.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                requestPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            requestPacket.CommandNumber = FENREVELPacketNumbers.SecureGetCSVTagStrings
                            ' The Ver_User_Pass_Strings message is serialized separately and
                            ' nested as raw bytes in the packet, so it is serialized twice.
                            requestPacket.DataAsBytes = dataBytes
                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(requestStream, requestPacket)
                            Dim requestBytes As Byte() = requestStream.ToArray()
                            Dim replyBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(requestBytes, networkUser.User, networkUser.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim unpackFailed As Boolean = False
                            ' From 311 the reply is packed and must go through ConfigUnPack before
                            ' it can be deserialized. The key is the ComputeABAsString value for a
                            ' remote host, or the service's BaseInstanceID for the local plugin.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                Dim unpackKey As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    unpackKey = ABFunctions.ComputeABAsString(userAndPassword.User, userAndPassword.PasswordEncrypted)
                                Else
                                    unpackKey = m_OPCWCF.BaseInstanceID()
                                End If
                                Try
                                    replyBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(userAndPassword.User, userAndPassword.PasswordEncrypted), unpackKey, replyBytes)
                                Catch ex As Exception
                                    errorMessage = "Newtork Error"
                                    unpackFailed = True
                                End Try
                            End If
                            If Not unpackFailed Then
                                tagResults = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(replyBytes))
                            End If
                        ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 141 Then
                            errorStep = 18
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                errorStep = 19
                                Dim remoteCall As Object() = New Object(5) {}
                                remoteCall(0) = 2
                                remoteCall(1) = 1
                                remoteCall(2) = m_RemoteSCADAHostNameSelected
                                remoteCall(3) = ""
                                remoteCall(4) = "SecureGetCSVTagStrings"
                                ' From 141 the parameter array has four items: version 2, user,
                                ' encrypted password, and the chosen columns.
                                Dim remoteCallParams As Object() = New Object(3) {}
                                remoteCallParams(0) = 2
                                remoteCallParams(1) = userAndPassword.User
                                remoteCallParams(2) = userAndPassword.PasswordEncrypted
                                remoteCallParams(3) = columns
                                remoteCall(5) = remoteCallParams
                                tagResults = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(remoteCall))), String())
                            Else
                                errorStep = 20
                                Dim localCall As Object() = New Object(2) {}
                                localCall(0) = 1
                                localCall(1) = "SecureGetCSVTagStrings"
                                Dim localCallParams As Object() = New Object(3) {}
                                localCallParams(0) = 2
                                localCallParams(1) = userAndPassword.User
                                localCallParams(2) = userAndPassword.PasswordEncrypted
                                localCallParams(3) = columns
                                localCall(2) = localCallParams
                                tagResults = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(localCall))), String())
                            End If
                        Else
                            errorStep = 21
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                errorStep = 22
                                Dim remoteCall As Object() = New Object(5) {}
                                remoteCall(0) = 2
                                remoteCall(1) = 1
                                remoteCall(2) = m_RemoteSCADAHostNameSelected
                                remoteCall(3) = ""
                                remoteCall(4) = "SecureGetCSVTagStrings"
                                ' Below 141 the parameters stop at version 1 with user and
                                ' password. No column list is sent, so the server chooses which
                                ' fields to return.
                                Dim remoteCallParams As Object() = New Object(2) {}
                                remoteCallParams(0) = 1
                                remoteCallParams(1) = userAndPassword.User
                                remoteCallParams(2) = userAndPassword.PasswordEncrypted
                                remoteCall(5) = remoteCallParams
                                tagResults = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(remoteCall))), String())
                            Else
                                errorStep = 23
                                Dim localCall As Object() = New Object(2) {}
                                localCall(0) = 1
                                localCall(1) = "SecureGetCSVTagStrings"
                                Dim localCallParams As Object() = New Object(2) {}
                                localCallParams(0) = 1
                                localCallParams(1) = userAndPassword.User
                                localCallParams(2) = userAndPassword.PasswordEncrypted
                                localCall(2) = localCallParams
                                tagResults = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(localCall))), String())
                            End If
                        End If
                    Catch ex As Exception
                        errorStep = 24
                        errorMessage = ex.Message
                        SetAsOffline()
                    End Try
                End If
                ' The reply convention is that item 0 is "Success" followed by one CSV line per
                ' tag. Any other item 0 means item 1 holds the error text to show.
                If tagResults Is Nothing Then
                    If errorMessage <> "" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Tags did not export properly.  The returned strings was blank." & vbCrLf & "Error Step: " & errorStep.ToString() & vbCrLf & "Exception: " & errorMessage, "CSV Export Aborted", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show("Tags did not export properly.  The returned strings was blank." & vbCrLf & "Error Step: " & errorStep.ToString(), "CSV Export Aborted", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
                    End If
                ElseIf tagResults(0) = "Success" Then
                    ' Drops the status item. A reply of {"Success","a","b"} gives tagLines
                    ' {"a","b"}, and a reply of only {"Success"} gives an empty array, so just the
                    ' header is written.
                    tagLines = New String(tagResults.GetLength(0) - 2) {}
                    Dim resultIndex As Integer
                    For resultIndex = 1 To tagResults.GetLength(0) - 1
                        tagLines(resultIndex - 1) = tagResults(resultIndex)
                    Next
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show(tagResults(1), "CSV Export Aborted", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
                End If
                errorStep = 26
                ' tagLines is set only on success. Every other path writes nothing after the
                ' header.
                If tagLines IsNot Nothing Then
                    For Each tagLine In tagLines
                        writer.WriteLine(tagLine)
                    Next
                End If
                ' The writer is closed on this path whatever the tag outcome was, so the file is
                ' flushed.
                writer.Close()
                errorStep = 27
            Catch ex As Exception
                ' The close is retried in its own guard because the writer may be Nothing, when
                ' the failure happened before or while the file was opened, and a failed close
                ' must not hide the original error.
                Try
                    writer.Close()
                Catch closeEx As Exception
                End Try
                Xceed.Wpf.Toolkit.MessageBox.Show("One or more of the Tags did not export properly." & vbCrLf & "Error Step: " & errorStep.ToString() & vbCrLf & "Exception: " & ex.Message, "CSV Export Aborted", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
            End Try
        End If
    End Sub

End Class
