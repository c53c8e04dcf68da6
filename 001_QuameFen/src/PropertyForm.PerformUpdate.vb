Imports System.IO
Imports ProtoBuf
Imports QuameFen.DB

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


    ''' <summary>
    ''' Runs the whole update in order: get and extract the Update zip, then get and extract the
    ''' FENREVEL zip, read both extracted payloads into byte arrays, send them over WCF in either
    ''' protobuf or the older argument form, and finally call UpdateFunction. Each stage stops the
    ''' method early on its first failure and reports through a helper object whose Finish method
    ''' runs on the UI thread.
    ''' </summary>
    Private Async Function PerformUpdateAsync(UpdateFTPFolder As String, UpdateDownload_FilePath As String, UpdateZipFilePath As String, OASFTPFolder As String, FENREVELDownload_FilePath As String, FENREVELZipFilePath As String, EngineZipSubDirectory As String, UpdateZipSubDirectory As String) As Task
        Dim bytes As Byte()
        Dim UpdateBytes As Byte()
        With Me
            ' DownloadInfo carries the two zip paths and a Result string shared by every stage; an
            ' empty Result means the stage succeeded, and any other text is the error to show.
            Dim DownloadInfo As New Downloading()
            DownloadInfo.Form = Me
            DownloadInfo.UpdateZipFilePath = UpdateZipFilePath
            DownloadInfo.FENREVELZipFilePath = FENREVELZipFilePath
            ' Result starts empty because the checks after each stage treat any non-empty text as
            ' a failure.
            DownloadInfo.Result = ""
            Try
                ' A zip already on disk is not downloaded again; ExtractZipFile works on the
                ' existing file, while a fresh download goes through ExtractUpdate instead.
                If Not System.IO.File.Exists(DownloadInfo.UpdateZipFilePath) Then
                    ' ConfigureAwait(False) lets the rest of the method continue off the UI
                    ' thread, so every later UI call goes through Dispatcher.Invoke.
                    Dim Result = Await Me.DownloadWithProgressAsync(UpdateDownload_FilePath, DownloadInfo.UpdateZipFilePath, AddressOf .UpdateDownloadProgress).ConfigureAwait(False)
                    If (Result <> "Success") Then
                        DownloadInfo.Result = "Error downloading latest FENREVEL Update application from server." & vbCrLf & Result
                        ' The partial zip is removed so that the File.Exists check above does not
                        ' reuse it as a finished download next time; a failed delete is ignored so
                        ' that the download error text is kept.
                        Try
                            If System.IO.File.Exists(DownloadInfo.UpdateZipFilePath) Then
                                File.Delete(DownloadInfo.UpdateZipFilePath)
                            End If
                        Catch

                        End Try
                    Else
                        ' Extraction runs on the thread pool, and the string it returns becomes
                        ' Result, where empty means success.
                        Dim t = Task.Run(AddressOf DownloadInfo.ExtractUpdate).ConfigureAwait(False)
                        DownloadInfo.Result = Await t
                    End If
                Else
                    Dim t = Task.Run(AddressOf DownloadInfo.ExtractZipFile).ConfigureAwait(False)
                    DownloadInfo.Result = Await t
                End If
                ' Any error text here stops the method before the FENREVEL zip is touched.
                If (DownloadInfo.Result <> "") Then
                    ' Dispatcher.Invoke is synchronous, so the error message is shown before Exit
                    ' Function returns.
                    Dispatcher.Invoke(
                        Sub()
                            DownloadInfo.FinishWithErrorMessage()
                        End Sub
                    )
                    Exit Function
                End If
                Dim ResultFENREVEL As String
                ' Same pattern as the Update zip: download only when the file is missing, and
                ' remove a failed download so it is not taken as a cached copy.
                If Not System.IO.File.Exists(DownloadInfo.FENREVELZipFilePath) Then
                    ResultFENREVEL = Await .DownloadWithProgressAsync(FENREVELDownload_FilePath, DownloadInfo.FENREVELZipFilePath, AddressOf .UpdateDownloadProgress).ConfigureAwait(False)
                    If (ResultFENREVEL <> "Success") Then
                        DownloadInfo.Result = "Error downloading latest FENREVEL version from server." & vbCrLf & ResultFENREVEL
                        Try
                            If System.IO.File.Exists(DownloadInfo.FENREVELZipFilePath) Then
                                File.Delete(DownloadInfo.FENREVELZipFilePath)
                            End If
                        Catch

                        End Try
                    Else

                        Dim t2 = Task.Run(AddressOf DownloadInfo.ExtractFENREVELZip).ConfigureAwait(False)
                        DownloadInfo.Result = Await t2
                    End If
                Else
                    Dim t2 = Task.Run(AddressOf DownloadInfo.ExtractFENREVELZipFile).ConfigureAwait(False)
                    DownloadInfo.Result = Await t2

                End If
                ' A failed FENREVEL step has its own message path, separate from the Update
                ' failure above.
                If (DownloadInfo.Result <> "") Then
                    Dispatcher.Invoke(
                        Sub()
                            DownloadInfo.FinishWithFENREVELErrorMessage()
                        End Sub
                    )
                    Exit Function
                End If
                ' Progress is reset to 0 before the long file reads start.
                .UpdateDownloadProgress("Reading downloaded files", 0)
                bytes = Nothing
                UpdateBytes = Nothing
                'FENREVEL exe and Update files are read in, set to byte arrays to be sent to LDC or service in either Update_Version Proto or just send them as an array.
                Try
                    ' The two reads run one after the other, FENREVEL first; if either throws, the
                    ' catch shows a file-read error and no upload is tried.
                    Dim tFENREVELBytes = Task.Run(AddressOf DownloadInfo.ReadFENREVELBytes).ConfigureAwait(False)
                    bytes = Await tFENREVELBytes

                    Dim tUpdateBytes = Task.Run(AddressOf DownloadInfo.ReadUpdateBytes).ConfigureAwait(False)
                    UpdateBytes = Await tUpdateBytes
                Catch ex As Exception
                    Dim DownloadInfoError As New DownloadingFinishWithError()
                    DownloadInfoError.Instance = DownloadInfo
                    DownloadInfoError.e = ex
                    Dispatcher.Invoke(Sub() DownloadInfoError.FinishWithFileReadErrorMessage())
                    Exit Function
                End Try

                ' The upload bar starts at 0 of 100 before either send path runs.
                .UpdateUploadProgress(0, 100)
                Try

                    Dim Params As New UploadParams()
                    Params.Instance = DownloadInfo
                    Params.NameAndPassword = ModuleNetworkConnect.GetUserAndPassword(.m_SelectedNetworkNode, .m_RemoteSCADAHostNameSelected)
                    Params.UserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(.m_SelectedNetworkNode)
                    ' Chooses the send format. For example, version 305 with UseProtobuf true goes
                    ' the protobuf way, and version 250 goes the older WCF call. Because VB's And
                    ' evaluates both sides, UseProtobuf is called even when the version is below
                    ' 300.
                    If .m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And .m_OPCWCF.UseProtobuf() Then
                        Dim protoparams As New ProtoType()
                        protoparams.Instance = Params
                        Dim Update_Version_Proto_Object As New Update_Version
                        Update_Version_Proto_Object.Version = 1
                        'Pre FENREVEL V3.1.1 versions, username and passwords were passed in with Update_Version_Proto_Object, FENREVEL 3.1.1 or better, pass in packet if LDCMode is set.
                        If .m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            Update_Version_Proto_Object.UserName = protoparams.Instance.NameAndPassword.User
                            Update_Version_Proto_Object.EncryptedPassword = protoparams.Instance.NameAndPassword.PasswordEncrypted
                        ElseIf (.m_RemoteSCADAHostNameSelected <> "") Then
                            'Pass an empty UserName in Update_Version_Proto_Object.
                            Update_Version_Proto_Object.UserName = ""
                            Update_Version_Proto_Object.EncryptedPassword = ABFunctions.ComputeABAsString(protoparams.Instance.NameAndPassword.User, protoparams.Instance.NameAndPassword.PasswordEncrypted)
                        End If

                        Update_Version_Proto_Object.FENREVELBytes = bytes
                        Update_Version_Proto_Object.UpdateBytes = UpdateBytes
                        Update_Version_Proto_Object.EngineZipSubDirectory = EngineZipSubDirectory
                        Update_Version_Proto_Object.UpdateZipSubDirectory = UpdateZipSubDirectory
                        ' Serialization has two layers: Update_Version becomes bytes, those bytes
                        ' go into FENREVELPacket.DataAsBytes, and the packet is serialized again
                        ' into NetStream.
                        Dim Update_Version_as_memstream As MemoryStream = New MemoryStream()
                        Serializer.Serialize(Update_Version_as_memstream, Update_Version_Proto_Object)
                        Dim Update_Version_Proto_as_bytes As Byte() = Update_Version_as_memstream.ToArray()
                        Dim NetMemoryStream As MemoryStream = New MemoryStream()
                        Dim PacketObject = New FENREVELPacket()
                        ' A selected remote host switches the packet to the V2 plugin version in
                        ' Remote_Request mode and names the host, so the request is routed to it.
                        If (.m_RemoteSCADAHostNameSelected <> "") Then
                            PacketObject.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            PacketObject.LDCMode = LDC_Handling_Modes.Remote_Request
                            PacketObject.LDCHost = .m_RemoteSCADAHostNameSelected
                        Else
                            PacketObject.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        PacketObject.CommandNumber = 18 'Update
                        PacketObject.DataAsBytes = Update_Version_Proto_as_bytes
                        Serializer.Serialize(NetMemoryStream, PacketObject)
                        protoparams.NetStream = NetMemoryStream.ToArray()
                        ' The reply bytes are deserialized as Result_And_ErrorString, and only its
                        ' Success flag decides whether the update continues.
                        Dim tUpdateProto = Task.Run(AddressOf protoparams.SendProtoOverWCF).ConfigureAwait(False)
                        Dim bytesResultFENREVELBytes As Byte() = Await tUpdateProto
                        Dim bytesResultFENREVEL As MemoryStream = New MemoryStream(bytesResultFENREVELBytes)
                        protoparams.ProtoResult = Serializer.Deserialize(Of Result_And_ErrorString)(bytesResultFENREVEL)
                        If (protoparams.ProtoResult.Success = False) Then
                            Dispatcher.Invoke(
                                Sub()
                                    protoparams.FinishWithErrorMessage()
                                End Sub
                                )
                            Exit Function
                        End If
                    Else
                        ' The older path sends positional arguments in place of a proto object:
                        ' version 1, FENREVEL bytes, Update bytes, then the engine and update
                        ' subdirectories, in the same order as the proto fields.
                        Dim OldParams As New UpdateOldParams()
                        OldParams.Instance = Params
                        ' CreateUpDateObject must touch the form, so it runs on the UI thread and
                        ' finishes before the send starts.
                        Dispatcher.Invoke(
                            Sub()
                                .CreateUpDateObject()
                            End Sub
                            )
                        ' Result is cleared so that a Nothing left after the call can be read as a
                        ' failed call, which is then reported as a likely missing entry point.
                        OldParams.Result = Nothing
                        OldParams.methodargs = New Object() {1, bytes, UpdateBytes, EngineZipSubDirectory, UpdateZipSubDirectory}
                        Dim taskOld = Task.Run(AddressOf OldParams.SendUpdateOverWCFOld).ConfigureAwait(False)
                        Await taskOld
                        If (OldParams.Result Is Nothing) Then
                            Dispatcher.Invoke(
                                Sub()
                                    .HideMe()
                                End Sub
                            )
                            Dispatcher.Invoke(
                                Sub()
                                    .NoBackupDialogsEvent(PropertyForm.MessageType.UpdateFailed, "Error updating, probably Entry point not found", "")
                                End Sub
                            )
                            Exit Function
                        End If
                        ' A non-null Result must hold "Success" in its first element; any other
                        ' value goes to the old-version error message.
                        If (OldParams.Result(0) <> "Success") Then
                            Dispatcher.Invoke(
                                Sub()
                                    OldParams.FinishWithErrorMessageOldVersion()
                                End Sub
                            )
                            Exit Function
                        End If
                    End If
                    ' UpdateFunction is reached only when the chosen send path reported success.
                    Dispatcher.Invoke(Sub() .UpdateFunction())
                Catch ex As Exception
                    ' Exceptions thrown while building or sending the update hide the form and
                    ' then show the error, in that order.
                    Dim OldParams2 As New OldParamsType()
                    OldParams2.Instance = DownloadInfo
                    OldParams2.e = ex
                    Dispatcher.Invoke(
                        Sub()
                            .HideMe()
                        End Sub
                    )
                    Dispatcher.Invoke(
                        Sub()
                            OldParams2.FinishWithErrorMessage()
                        End Sub
                    )
                End Try

            Catch ex As Exception
                ' Catches failures from the download and extract stages that the inner handlers do
                ' not cover.
                Dim DownloadInfoTrap As New DownloadingTrap()
                DownloadInfoTrap.Instance = DownloadInfo
                DownloadInfoTrap.e = ex
                Dispatcher.Invoke(
                    Sub()
                        DownloadInfoTrap.FinishWithExceptionErrorMessage()
                    End Sub
                )

            End Try
        End With
    End Function


    ''' <summary>
    ''' Returns the same array object it is given, typed as Object, after a thread-pool hop; no
    ''' element is copied or converted.
    ''' </summary>
    Public Async Function AsyncByteConvert(LocalArrayData As Object()) As Task(Of Object)
        Return Await Task.Run(
            Function()
                Dim inAppArray As Object()
                inAppArray = LocalArrayData
                Return inAppArray
            End Function
            )
    End Function
End Class
