' Moves option settings and OPC server fail-over pairs between CSV files and the selected engine
' service. The options import reads a CSV file into a string array and sends it to the service
' unparsed. The options export asks the service for the options and writes the first two strings
' it returns to a file. Both options paths need m_OPCWCF set, take credentials from
' GetUserAndPassword and GetNetworkUserAndPassword, and pick one of three request forms from
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, m_OPCWCF.UseProtobuf and
' m_RemoteSCADAHostNameSelected. The fail-over click handlers only choose a file:
' CSVImportFailOvers parses Primary and Backup columns and hands each pair to the control stored
' in m_controls under the property name, and CSVExportFailOvers writes the two parallel arrays of
' a property value as comma-separated rows.
Imports FENREVEL_DriverLibrary
Imports System.Windows
Imports System.IO
Imports OPCProAgentSupport
Imports System.Net.NetworkInformation
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.CodeDom.Compiler
Imports System.Runtime.InteropServices
Imports bcParser
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.Reflection
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports System.ComponentModel.Design
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports System.ComponentModel.Design.Serialization

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Reads every non-blank line of a chosen CSV file, sends the lines unparsed to the engine
    ''' service as one string array, and reports the reply. The reply is a string array whose first
    ''' element is "Success"; otherwise its second element holds the error text.
    ''' </summary>
    Private Sub ImportCSVOptionsConfiguration()
        ' Without a service connection there is nothing to send to, so no file dialog is shown.
        If (m_OPCWCF Is Nothing) Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim objReader As System.IO.StreamReader

        Dim strLine As String
        Dim fileName As String

        Dim fileDialog As New Microsoft.Win32.OpenFileDialog

        fileDialog.Filter = "Text documents (.csv)|*.csv"

        Dim outputStrs() As String

        Dim FailOutReadCount As Integer
        Dim response As String()

        ' ShowDialog returns a nullable Boolean, and .Value is True only when the user confirmed a
        ' file.
        If fileDialog.ShowDialog().Value Then

            If fileDialog.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            fileName = fileDialog.FileName

            'Try and Open and read the CSV File
            'If it is already open in Excel Caught by the Try statement
            FailOutReadCount = 0

            ' bSuccess turns True once the file is open and its first line has been read. It
            ' decides whether the catch below shows a message.
            Dim bSuccess As Boolean = False
            Try
                objReader = New System.IO.StreamReader(fileName)


                ' The first line, normally the header, is stored at index 0 even when it is blank.
                ' Later lines are stored only when non-blank, so FailOutReadCount ends as the
                ' index of the last stored line. Example: a header, a blank line and two data rows
                ' give outputStrs a length of 3 and FailOutReadCount 2.
                strLine = objReader.ReadLine
                ReDim Preserve outputStrs(FailOutReadCount)
                outputStrs(FailOutReadCount) = strLine
                bSuccess = True
                Do While Not strLine Is Nothing

                    strLine = objReader.ReadLine

                    If (Not strLine Is Nothing) AndAlso (strLine.Length > 0) Then

                        FailOutReadCount = FailOutReadCount + 1

                        ReDim Preserve outputStrs(FailOutReadCount)
                        outputStrs(FailOutReadCount) = strLine

                    End If
                Loop

                objReader.Close()

            Catch ex As Exception
                ' A failure after the first line shows no message. The lines read up to that point
                ' are still sent below if there are at least two.
                If bSuccess = False Then
                    MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbCrLf & "Exception: " & ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                ' objReader is Nothing when the constructor itself failed, and the inner Try
                ' swallows the error from closing it.
                Try
                    objReader.Close()
                Catch exx As Exception

                End Try
            End Try

            ' At least one non-blank line after the header is needed. A header-only or empty file
            ' ends here with no request and no message.
            If FailOutReadCount >= 1 Then
                ' Below this version value no request is made and response stays Nothing, which
                ' leads to the import error message below.
                If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                    Dim clsUserAndPassword As ClassUserAndPassword
                    Dim clsUserAndPasswordNet As ClassUserAndPassword


                    ' Two credential pairs are used. The user pair goes inside the request body,
                    ' and the network pair is passed to the transport call on the protobuf path
                    ' only.
                    clsUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    clsUserAndPasswordNet = GetNetworkUserAndPassword(m_SelectedNetworkNode)


                    ' Any exception while building or sending the request marks the connection
                    ' offline and leaves response Nothing, so the error message below is shown.
                    Try

                        ' And does not short-circuit, so UseProtobuf is read in every case. The
                        ' protobuf form needs both the version condition and UseProtobuf.
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf) Then
                            Dim csv As New CSV_Import
                            csv.Version = 1
                            ' Below 311 the plain user name and encrypted password go into the
                            ' message. From 311 on, a remote host gets an empty user name and the
                            ' ComputeABAsString value. A local target gets neither field; instead
                            ' the whole inner message is passed through ConfigPack further down.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                csv.UserName = clsUserAndPassword.User
                                csv.EncryptedPassword = clsUserAndPassword.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    csv.UserName = ""
                                    csv.EncryptedPassword = ComputeABAsString(clsUserAndPassword.User, clsUserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            ' The lines go in exactly as read, header at index 0 included.
                            csv.Strings = outputStrs
                            Dim stream As New System.IO.MemoryStream
                            ' The inner message is serialized first, and its bytes become the
                            ' payload of the outer FENREVELPacket.
                            ProtoBuf.Serializer.Serialize(Of CSV_Import)(stream, csv)
                            Dim arr_Inner_Bytes() As Byte
                            arr_Inner_Bytes = stream.ToArray

                            Dim stream2 As New System.IO.MemoryStream
                            Dim fenrevelP As New FENREVELPacket
                            ' A non-empty host name routes the packet to the remote host plugin as
                            ' a remote request. An empty one targets the main plugin.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                fenrevelP.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                fenrevelP.LDCMode = LDC_Handling_Modes.Remote_Request
                                fenrevelP.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                fenrevelP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 1202 is used only for a local target from 311 on, the same
                            ' case that packs the payload with ConfigPack. Every other protobuf
                            ' case sends 202.
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) AndAlso (m_RemoteSCADAHostNameSelected = "") Then
                                fenrevelP.CommandNumber = 1202
                            Else
                                fenrevelP.CommandNumber = 202
                            End If
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                Dim usepassword As String
                                usepassword = ComputeABAsString(clsUserAndPassword.User, clsUserAndPassword.PasswordEncrypted)
                                ' ConfigPack gets the ComputeABAsString value and
                                ' m_OPCWCF.BaseInstanceID and replaces the serialized inner bytes.
                                ' It has to run after the inner serialization and before
                                ' DataAsBytes is assigned.
                                arr_Inner_Bytes = ConfigPack(usepassword, m_OPCWCF.BaseInstanceID, arr_Inner_Bytes)
                            End If
                            fenrevelP.DataAsBytes = arr_Inner_Bytes

                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(stream2, fenrevelP)
                            Dim arr_Bytes() As Byte
                            arr_Bytes = stream2.ToArray
                            Dim str_out_Bytes() As Byte
                            ' The last argument tells the transport call whether a remote host is
                            ' targeted. The reply bytes are read back as a protobuf String array.
                            str_out_Bytes = m_OPCWCF.SecureFENREVELProtobuf(arr_Bytes, clsUserAndPasswordNet.User, clsUserAndPasswordNet.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            response = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(str_out_Bytes))

                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            ' Older or non-protobuf services take a ClassByteConvert-encoded
                            ' Object array that names the operation. This remote form puts the
                            ' host name ahead of the operation name. The inner array of user,
                            ' encrypted password and lines is the same in both legacy forms.
                            response =
                                            ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1,
                                                                                                                          m_RemoteSCADAHostNameSelected, "",
                                                                                                                          "SecureCSVImportOptions",
                                                                                                                          New Object() {1, clsUserAndPassword.User,
                                                                                                                                        clsUserAndPassword.PasswordEncrypted,
                                                                                                                                        outputStrs}})))
                        Else
                            ' Local legacy form: the same operation name and inner array, without
                            ' the host routing prefix.
                            response =
                            ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1,
                                                                                                                      "SecureCSVImportOptions",
                                                                                                                      New Object() {1,
                                                                                                                                    clsUserAndPassword.User,
                                                                                                                                    clsUserAndPassword.PasswordEncrypted,
                                                                                                                                    outputStrs}})))
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                End If

                ' response is Nothing when the version gate skipped the request or the call threw.
                If response Is Nothing Then
                    MessageBox.Show("Error Importing Options Configuration", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                ' SecureGetOptions is called only after a successful import, and before the
                ' confirmation is shown.
                If response(0) = "Success" Then
                    SecureGetOptions()

                    MessageBox.Show("Successful", "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    MessageBox.Show(response(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)

                End If

            End If

        End If
    End Sub


    ''' <summary>
    ''' Asks the engine service for the current options in CSV form and writes the returned header
    ''' and value lines to a chosen file. A service version below 260 is refused before any dialog
    ''' opens.
    ''' </summary>
    Private Sub ExportCSVOptions()

        If (m_OPCWCF Is Nothing) Then
            MessageBox.Show("Must Select " + OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        Else
            ' Export needs a higher service version than import, and older services are turned
            ' away here.
            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 260) Then
                MessageBox.Show("Update " + OEM_Engine_Service + " to support Options CSV Export.", "Error",
                                MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        Dim objSw As StreamWriter
        Dim outputStrs() As Object

        Dim fileName As String

        Dim fileDialog As New Microsoft.Win32.SaveFileDialog

        fileDialog.Filter = "Text documents (.csv)|*.csv"
        fileDialog.FileName = ""
        If fileDialog.ShowDialog().Value Then

            If fileDialog.FileName = "" Then
                MessageBox.Show("File Name must be specified To Export Configuration", "No File Selected",
                                MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' The outer Try reports any other failure, such as indexing a short reply, as an
            ' export error.
            Try
                fileName = fileDialog.FileName

                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 260) Then

                    Dim clsUserAndPassword As ClassUserAndPassword
                    Dim clsUserAndPasswordNet As ClassUserAndPassword


                    ' The credentials are taken the same way as in the import. The network pair is
                    ' used only by the protobuf transport call.
                    clsUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    clsUserAndPasswordNet = GetNetworkUserAndPassword(m_SelectedNetworkNode)

                    Try
                        ' The protobuf form is chosen as in the import: the version is at least
                        ' 300 and UseProtobuf is set.
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf) Then
                            Dim getopt As New Get_Options
                            getopt.Version = 1
                            ' Credentials follow the import's rule. Below 311 they are sent plain.
                            ' From 311 on, a remote host gets an empty user and the
                            ' ComputeABAsString value, and a local target gets neither.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                getopt.UserName = clsUserAndPassword.User
                                getopt.EncryptedPassword = clsUserAndPassword.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    getopt.UserName = ""
                                    getopt.EncryptedPassword = ComputeABAsString(clsUserAndPassword.User, clsUserAndPassword.PasswordEncrypted)
                                End If
                            End If
                            getopt.ConvertPropertiesVersion = 1
                            Dim stream As New System.IO.MemoryStream
                            ProtoBuf.Serializer.Serialize(Of Get_Options)(stream, getopt)
                            Dim arr_Inner_Bytes() As Byte
                            arr_Inner_Bytes = stream.ToArray

                            Dim stream2 As New System.IO.MemoryStream
                            Dim fenrevelP As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                fenrevelP.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                fenrevelP.LDCMode = LDC_Handling_Modes.Remote_Request
                                fenrevelP.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                fenrevelP.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Export always uses command 199 and never packs the request. Only the
                            ' reply is unpacked.
                            fenrevelP.CommandNumber = 199
                            fenrevelP.DataAsBytes = arr_Inner_Bytes

                            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(stream2, fenrevelP)
                            Dim arr_Bytes() As Byte
                            arr_Bytes = stream2.ToArray
                            Dim str_out_Bytes() As Byte
                            str_out_Bytes = m_OPCWCF.SecureFENREVELProtobuf(arr_Bytes, clsUserAndPasswordNet.User, clsUserAndPasswordNet.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ' errFromPacket keeps a reply that failed to unpack from being
                            ' deserialized.
                            Dim errFromPacket As Boolean = False

                            ' From 311 on, the reply goes through ConfigUnPack. The first argument
                            ' is always the ComputeABAsString value. The second is that same value
                            ' for a remote host and m_OPCWCF.BaseInstanceID for a local one.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                Dim usepassword As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    usepassword = ComputeABAsString(clsUserAndPassword.User, clsUserAndPassword.PasswordEncrypted)
                                Else
                                    usepassword = m_OPCWCF.BaseInstanceID
                                End If
                                Try
                                    str_out_Bytes = ConfigUnPack(ComputeABAsString(clsUserAndPassword.User, clsUserAndPassword.PasswordEncrypted), usepassword, str_out_Bytes)
                                Catch ex As Exception
                                    ' A failed unpack is turned into a reply shaped like a service
                                    ' error, so the message below shows "Network Error".
                                    ReDim outputStrs(1)
                                    outputStrs(0) = "Error"
                                    outputStrs(1) = "Network Error"
                                    errFromPacket = True
                                End Try
                            End If
                            If (errFromPacket = False) Then
                                ' The String array is copied into the Object array, so all three
                                ' request forms leave their reply in outputStrs. A Nothing result
                                ' leaves outputStrs Nothing, which ends in the export error
                                ' message.
                                Dim properties As String() = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(str_out_Bytes))
                                If properties IsNot Nothing Then
                                    ReDim outputStrs(properties.Length - 1)
                                    properties.CopyTo(outputStrs, 0)
                                End If
                            End If
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            ' The legacy forms return an Object array directly. As in the import,
                            ' the remote form carries the host name ahead of the operation name.
                            outputStrs = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(
                                                                       ClassByteConvert.ToByte(New Object() {2, 1,
                                                                                                             m_RemoteSCADAHostNameSelected, "",
                                                                                                             "SecureCSVExportOptions",
                                                                                                             New Object() {
                                                                                                                 1,
                                                                                                                 clsUserAndPassword.User, clsUserAndPassword.PasswordEncrypted
                                                                                                             }})))
                        Else
                            outputStrs = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(
                                                                       ClassByteConvert.ToByte(New Object() {1,
                                                                                                             "SecureCSVExportOptions",
                                                                                                             New Object() {
                                                                                                                 1,
                                                                                                                 clsUserAndPassword.User,
                                                                                                                 clsUserAndPassword.PasswordEncrypted
                                                                                                             }})))
                        End If
                    Catch ex As Exception
                        ' On failure outputStrs stays Nothing, and the check below reports it.
                        SetAsOffline()
                    End Try
                End If
                ' Both halves of the Or reduce to outputStrs being Nothing, whatever the version.
                If ((Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 260) And (outputStrs Is Nothing)) Or
                   ((Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 260) And (outputStrs Is Nothing)) Then
                    MessageBox.Show("Error obtaining Options For Export", "Error", MessageBoxButton.OK,
                                    MessageBoxImage.Error)

                    Exit Sub
                End If
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 260) Then
                    ' In a successful reply, index 1 and index 2 become the file's first and
                    ' second lines. Anything past index 2 is not written.
                    If outputStrs(0).ToString = "Success" Then

                        Try
                            ' The file is created or overwritten only once the reply is known to
                            ' be a success, so a failed request leaves an existing file untouched.
                            objSw = New StreamWriter(fileName)
                            Dim strLine1 As String
                            Dim strline As String
                            strLine1 = outputStrs(1).ToString
                            strline = outputStrs(2).ToString

                            objSw.WriteLine(strLine1)
                            objSw.WriteLine(strline)
                            objSw.Close()

                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            ' objSw is Nothing when the constructor threw, and that close error is
                            ' ignored.
                            Try
                                objSw.Close()
                            Catch exx As Exception

                            End Try

                        End Try
                    Else
                        ' On failure, index 1 holds the text shown, including the "Network Error"
                        ' set when unpacking failed.
                        MessageBox.Show(outputStrs(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show("Error obtaining Options For Export" & vbCrLf & "Exception: " & ex.Message, "Error",
                                MessageBoxButton.OK, MessageBoxImage.Error)

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Click handler; Sender must be a FENREVELProp. It acts only for OPCServerFailOver
    ''' properties. The property name is the key used to find the control that receives the
    ''' imported pairs.
    ''' </summary>
    Private Sub CSVImportOPCServerFailOver(ByVal Sender As Object, ByVal e As RoutedEventArgs)
        Dim objProp As FENREVELProp

        If (m_OPCWCF Is Nothing) Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", OEM_Engine_Service & " Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        objProp = New FENREVELProp
        objProp = Sender

        Dim ControlName As String

        Dim fileDialog As New Microsoft.Win32.OpenFileDialog

        fileDialog.Filter = "Text documents (.csv)|*.csv"
        ControlName = objProp.Prop.PropName
        ' For any other input type the click does nothing and no dialog appears.
        If objProp.Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.OPCServerFailOver Then
            Dim FileNameToRead As String
            If fileDialog.ShowDialog().Value Then
                If fileDialog.FileName = "" Then
                    MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected",
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                FileNameToRead = fileDialog.FileName


                ' Only the property name is passed. CSVImportFailOvers uses it to find the target
                ' in m_controls.
                CSVImportFailOvers(FileNameToRead, ControlName)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Parses a CSV file with Primary and Backup header columns and adds one OPCServerFailOver per
    ''' non-blank data row to the control keyed by ControlName. Each pair is added as soon as its
    ''' row is parsed. A row that fails validation stops the import, but pairs already added stay.
    ''' </summary>
    Private Sub CSVImportFailOvers(FileNameToRead As String, ControlName As String)

        Dim objReader As System.IO.StreamReader
        ' The column indexes stay -1 until the header names them, and -1 is the not-found test
        ' below.
        Dim primaryCol As Integer = -1
        Dim BackupCol As Integer = -1
        ' An empty file name does nothing.
        If FileNameToRead <> "" Then
            Dim strLine As String

            Dim Primary As String
            Dim Backup As String

            'Try and Open and read the CSV File
            'If it is already open in Excel Caught by the Try statement
            Dim fo As Integer = 0
            ' fo counts header fields as they are scanned. foFound counts how many are titled
            ' Primary or Backup, and later decides whether a trailing separator yields an empty
            ' last field.
            Dim foFound As Integer = 0
            Try
                objReader = New System.IO.StreamReader(FileNameToRead)

                ' An empty file leaves strLine Nothing, so IndexOf throws and the outer Catch
                ' ends the import with an error message.
                strLine = objReader.ReadLine
                Dim strlinetemp As String
                strlinetemp = strLine
                Dim pos As Integer
                Dim separator As String = ","
                ' The separator is the character right after the first "Primary" in the header,
                ' and a comma otherwise. Example: in "Primary;Backup", "Primary" starts at 0, so
                ' the character at 7, a semicolon, becomes the separator. In "Backup,Primary"
                ' nothing follows "Primary", so the comma stays.
                pos = strlinetemp.IndexOf("Primary")
                If (pos >= 0) AndAlso (strlinetemp.Length > pos + "Primary".Length) Then

                    separator = strlinetemp.Substring(pos + "Primary".Length, 1)
                End If
                ' Titles are compared after trimming and are case-sensitive. When a title repeats,
                ' the last such column wins, while foFound counts each one.
                For Each colTitle As String In strlinetemp.Split(separator)
                    strlinetemp = colTitle.Trim

                    If strlinetemp = "Primary" Then

                        primaryCol = fo
                        foFound = foFound + 1
                    ElseIf strlinetemp = "Backup" Then
                        BackupCol = fo
                        foFound = foFound + 1

                    End If
                    fo = fo + 1
                Next
                ' Both columns are required. If either is missing, the file is closed and the
                ' import ends before any row is read.
                If primaryCol < 0 Then
                    MessageBox.Show("CSV Import missing Primary Column", "No Primary Column Found",
                                            MessageBoxButton.OK, MessageBoxImage.Error)
                    Try
                        objReader.Close()
                    Catch ex As Exception
                    End Try

                    Exit Sub
                End If
                If BackupCol < 0 Then
                    MessageBox.Show("CSV Import missing Backup Column", "No Backup Column Found",
                                            MessageBoxButton.OK, MessageBoxImage.Error)
                    Try
                        objReader.Close()
                    Catch ex As Exception
                    End Try

                    Exit Sub
                End If
                ' strElems1 is cleared and reused for each row and holds that row's parsed fields.
                Dim strElems1 As New ArrayList
                ' The loop condition tests the line read in the previous pass, so reading stops
                ' after ReadLine returns Nothing. Blank lines are skipped.
                Do While Not strLine Is Nothing

                    strLine = objReader.ReadLine

                    If (Not strLine Is Nothing) AndAlso (strLine.Length > 0) Then
                        Dim strElems As String = strLine
                        strElems1.Clear()
                        Dim lenElem As Integer
                        lenElem = strElems.Length
                        Dim strOneElem As String
                        strOneElem = ""
                        If lenElem > 0 Then
                            Dim inquote As New Boolean
                            inquote = False
                            ' Any exception while scanning is swallowed, and strElems1 keeps the
                            ' fields found before it.
                            Try
                                Dim i As Integer
                                ' The row is scanned by hand so that a separator inside double
                                ' quotes stays part of the field. A separator ends the current
                                ' field. When a quote follows the separator, or the row opens with
                                ' a quote, the inner loop copies the quoted text. Example: "x,y",b
                                ' yields the fields x,y and b.
                                For i = 0 To lenElem - 1
                                    ' A quote at index 0 is handled like a separator before the
                                    ' first field, and no empty field is added for it.
                                    If strElems(i) = separator Or (i = 0 And strElems(i) = ControlChars.Quote) Then
                                        If (i > 0) And (Not inquote) Then strElems1.Add(strOneElem.Trim)
                                        inquote = False
                                        strOneElem = ""
                                        ' Quoted text is read only when at least two more
                                        ' characters follow. Otherwise the else branch handles the
                                        ' end of the row.
                                        If i + 2 < lenElem Then
                                            If (i > 0 And strElems(i + 1) = ControlChars.Quote) Or i = 0 Then
                                                ' Moves to the first character inside the quotes:
                                                ' one step from an opening quote at index 0, two
                                                ' steps from a separator followed by a quote.
                                                If i = 0 Then
                                                    i = i + 1
                                                Else
                                                    i = i + 2
                                                End If
                                                Dim iInnerCount As Integer
                                                ' iInnerCount starts at 1 for the opening quote, so
                                                ' an even count means the quotes are balanced. Only
                                                ' a quote with an even count that is followed by the
                                                ' separator closes the field. A doubled quote is
                                                ' copied once and its second half skipped through
                                                ' lastquote. Example: "x""y",b gives the field x"y.
                                                iInnerCount = 1
                                                Dim lastquote As New Boolean
                                                lastquote = False
                                                Dim j As Integer
                                                For j = i To lenElem - 1
                                                    If strElems(j) = ControlChars.Quote Then
                                                        iInnerCount = iInnerCount + 1
                                                        ' A quote as the row's last character closes the
                                                        ' field and stores it at once, leaving strOneElem
                                                        ' empty for the final check.
                                                        If j = lenElem - 1 Then
                                                            strElems1.Add(strOneElem.Trim)
                                                            strOneElem = ""
                                                            i = j
                                                            Exit For
                                                        End If
                                                        ' i is left on the closing quote. The outer loop's
                                                        ' Next moves it onto the separator, which then
                                                        ' stores the field.
                                                        If strElems(j + 1) = separator And (iInnerCount Mod 2 = 0) Then
                                                            i = j
                                                            Exit For
                                                        End If
                                                    End If
                                                    If lastquote Then
                                                        lastquote = False
                                                    Else
                                                        strOneElem = strOneElem & strElems(j)
                                                        ' And does not short-circuit, so strElems(j + 1) is
                                                        ' read even for a character that is not a quote. At
                                                        ' the last character this throws, and the catch only
                                                        ' sets lastquote after the character was already
                                                        ' appended.
                                                        Try
                                                            If strElems(j) = ControlChars.Quote And strElems(j + 1) = ControlChars.Quote Then
                                                                lastquote = True
                                                            End If
                                                        Catch ex As Exception
                                                            'did not find the character after last double quoted character
                                                            lastquote = True
                                                        End Try
                                                    End If
                                                Next
                                                ' When the inner loop reached the end of the row,
                                                ' the outer loop resumes past it and ends.
                                                If j >= lenElem - 1 Then
                                                    i = j
                                                End If
                                            End If
                                        Else
                                            ' A trailing separator adds an empty last field only
                                            ' when exactly one field is still missing against
                                            ' foFound. Example: with two titled columns, "a,"
                                            ' gives a and then an empty field, which fails the
                                            ' Backup check below.
                                            If i = lenElem - 1 AndAlso strOneElem.Length = 0 AndAlso strElems1.Count = foFound - 1 Then
                                                If strElems(i) = separator Then
                                                    strElems1.Add(strOneElem.Trim)
                                                    strOneElem = ""
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Outside quoted text, a quote next to a separator, or at
                                        ' the first or last position, is dropped. Every other
                                        ' character is appended to the current field.
                                        If i > 0 And i < lenElem - 1 Then
                                            If Not ((strElems(i - 1) = separator Or strElems(i + 1) = separator) And
                                                        strElems(i) = ControlChars.Quote) Then
                                                strOneElem = strOneElem & strElems(i)
                                            End If
                                        Else
                                            If strElems(i) <> ControlChars.Quote Then
                                                strOneElem = strOneElem & strElems(i)
                                            End If
                                        End If
                                    End If
                                Next
                                ' Any text left at the end of the row becomes the last field.
                                If strOneElem.Length > 0 Then
                                    strElems1.Add(strOneElem.Trim)
                                    strOneElem = ""
                                End If
                            Catch ex As Exception

                            End Try

                        End If

                        ' The header positions index the parsed row. A row with fewer fields
                        ' throws here, and the outer Catch closes the file and shows the error.
                        ' Pairs from earlier rows stay added and later rows are skipped.
                        Primary = strElems1(primaryCol)

                        ' An empty Primary closes the file and stops the import at this row.
                        If Primary = "" Then
                            MessageBox.Show("Must Enter a Primary Classic OPC DA Server", "Invalid",
                                                  MessageBoxButton.OK, MessageBoxImage.Error)
                            Try
                                objReader.Close()
                            Catch ex As Exception
                            End Try
                            Exit Sub
                        End If
                        Backup = ""
                        If BackupCol > -1 Then
                            Backup = strElems1(BackupCol)
                        End If


                        ' Backup is required like Primary, so an empty one also closes the file
                        ' and stops the import.
                        If Backup = "" Then
                            MessageBox.Show("Must Enter a Backup Classic OPC DA Server", "Invalid",
                                  MessageBoxButton.OK, MessageBoxImage.Error)
                            Try
                                objReader.Close()
                            Catch ex As Exception
                            End Try
                            Exit Sub
                        End If

                        ' Each row's pair becomes its own OPCServerFailOver.
                        Dim fc As OPCServerFailOver
                        fc = New OPCServerFailOver(Primary, Backup)

                        ' ControlName must be a key of m_controls; a missing key throws and
                        ' the outer Catch ends the import with an error message.
                        m_controls(ControlName).AddOPCServerFailOvers(fc)
                    End If

                Loop

                ' This close is reached only after every row was added without error.
                objReader.Close()


            Catch ex As Exception
                ' The reader is Nothing if opening failed, and that close error is ignored before
                ' the message is shown.
                Try
                    objReader.Close()
                Catch exx As Exception

                End Try
                MessageBox.Show("Error with CSV Import" & vbNewLine & ex.Message, "Error with CSV Import", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Lets the user choose a target file for a property's fail-over list and writes the list with
    ''' CSVExportFailOvers. Sender is used late-bound. GetProp supplies the property whose value is
    ''' written, and Sender.Prop supplies the input type that is checked.
    ''' </summary>
    Private Sub CSVExportOPCServerFailOver(ByVal Sender As Object, ByVal e As RoutedEventArgs)
        Dim objProp As FENREVEL_DriverLibrary.ClassProperty

        objProp = New FENREVEL_DriverLibrary.ClassProperty

        objProp = Sender.GetProp

        Dim FileNameToSave As String

        Dim fileDialog As New Microsoft.Win32.SaveFileDialog
        fileDialog.FileName = ""
        fileDialog.Filter = "CSV Files | *.csv"

        fileDialog.FileName = ""

        If fileDialog.ShowDialog().Value Then
            If fileDialog.FileName = "" Then
                MessageBox.Show("File Name must be specified To Export Configuration", "No File Selected",
                                MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            FileNameToSave = fileDialog.FileName

            ' The type check comes after the dialog. For other input types a file name is chosen,
            ' but nothing is written.
            If Sender.Prop.PropInputType = FENREVEL_DriverLibrary.ClassProperty.ePropInputType.OPCServerFailOver Then
                CSVExportFailOvers(FileNameToSave, objProp.PropValue)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Writes a Primary,Backup header and then one row for each index of the two parallel arrays in
    ''' PropValue. Index 0 of PropValue holds the primaries and index 1 the backups, and each row
    ''' joins the same index from both.
    ''' </summary>
    Private Sub CSVExportFailOvers(FileNameToSave As String, PropValue As Object)

        Dim objSw As StreamWriter

        If FileNameToSave <> "" Then

            Dim strlineheader As String
            Dim primaryRow() As String
            Dim BackupRow() As String

            'Try to write to the file name that was specified
            Try
                ' The comma right after "Primary" is the separator CSVImportFailOvers reads back
                ' from such a header.
                strlineheader = "Primary" & "," & "Backup"


                objSw = New StreamWriter(FileNameToSave)

                objSw.WriteLine(strlineheader)
                Dim strLine As String
                ' PropValue is indexed late-bound. The file already exists at this point, so a
                ' failure here leaves it with only the header.
                primaryRow = PropValue(0)
                BackupRow = PropValue(1)
                ' With no primaries, only the header is written. The number of rows follows the
                ' primary array, so a shorter backup array throws and the catch reports the export
                ' as aborted.
                If primaryRow IsNot Nothing Then

                    For i As Integer = 0 To primaryRow.Length - 1
                        strLine = FullConvertForExcelForceString(primaryRow(i))
                        strLine = strLine + "," + FullConvertForExcelForceString(BackupRow(i))

                        objSw.WriteLine(strLine)
                    Next
                End If
                objSw.Close()
            Catch ex As Exception
                ' objSw is Nothing when the file could not be created, and that close error is
                ' ignored.
                Try
                    objSw.Close()
                Catch exx As Exception

                End Try


                MessageBox.Show("One or more of the Fields did Not export properly", "CSV Export Aborted",
                                MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub


End Class
