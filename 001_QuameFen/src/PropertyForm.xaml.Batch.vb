' Adds two engine operations to the property form: exporting the data route configuration to CSV
' files, and adding a Live Data Cloud server. Each operation checks for a selected engine
' connection in m_OPCWCF. It then picks a request format from
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and m_OPCWCF.UseProtobuf: either a protobuf
' FENREVELPacket sent through SecureFENREVELProtobuf, or an object array packed by
' ClassByteConvert and sent through SecureWelreZo. A non-empty m_RemoteSCADAHostNameSelected
' routes the request to that remote host instead of the local plugin. A failed call leaves the
' result empty and triggers SetAsOffline, and the caller then reports the empty result to the
' user.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.IO
Imports System.Xml.Serialization
Imports QRCoder
Imports ProjBase
Imports ProtoBuf
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits Control

#Region "Data Route Configuration"


    ''' <summary>
    ''' Writes one CSV row per destination tag from a flat PropValue array. Index 1 holds the count
    ''' N and each column is a block of N entries. For N = 3, the first row reads indices 2, 5, 8,
    ''' 14, 11 and 17. Index 0 is never read.
    ''' </summary>
    Private Sub CSVExportDataRouteFields(FileNameToSave As String, PropValue() As Object)
        ' An empty file name writes nothing and shows no message.
        If FileNameToSave <> "" Then
            Dim objWriter As StreamWriter
            Try
                Dim cvsheader As String = "Destination Tag,Use Source Tag,Source Tag,Source Value,Source Value Data Type,Delay Time"
                objWriter = New StreamWriter(FileNameToSave)
                objWriter.WriteLine(cvsheader)

                Dim csvRow As String
                ' N is cast to Short, so the loop runs from index 2 through N + 1, one pass per
                ' destination tag.
                Dim NumItems As Short = CType(PropValue(1), Short)
                For i As Integer = 2 To NumItems + 1

                    csvRow = PropValue(i)
                    ' The Boolean block starting at 2 + N becomes the "Use Source Tag" column as 1
                    ' or 0.
                    If CType(PropValue(i + NumItems), Boolean) Then
                        csvRow = csvRow + ",1"
                    Else
                        csvRow = csvRow + ",0"
                    End If
                    csvRow = csvRow + "," + FullConvertForExcelForceString(PropValue(i + NumItems * 2))
                    ' The block at offset 4N is written before the block at offset 3N, so the
                    ' columns follow the header order "Source Value", then "Source Value Data
                    ' Type".
                    csvRow = csvRow + "," + FullConvertForExcelForceString(PropValue(i + NumItems * 4))
                    csvRow = csvRow + "," + FullConvertForExcelForceString(PropValue(i + NumItems * 3))

                    ' The delay block at offset 5N is written with a plain ToString, with no
                    ' conversion applied.
                    csvRow = csvRow + "," + PropValue(i + NumItems * 5).ToString
                    objWriter.WriteLine(csvRow)
                Next
                objWriter.Close()
            Catch ex As Exception

                ' On any failure, an attempt is made to close the writer, and any error from Close
                ' is ignored. Rows already written stay in the file.
                Try
                    objWriter.Close()
                Catch ex2 As Exception
                End Try
                MessageBox.Show("One or more of the tag writes did Not export properly", "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Asks for a target file, then fetches from the engine a header string plus the data route
    ''' group lists. It writes the header and group lines to the chosen file, and writes one extra
    ''' file per group named after the chosen file with "_" and the group name appended.
    ''' </summary>
    Private Sub ExportCSVDataRouteConfiguration()
        ' Without a selected engine connection there is nothing to query, so the method stops
        ' before showing the dialog.
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim SaveFileString As String
        Dim SaveFile As New Microsoft.Win32.SaveFileDialog
        SaveFile.Filter = "Text documents (.csv)|*.csv"
        SaveFile.FileName = ""
        Dim objWriterCommon As StreamWriter
        ' ShowDialog returns a nullable Boolean, so cancelling the dialog skips the whole export
        ' silently.
        If SaveFile.ShowDialog Then
            If SaveFile.FileName = "" Then
                MessageBox.Show("File Name must be specified To Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            Try
                Dim objWriter As StreamWriter
                Dim HeaderString As String = ""
                SaveFileString = SaveFile.FileName

                Dim HeaderStrings() As String

                Dim RowString As String
                ' These network credentials authenticate the transport call itself. The
                ' hosting-engine credentials fetched later travel inside the request payload.
                Dim UserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                ' The header is requested only from version 128 upward. Below that, HeaderString
                ' stays empty and no common file is opened.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Try

                        ' The protobuf path needs both version 300 or higher and protobuf enabled
                        ' on the connection. Otherwise the object-array call is used.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            Dim MS As New MemoryStream
                            Dim NewPacketDigest As New FENREVELPacket
                            ' A non-empty remote host name switches the packet to the remote host
                            ' plugin version and carries the host name in the packet so the
                            ' request is forwarded there.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                NewPacketDigest.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                NewPacketDigest.LDCMode = LDC_Handling_Modes.Remote_Request
                                NewPacketDigest.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                NewPacketDigest.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If

                            NewPacketDigest.CommandNumber = 395 'GetCSVDataRouteStringsHeader

                            Serializer.Serialize(Of FENREVELPacket)(MS, NewPacketDigest)
                            Dim PacketDigestBytes() As Byte = MS.ToArray
                            Dim RetValHeader As Byte() = m_OPCWCF.SecureFENREVELProtobuf(PacketDigestBytes, UserAndPassword.User, UserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim MSBack As New MemoryStream(RetValHeader)

                            ' The header reply is a protobuf-serialized plain string, not a
                            ' packet.
                            HeaderString = Serializer.Deserialize(Of String)(MSBack)

                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            ' The remote object-array form wraps the call as 2, 1, host name,
                            ' empty string, method name and arguments. The header string is the
                            ' first element of the decoded reply.
                            HeaderString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2,
                                                         1,
                                                         m_RemoteSCADAHostNameSelected,
                                                         "",
                                                         "CSVDataRouteHeaderString",
                                                         New Object() {1}}))).ElementAt(0), String)
                        Else
                            ' The local object-array form is just 1, method name and arguments.
                            HeaderString = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1,
                                                     "CSVDataRouteHeaderString",
                                                     New Object() {1}}))).ElementAt(0), String)
                        End If

                    Catch
                        ' Any failure marks the connection offline and leaves HeaderString empty,
                        ' so no common file is created.
                        SetAsOffline()
                    End Try
                End If

                ' The common file is opened only when a header arrived. Later code checks
                ' objWriterCommon for Nothing before writing to it.
                If HeaderString <> "" Then
                    objWriterCommon = New StreamWriter(SaveFileString)
                    objWriterCommon.WriteLine(HeaderString)

                End If

                Dim UseProto As Boolean = False
                Dim CSVReturnDB As CSV_DB_With_Fields_Export = Nothing
                Dim RetVal() As Object = Nothing
                Dim HeaderValues() As Object = Nothing
                ' The group data is fetched only from version 164 upward. UseProto records which
                ' reply shape, CSVReturnDB or RetVal, has to be read afterwards.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164 Then
                    Dim UserAndPasswordHostingEngine As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                    Try

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                            UseProto = True
                            Dim MS As New MemoryStream
                            Dim PUP As New Ver_User_Pass
                            PUP.Version = 1
                            ' Below version 311 the payload carries the plain user and the
                            ' encrypted password. From 311 upward, only a remote host request
                            ' fills the password field, with the ComputeABAsString result and a
                            ' blank user. A local request leaves both fields unset.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                PUP.UserName = UserAndPasswordHostingEngine.User
                                PUP.EncryptedPassword = UserAndPasswordHostingEngine.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    PUP.UserName = ""
                                    PUP.EncryptedPassword = ComputeABAsString(UserAndPasswordHostingEngine.User, UserAndPasswordHostingEngine.PasswordEncrypted)
                                End If
                            End If
                            Serializer.Serialize(Of Ver_User_Pass)(MS, PUP)
                            Dim VerUserPassBytes() As Byte = MS.ToArray


                            Dim MS2 As New MemoryStream
                            Dim NewPacketDigest As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                NewPacketDigest.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                NewPacketDigest.LDCMode = LDC_Handling_Modes.Remote_Request
                                NewPacketDigest.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                NewPacketDigest.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If


                            ' The Ver_User_Pass payload bytes ride inside the packet's
                            ' DataAsBytes.
                            NewPacketDigest.CommandNumber = 396
                            NewPacketDigest.DataAsBytes = VerUserPassBytes

                            Serializer.Serialize(Of FENREVELPacket)(MS2, NewPacketDigest)
                            Dim PacketDigestBytes() As Byte = MS2.ToArray
                            Dim RetVal2 As Byte() = m_OPCWCF.SecureFENREVELProtobuf(PacketDigestBytes, UserAndPassword.User, UserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                            ' From version 311 the reply is packed and must go through
                            ' ConfigUnPack before deserializing. The descriptor is the
                            ' ComputeABAsString value for a remote host, or the engine's
                            ' BaseInstanceID for a local request.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then

                                Dim PacketDescriptorClearText As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    PacketDescriptorClearText = ComputeABAsString(UserAndPasswordHostingEngine.User, UserAndPasswordHostingEngine.PasswordEncrypted)
                                Else
                                    PacketDescriptorClearText = m_OPCWCF.BaseInstanceID
                                End If
                                Try
                                    RetVal2 = ConfigUnPack(ComputeABAsString(UserAndPasswordHostingEngine.User, UserAndPasswordHostingEngine.PasswordEncrypted), PacketDescriptorClearText, RetVal2)
                                Catch ex As Exception
                                    Try
                                        objWriterCommon.Close()
                                    Catch ex2 As Exception
                                    End Try
                                    MessageBox.Show("Invalid security access.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Return
                                End Try
                            End If
                            Dim MSBack As New MemoryStream(RetVal2)
                            ' The unpacked bytes deserialize into a CSV_DB_With_Fields_Export that
                            ' holds a success flag, the group header strings and the per-group
                            ' field lists.
                            CSVReturnDB = Serializer.Deserialize(Of CSV_DB_With_Fields_Export)(MSBack)

                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then

                            ' The remote legacy call passes the hosting-engine user and encrypted
                            ' password as arguments after the leading 1.
                            RetVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2,
                                                             1,
                                                             m_RemoteSCADAHostNameSelected,
                                                             "",
                                                             "SecureGetCSVDataRouteStringsWithFields",
                                                             New Object() {1,
                                                                           UserAndPasswordHostingEngine.User,
                                                                           UserAndPasswordHostingEngine.PasswordEncrypted}})))
                        Else
                            RetVal = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1,
                                                                "SecureGetCSVDataRouteStringsWithFields",
                                                                New Object() {1,
                                                                              UserAndPasswordHostingEngine.User,
                                                                              UserAndPasswordHostingEngine.PasswordEncrypted}})))
                        End If

                    Catch ex As Exception
                        ' A failure here leaves CSVReturnDB or RetVal as Nothing, which the
                        ' validity check below turns into an error message.
                        SetAsOffline()
                    End Try
                End If

                ' The reply is invalid when the result object for the chosen path is Nothing.
                ' Below version 164, the HeaderValues array is what gets tested.
                Dim InvalidRet As Boolean = False
                If UseProto Then
                    If CSVReturnDB Is Nothing Then
                        InvalidRet = True
                    End If
                Else
                    If ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164) And RetVal Is Nothing) Or
                ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 164) And HeaderValues Is Nothing) Then
                        InvalidRet = True
                    End If
                End If
                ' The writer may never have been opened when no header arrived, so Close is
                ' guarded and its errors are ignored.
                If InvalidRet Then
                    Try
                        objWriterCommon.Close()
                    Catch ex As Exception
                    End Try

                    MessageBox.Show("Error obtaining Data Route Groups For Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                Else
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164 Then
                        If UseProto Then
                            ' Success needs both the packet flag and a first string equal to
                            ' "Success". The remaining strings become HeaderStrings. For
                            ' {"Success","A","B"}, the ReDim gives upper bound 1, and
                            ' HeaderStrings becomes {"A","B"}.
                            If CSVReturnDB.Success Then
                                Dim RowStringsArr() As String = CSVReturnDB.CSVDBStrings
                                If RowStringsArr(0) = "Success" Then
                                    ReDim HeaderStrings(RowStringsArr.GetLength(0) - 2)
                                    For i As Integer = 1 To RowStringsArr.GetLength(0) - 1
                                        HeaderStrings(i - 1) = RowStringsArr(i)
                                    Next
                                Else
                                    Try
                                        objWriterCommon.Close()
                                    Catch ex As Exception
                                    End Try

                                    ' When the first string is not "Success", the second string
                                    ' holds the engine's error text.
                                    MessageBox.Show(RowStringsArr(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Return
                                End If
                            Else
                                Try
                                    objWriterCommon.Close()
                                Catch ex As Exception
                                End Try

                                MessageBox.Show(CSVReturnDB.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Return
                            End If
                        Else
                            ' The legacy reply puts a status in element 0 and a string array in
                            ' element 1. That array uses the same "Success"-first layout as the
                            ' protobuf strings.
                            If RetVal(0).ToString = "Success" Then
                                Dim RowStringsArr() As String = CType(RetVal(1), String())
                                If RowStringsArr(0) = "Success" Then
                                    ReDim HeaderStrings(RowStringsArr.GetLength(0) - 2)
                                    For i As Integer = 1 To RowStringsArr.GetLength(0) - 1
                                        HeaderStrings(i - 1) = RowStringsArr(i)
                                    Next
                                Else
                                    Try
                                        objWriterCommon.Close()
                                    Catch ex As Exception
                                    End Try

                                    MessageBox.Show(RowStringsArr(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                    Return
                                End If
                            Else
                                Try
                                    objWriterCommon.Close()
                                Catch ex As Exception
                                End Try

                                MessageBox.Show(CStr(RetVal(1)), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Return
                            End If
                        End If
                    Else
                        ' Below version 164, HeaderValues is read with the same layout: a status
                        ' first, then the header lines, or an error message second.
                        If HeaderValues(0).ToString = "Success" Then
                            ReDim HeaderStrings(HeaderValues.GetLength(0) - 2)
                            For i As Integer = 1 To HeaderValues.GetLength(0) - 1
                                HeaderStrings(i - 1) = HeaderValues(i).ToString
                            Next
                        Else
                            Try
                                objWriterCommon.Close()
                            Catch ex As Exception
                            End Try

                            MessageBox.Show(HeaderValues(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Return
                        End If
                    End If
                    ' Each group gets its own file. The common file stays open while these are
                    ' written.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164 Then
                        Dim ErrorOnWrite As Boolean = False
                        Dim NumItems As Integer
                        If UseProto Then
                            ' When CSVDBFields is Nothing, NumItems stays 0 and no group files are
                            ' written.
                            If (CSVReturnDB.Success AndAlso Not CSVReturnDB.CSVDBFields Is Nothing) Then
                                NumItems = CSVReturnDB.CSVDBFields.Length
                            End If
                        Else
                            ' The legacy reply stores a name and a row array for each group after
                            ' the first two elements. A length of 8 gives NumItems = 3, with names
                            ' at 2, 4 and 6 and rows at 3, 5 and 7, matching i * 2 + 2 and i * 2 +
                            ' 3.
                            NumItems = RetVal.GetLength(0) / 2 - 1
                        End If
                        For i As Integer = 0 To NumItems - 1
                            Dim FileDBNameOrNumberString As String = SaveFileString

                            ' The extension is removed, whether lowercase or uppercase, before the
                            ' group suffix is added. For example, "C:\exp\routes.csv" with group
                            ' "G1" becomes "C:\exp\routes_G1.csv".
                            FileDBNameOrNumberString = FileDBNameOrNumberString.Replace(".csv", "")
                            FileDBNameOrNumberString = FileDBNameOrNumberString.Replace(".CSV", "")

                            If UseProto Then
                                FileDBNameOrNumberString = FileDBNameOrNumberString & "_" & CSVReturnDB.CSVDBFields(i).DBName & ".csv"
                            Else
                                FileDBNameOrNumberString = FileDBNameOrNumberString + "_" + RetVal(i * 2 + 2) + ".csv"
                            End If

                            ' Each group file has its own Try, so one failed write shows a
                            ' message, sets ErrorOnWrite and lets the loop continue with the next
                            ' group.
                            Try
                                Dim RowStringsArr() As String
                                If UseProto Then
                                    RowStringsArr = CSVReturnDB.CSVDBFields(i).CSVStrings
                                Else
                                    RowStringsArr = RetVal(i * 2 + 3)
                                End If
                                objWriter = New StreamWriter(FileDBNameOrNumberString)
                                For Each RowString In RowStringsArr
                                    objWriter.WriteLine(RowString)
                                Next
                                objWriter.Close()
                            Catch ex As Exception
                                Try
                                    objWriter.Close()
                                Catch ex2 As Exception
                                End Try
                                ErrorOnWrite = True
                                MessageBox.Show("One or more of the tag lists did Not export properly", "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
                            End Try
                        Next


                        ' After the loop, a single summary message tells whether any group file
                        ' failed.
                        If ErrorOnWrite Then
                            MessageBox.Show("One or more of the Data Route Groups tag lists did Not export properly", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If


                    ' The header lines from the engine follow the single header line in the common
                    ' file. They are written only when both the lines and the open writer exist.
                    If Not HeaderStrings Is Nothing AndAlso Not objWriterCommon Is Nothing Then
                        For Each RowString In HeaderStrings
                            objWriterCommon.WriteLine(RowString)
                        Next
                    End If
                    If Not objWriterCommon Is Nothing Then
                        objWriterCommon.Close()
                    End If
                End If

            Catch ex As Exception
                ' Any unexpected exception closes the common file if it is open and shows the
                ' exception message. Group files already written stay on disk.
                Try
                    objWriterCommon.Close()
                Catch ex2 As Exception
                End Try
                MessageBox.Show("Error obtaining Data Route Groups For Export" & vbCrLf &
                                "Exception: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If
    End Sub

#End Region

#Region "Live Data Cloud"
    ''' <summary>
    ''' Sends a request to add a Live Data Cloud server built from the form's Server, HostingName
    ''' and EnableHosting controls. It returns True only when the engine answers "Success". On
    ''' success it also refreshes the list through SecureGetLiveDataCloud and selects the new entry.
    ''' </summary>
    Private Function AddLiveDataCloud() As Boolean
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        ' VerifyLDCParameters is checked before any engine contact, and a failed check returns
        ' False with the UI state left untouched.
        If VerifyLDCParameters() = False Then
            Return False
        End If

        Try
            Dim DoUpdate As Boolean = False
            Dim RetValA() As String
            Dim CurrentServerName As String = ""
            Dim CurrentHostingName As String = ""
            Dim UserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            ' Versions below 140 get an "update" message and return False before the reset block
            ' at the end.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 140 Then
                Dim UserAndPasswordHostingEngine As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                ' The server and hosting names are read once, so the same values go into the
                ' request and into the list lookup after the refresh.
                CurrentServerName = m_controls("Server").GetTextBoxText
                CurrentHostingName = m_controls("HostingName").GetTextBoxText

                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And
                    m_OPCWCF.UseProtobuf Then
                        Dim MS As New MemoryStream
                        Dim PacketRemoteSCADAHostServer As New Remote_SCADA_Host_Server
                        PacketRemoteSCADAHostServer.Version = 1
                        ' The credential rules match the export request: the plain user and
                        ' encrypted password below version 311, and from 311 the ComputeABAsString
                        ' value only for a remote host.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            PacketRemoteSCADAHostServer.UserName = UserAndPasswordHostingEngine.User
                            PacketRemoteSCADAHostServer.EncryptedPassword = UserAndPasswordHostingEngine.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                PacketRemoteSCADAHostServer.UserName = ""
                                PacketRemoteSCADAHostServer.EncryptedPassword = ComputeABAsString(UserAndPasswordHostingEngine.User, UserAndPasswordHostingEngine.PasswordEncrypted)

                            End If
                        End If
                        PacketRemoteSCADAHostServer.EnableHosting = m_controls("EnableHosting").IsChecked
                        PacketRemoteSCADAHostServer.ServerNodeName = CurrentServerName
                        PacketRemoteSCADAHostServer.RemoteSCADAHostingName = CurrentHostingName

                        Serializer.Serialize(Of Remote_SCADA_Host_Server)(MS, PacketRemoteSCADAHostServer)
                        Dim VerUserPassBytes() As Byte = MS.ToArray


                        Dim MS2 As New MemoryStream
                        Dim NewPacketDigest As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            NewPacketDigest.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            NewPacketDigest.LDCMode = LDC_Handling_Modes.Remote_Request
                            NewPacketDigest.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            NewPacketDigest.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        ' The packed Remote_SCADA_Host_Server payload is carried in DataAsBytes.
                        ' The reply deserializes to a string array with the status first.
                        NewPacketDigest.CommandNumber = 197
                        NewPacketDigest.DataAsBytes = VerUserPassBytes

                        Serializer.Serialize(Of FENREVELPacket)(MS2, NewPacketDigest)
                        Dim PacketDigestBytes() As Byte = MS2.ToArray
                        Dim RetVal As Byte() = m_OPCWCF.SecureFENREVELProtobuf(PacketDigestBytes, UserAndPassword.User, UserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim MSBack As New MemoryStream(RetVal)

                        RetValA = Serializer.Deserialize(Of String())(MSBack)

                    Else


                        ' The legacy arguments start with 1, followed by the hosting flag and the
                        ' two names. They are sent as the "AddRemoteSCADAHostServer" object
                        ' through SecureSetWelreZoObject, with the hosting-engine credentials in
                        ' front.
                        Dim Args() As Object = {1, m_controls("EnableHosting").IsChecked, CurrentServerName, CurrentHostingName}

                        If m_RemoteSCADAHostNameSelected <> "" Then
                            RetValA = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2,
                                                         1,
                                                         m_RemoteSCADAHostNameSelected,
                                                         "",
                                                         "SecureSetWelreZoObject",
                                                         New Object() {1,
                                                                       UserAndPasswordHostingEngine.User,
                                                                       UserAndPasswordHostingEngine.PasswordEncrypted,
                                                                       "AddRemoteSCADAHostServer",
                                                                       Args}})))
                        Else
                            RetValA = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1,
                                                                "SecureSetWelreZoObject",
                                                                New Object() {1,
                                                                              UserAndPasswordHostingEngine.User,
                                                                              UserAndPasswordHostingEngine.PasswordEncrypted,
                                                                              "AddRemoteSCADAHostServer",
                                                                              Args}})))
                        End If
                    End If

                Catch ex As Exception
                    ' A failed call marks the connection offline and leaves RetValA as Nothing,
                    ' which the next check reports as "not added".
                    SetAsOffline()
                End Try

                If RetValA Is Nothing Then
                    MessageBox.Show("Live Data Cloud Server was not added to " & OEM_Engine_Service, "Error Adding Live Data Cloud Server", MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    ' On success, PromptForSaveChanges is set. On failure, the second element
                    ' holds the engine's error text.
                    If RetValA(0) = "Success" Then
                        DoUpdate = True
                        PromptForSaveChanges = True
                    Else
                        MessageBox.Show(RetValA(1), "Error Adding Live Data Cloud Server", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If

            Else
                MessageBox.Show("Update " & OEM_Engine_Service & " to obtain new feature",
                                "This version of the " & OEM_Engine_Service & " does not support Live Data Cloud Servers",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Return False
            End If
            ' The pending-change flags are cleared before the refresh, so the reloaded list does
            ' not count as unsaved edits.
            If DoUpdate Then
                btnApplyChanges.IsEnabled = False
                m_NameChanged = False

                m_ApplyChanges = False

                ' The list must be reloaded before the search below, otherwise the new entry would
                ' not be among LV.Items yet.
                SecureGetLiveDataCloud()
                ' Items are tagged with this exact text. Server "NodeA" and hosting name "Cloud1"
                ' give "Server: NodeA Hosting Name: Cloud1".
                Dim ServerAndHostNameLookup As String = "Server: " + CurrentServerName + " Hosting Name: " + CurrentHostingName

                'need to make sure this happens after the listview is refreshed
                Dim FoundCommonObject As Boolean = False
                For Each Item As ListViewItem In LV.Items
                    If Item.Tag = ServerAndHostNameLookup Then
                        LV.SelectedItem = Item
                        FoundCommonObject = True
                        Exit For
                    End If
                Next

                ' Only a found entry is focused and passed to LVItemSelected, which enables adding
                ' groups to it.
                If FoundCommonObject Then
                    LV.Focus()
                    LVItemSelected()

                    m_LoggingGroupSelected = True
                    btnAddGroup.IsEnabled = True
                End If
                ' True is returned even when the new entry is not found in the refreshed list.
                Return True
            Else
                Return False
            End If

        Catch
            ' Any exception inside the outer block lands here and then falls through to the reset
            ' below.
            MessageBox.Show("Cannot Access " & OEM_Engine_Service, "Live Data Cloud Server Was Not Added", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try
        ' This reset is reached only after the catch above, because every path inside the Try
        ' returns earlier. It clears the group selection and the pending-change state.
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False

        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
        Return False


    End Function
#End Region

End Class
