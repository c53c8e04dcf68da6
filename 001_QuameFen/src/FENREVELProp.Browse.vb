' Handles the browse button of a property editor control, choosing an editing path by the bound
' property's input type and writing the chosen value back. Each editing case opens a picker: a tag
' or group chooser, an OPC item, a JSON editor, a file or folder dialog, the calc editor, an OPC
' UA endpoint list and others. Only when the picked value is non-empty and differs from the
' current one does it update tbPropValue and PropValue, raise PropValueChanged and set HasChanged.
' The file, directory and endpoint cases read connection state from the enclosing PropertyForm and
' may send protobuf-serialized requests through its m_OPCWCF connection. Button-style input types
' edit nothing and only raise a matching event for the host.
Imports System.Windows.Controls.Primitives
Imports System.IO
Imports System.IO.Compression
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Xml
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq
Imports Xceed.Wpf.Toolkit
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports System.Windows.Documents
Imports System.Windows.Controls

Partial Public Class FENREVELProp
	Inherits System.Windows.Controls.Control

	''' <summary>
	''' Runs once per click, and each Case is independent. Most cases end with the same order: text
	''' box, PropValue, PropValueChanged, HasChanged. Because of that order, PropValueChanged
	''' handlers already see the new value in both the text box and the property.
	''' </summary>
	Private Sub btnBrowse_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnBrowse.Click
		Select Case m_Prop.PropInputType
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.Tag
				Dim aParentInPropertyForm As PropertyForm
				Dim aParentInOneClickDataLog As OneClickDataLog
				' The OneClickDataLog ancestor is checked first. A PropertyForm is looked up only
				' when it is absent, so a control that sits in neither must not reach the
				' ConfigurationType read below.
				aParentInOneClickDataLog = FindParent(Of OneClickDataLog)(Me)
				Dim aValue As String
				If aParentInOneClickDataLog Is Nothing Then
					aParentInPropertyForm = FindParent(Of PropertyForm)(Me)
					Dim theConfigType As PropertyForm.ConfigType = aParentInPropertyForm.ConfigurationType
					' Every configuration type, including any not listed, calls GetTag, so the
					' result does not depend on which branch runs.
					Select Case theConfigType
						Case PropertyForm.ConfigType.Tags
							aValue = GetTag()
						Case PropertyForm.ConfigType.DataLogging
							aValue = GetTag()
						Case PropertyForm.ConfigType.AlarmLogging
							aValue = GetTag()
						Case PropertyForm.ConfigType.AlarmNotification
							aValue = GetTag()
						Case PropertyForm.ConfigType.Reports
							aValue = GetTag()
						Case Else
							aValue = GetTag()
					End Select
				Else
					'This is for one click datalog
					aValue = GetTag()
				End If
				' An empty result or a value equal to the current PropValue ends the handler
				' without raising PropValueChanged or marking the control changed.
				If aValue = "" OrElse m_Prop.PropValue = aValue Then Exit Sub
				m_Prop.PropValue = aValue
				tbPropValue.Text = aValue
				' Refresh runs before the event is raised, so listeners see the redrawn control.
				Refresh()
				RaiseEvent PropValueChanged(Me, e)
				HasChanged = True
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.TagGroup
				Dim aParent As OneClickDataLog
				aParent = FindParent(Of OneClickDataLog)(Me)
				' The picked group is kept in the control's own Tag property and then compared, as
				' a string, with the current PropValue.
				Me.Tag = GetGroup()
				If Me.Tag <> "" AndAlso m_Prop.PropValue <> Me.Tag Then
					m_Prop.PropValue = Me.Tag
					tbPropValue.Text = Me.Tag
					Refresh()
					RaiseEvent PropValueChanged(Me, e)
					HasChanged = True
				End If
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.OPCItem
				Dim aValue As String
				aValue = GetOPCItem()
				' Unlike the Tag case, the duplicate check is made against the text box rather
				' than PropValue, and no Refresh follows.
				If aValue = "" OrElse tbPropValue.Text = aValue Then
					Exit Sub
				End If
				tbPropValue.Text = aValue
				Prop.PropValue = aValue
				RaiseEvent PropValueChanged(Me, e)
				HasChanged = True
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.JSONStructure
				Dim aJSONStructWindow As New WindowEditValue
				Dim aValue As String = tbPropValue.Text
				' The editor starts from the current text, and a cancelled dialog leaves the text
				' box and property untouched.
				aJSONStructWindow.TextBlock1.Text = ""
				aJSONStructWindow.TextBlock1.Text = aValue
				Dim aResult As Boolean = aJSONStructWindow.ShowDialog()
				If Not aResult Then Exit Sub
				aValue = aJSONStructWindow.TextBlock1.Text
				' Only properties whose name ends in JSONStructure are validated. JToken.Parse is
				' called just to see whether it throws, and the parsed token is discarded. Invalid
				' JSON is still applied if the user answers OK to the warning.
				If Prop.PropName.EndsWith("JSONStructure") Then
					Try
						Dim aToken As JToken = JToken.Parse(aValue)
					Catch ex As Exception
						Dim aWarningResult As MessageBoxResult
						aWarningResult = MessageBox.Show("Apply invalid JSON structure?" & vbCrLf & ex.Message, "Invalid JSON Structure", MessageBoxButton.OKCancel, MessageBoxImage.Question)
						If aWarningResult <> Windows.MessageBoxResult.OK Then Exit Sub
					End Try
				End If
				If tbPropValue.Text = aValue Then Exit Sub
				tbPropValue.Text = aValue
				Prop.PropValue = tbPropValue.Text
				RaiseEvent PropValueChanged(Me, e)
				HasChanged = True
			' aExtension is the filter for the local OpenFileDialog and aSearch is the single
			' extension handed to the remote browser. With the defaults every file is offered and
			' the starting value is empty.
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.File
				Dim aCurrentValue As String = ""
				Dim aFileName As String = ""
				Dim aExtension As String = "All Files | *.*"
				Dim aSearch As String = "*"
				Dim aUseLatestFilters As Boolean = False
				' Certificate and key properties start from the current text. The
				' configuration-file properties start from GetLastUsedFile for their kind and set
				' aUseLatestFilters, which enables the newer remote browse path and the
				' base-directory lookup. Any other property name keeps the defaults.
				Select Case Prop.PropName
					Case "CertificateFilePath", "Failover_CertificateFilePath", "ServerCertificateFilePath", "Failover_ServerCertificateFilePath" '.crt;.pem
						aExtension = "Security Certificate | *.crt;*pem"
						' The remote browser searches only .pem for this group, while the local
						' filter lists both the crt and pem patterns.
						aSearch = ".pem"
						aCurrentValue = tbPropValue.Text
					Case "RESTWebCertFile" '.crt
						aExtension = "Security Certificate | *.crt"
						aSearch = ".crt"
						aCurrentValue = tbPropValue.Text
					Case "PrivateKeyFilePath", "Failover_PrivateKeyFilePath" '.key
						aExtension = "Key File | *.key"
						aSearch = ".key"
						aCurrentValue = tbPropValue.Text
					Case "PFXCertificateFilePath", "Failover_PFXCertificateFilePath", "ServerPFXCertificateFilePath", "Failover_ServerPFXCertificateFilePath" '.pfx
						aExtension = "PFX Certificate File | *.pfx"
						aSearch = ".pfx"
						aCurrentValue = tbPropValue.Text
					Case "TagConfigurationFilePath" '.Tags
						aExtension = "Tag Files | *.Tags"
						aSearch = ".Tags"
						aCurrentValue = GetLastUsedFile("Tags")
						aUseLatestFilters = True
					Case "DBConfigurationFilePath" '.DataLog
						aExtension = "Data Logging Files | *.DataLog"
						aSearch = ".DataLog"
						aCurrentValue = GetLastUsedFile("DataLog")
						aUseLatestFilters = True
					Case "AlarmDBConfigurationFilePath" '.AlarmLog
						aExtension = "Alarm Logging Files | *.AlarmLog"
						aSearch = ".AlarmLog"
						aCurrentValue = GetLastUsedFile("AlarmLog")
						aUseLatestFilters = True
					Case "AlarmNotificationConfigurationFilePath" '.AlarmNotification
						aExtension = "Alarm Notification Files | *.AlarmNotification"
						aSearch = ".AlarmNotification"
						aCurrentValue = GetLastUsedFile("AlarmNotification")
						aUseLatestFilters = True
					Case "ReportConfigurationFilePath" '.Reports
						aExtension = "Report Files | *.Reports"
						aSearch = ".Reports"
						aCurrentValue = GetLastUsedFile("Reports")
						aUseLatestFilters = True
					Case "RecipeConfigurationFilePath" '.Recipes
						aExtension = "Recipe Files | *.Recipes"
						aSearch = ".Recipes"
						aCurrentValue = GetLastUsedFile("Recipes")
						aUseLatestFilters = True
					Case "DataRouteConfigurationFilePath" '.DataRoute
						aExtension = "Data Route Files | *.DataRoute"
						aSearch = ".DataRoute"
						aCurrentValue = GetLastUsedFile("DataRoute")
						aUseLatestFilters = True
					Case "SecurityConfigurationFilePath" '.Security
						aExtension = "Security Files | *.Security"
						aSearch = ".Security"
						aCurrentValue = GetLastUsedFile("Security")
						aUseLatestFilters = True
					Case "UDPBroadcastConfigurationFilePath" '.UDPBroadcast
						aExtension = "UDP Broadcast Files | *.UDPBroadcast"
						aSearch = ".UDPBroadcast"
						aCurrentValue = GetLastUsedFile("UDPBroadcast")
						aUseLatestFilters = True
					Case "UDPReceiveConfigurationFilePath" '.UDPReceive
						aExtension = "UDP Receive Files | *.UDPReceive"
						aSearch = ".UDPReceive"
						aCurrentValue = GetLastUsedFile("UDPReceive")
						aUseLatestFilters = True
					Case "RemoteSCADAHostServersConfigurationFilePath" '.RemoteSCADAHosting
						aExtension = "Remote SCADA Hosting Files | *.RemoteSCADAHosting"
						aSearch = ".RemoteSCADAHosting"
						aCurrentValue = GetLastUsedFile("RemoteSCADAHost")
						aUseLatestFilters = True
					Case "AEOPCServersConfigurationFilePath" '.AEOPCServers
						aExtension = "AE OPC Server Files | *.AEOPCServers"
						aSearch = ".AEOPCServers"
						aCurrentValue = GetLastUsedFile("AEOPCServers")
						aUseLatestFilters = True
				End Select

				' Records that some dialog returned OK, so the final update runs only after a
				' confirmed choice.
				Dim aShowDialogMemory As Boolean = False
				Dim aParentInPropertyForm As PropertyForm = FindParent(Of PropertyForm)(Me)
				' Without an enclosing PropertyForm no dialog is shown and the value stays as it
				' is.
				If Not aParentInPropertyForm Is Nothing Then
					Dim aLocalUserPass As ClassUserAndPassword
					' aLocalUserPass, for the selected node plus remote host, goes inside the
					' Browse_File command. aServerNodeUserPass, for the node alone, is passed to
					' SecureFENREVELProtobuf.
					aLocalUserPass = ModuleNetworkConnect.GetUserAndPassword(aParentInPropertyForm.m_SelectedNetworkNode, aParentInPropertyForm.m_RemoteSCADAHostNameSelected)
					Dim aServerNodeUserPass As ClassUserAndPassword
					aServerNodeUserPass = ModuleNetworkConnect.GetNetworkUserAndPassword(aParentInPropertyForm.m_SelectedNetworkNode)
					' And binds tighter than Or. The remote browser is used when the version is at
					' least 310 and this is a configuration-file property, or when the version is
					' at least 257 and the target is a remote host or a node other than localhost.
					' Example: version 300 on localhost with no remote host fails both tests and
					' falls to the local OpenFileDialog, even for a .Tags file.
					If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 310 And aUseLatestFilters Or aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 257 And (aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "" Or aParentInPropertyForm.m_SelectedNetworkNode <> "localhost") Then
						Dim aRemoteExtensions(0) As String
						aRemoteExtensions(0) = aSearch
						' The browser opens at aCurrentValue and lists only the one extension in
						' aRemoteExtensions.
						Dim aChangeBrowseFileDialog As New FormBrowseFile(aParentInPropertyForm.m_OPCWCF, aParentInPropertyForm.m_SelectedNetworkNode, aParentInPropertyForm.m_RemoteSCADAHostNameSelected, aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, aCurrentValue, aRemoteExtensions, False, aParentInPropertyForm.m_IsLinuxOS)
						' From version 310 on, the browser is limited to picking files.
						If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 310 Then
							aChangeBrowseFileDialog.BrowseFilesOnly()
						End If
						Dim aResult As Boolean = aChangeBrowseFileDialog.ShowDialog()
						If aResult Then
							aShowDialogMemory = True
							aFileName = aChangeBrowseFileDialog.TextBoxFileName.Text
							If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 310 Then
								' A bare name with no server separator is treated as relative to
								' the server's base directory, so the server is asked for that
								' directory and the name is prefixed. A name that already contains
								' m_OSSepChar is kept exactly as picked.
								If aUseLatestFilters AndAlso Not aFileName.Contains(aChangeBrowseFileDialog.m_OSSepChar) Then
									Dim aFENREVELCommandJson As New Browse_File
									aFENREVELCommandJson.Version = 1
									aFENREVELCommandJson.UserName = aLocalUserPass.User
									aFENREVELCommandJson.EncryptedPassword = aLocalUserPass.PasswordEncrypted
									If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
										aFENREVELCommandJson.UserName = aLocalUserPass.User
										aFENREVELCommandJson.EncryptedPassword = aLocalUserPass.PasswordEncrypted
									Else
										' From version 311, a remote host gets a blank user name
										' and an EncryptedPassword computed by ComputeABAsString
										' from the local user and password. With no remote host,
										' the values assigned just above remain.
										If aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
											aFENREVELCommandJson.UserName = ""
											aFENREVELCommandJson.EncryptedPassword = ComputeABAsString(aLocalUserPass.User, aLocalUserPass.PasswordEncrypted)
										End If
									End If
									' Only drives are requested, and DirectoryPath carries the
									' keyword GetBaseAndConfigFilesDir instead of a real path,
									' with no extension filter.
									aFENREVELCommandJson.GetDrives = True
									aFENREVELCommandJson.GetDirectories = False
									aFENREVELCommandJson.GetFiles = False
									aFENREVELCommandJson.DirectoryPath = "GetBaseAndConfigFilesDir"
									aFENREVELCommandJson.FileExtension = ""
									' Two protobuf-net layers: the Browse_File command is
									' serialized to bytes, which become DataAsBytes of a
									' FENREVELPacket that is serialized again. The outer packet
									' carries the command number and the routing.
									Dim requestStream As New MemoryStream
									ProtoBuf.Serializer.Serialize(Of Browse_File)(requestStream, aFENREVELCommandJson)
									Dim aCommandBuff As Byte() = requestStream.ToArray
									Dim CommandNumberForBaseDir As Integer = 15 'Get a single new, changed, or all file path AND Get New Base Directory
									Dim oldNewDirCmd As New MemoryStream
									Dim aFENREVELPacketJson As New FENREVELPacket
									' For a remote host the packet is marked V2 with
									' Remote_Request mode and the host name in LDCHost. Otherwise
									' it is a V1 packet for the main plugin.
									If aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
										aFENREVELPacketJson.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
										aFENREVELPacketJson.LDCMode = LDC_Handling_Modes.Remote_Request
										aFENREVELPacketJson.LDCHost = aParentInPropertyForm.m_RemoteSCADAHostNameSelected
									Else
										aFENREVELPacketJson.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
									End If

									aFENREVELPacketJson.CommandNumber = CommandNumberForBaseDir
									aFENREVELPacketJson.DataAsBytes = aCommandBuff
									ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(oldNewDirCmd, aFENREVELPacketJson)
									Dim aFENREVELPacketJsonBinary As Byte() = oldNewDirCmd.ToArray
									'This is it. Need to send the aFENREVELCommandJsonBinary
									Dim aOASPAcketJsonBinarySecured = aParentInPropertyForm.m_OPCWCF.SecureFENREVELProtobuf(aFENREVELPacketJsonBinary, aServerNodeUserPass.User, aServerNodeUserPass.PasswordEncrypted, aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "")
									' The bytes returned by SecureFENREVELProtobuf are
									' deserialized directly as a Browse_File_Result.
									Dim aBrowse_File_Result As Browse_File_Result = ProtoBuf.Serializer.Deserialize(Of Browse_File_Result)(New MemoryStream(aOASPAcketJsonBinarySecured))
									' Drives(1) is taken as the base directory. Example: with
									' Drives(1) = C:\Base, separator \ and name Plant.Tags, the
									' value becomes C:\Base\Plant.Tags. On failure or with no
									' drives the bare name is kept.
									If aBrowse_File_Result.Success AndAlso Not aBrowse_File_Result.Drives Is Nothing Then
										aFileName = aBrowse_File_Result.Drives(1) + aChangeBrowseFileDialog.m_OSSepChar + aFileName
									End If
								End If
							End If
						End If
					Else
						' Local path: a standard open dialog using the filter and starting file
						' chosen above.
						Dim aSelectSecurityFilesDialog As New OpenFileDialog
						aSelectSecurityFilesDialog.Filter = aExtension
						aSelectSecurityFilesDialog.FileName = aCurrentValue
						Dim aResult As Boolean = aSelectSecurityFilesDialog.ShowDialog()
						If aResult Then
							aFileName = aSelectSecurityFilesDialog.FileName
							aShowDialogMemory = True
						End If
					End If
				End If
				' A confirmed choice equal to the current text changes nothing.
				If aShowDialogMemory AndAlso tbPropValue.Text <> aFileName Then
					tbPropValue.Text = aFileName
					Prop.PropValue = tbPropValue.Text
					RaiseEvent PropValueChanged(Me, e)
					HasChanged = True
				End If
			' aSepChar defaults to a backslash for local Windows paths and is replaced by the
			' remote separator when a remote source is used. The suffix step near the end only
			' runs when the folder ends with this separator.
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.Directory
				Dim aCurrentValue As String = tbPropValue.Text
				Dim aDirectoryName As String = ""
				Dim ChangeDone As Boolean = False
				Dim aSepChar As String = "\"
				Dim aParentInPropertyForm As PropertyForm = FindParent(Of PropertyForm)(Me)
				' No PropertyForm ancestor means the click does nothing.
				If aParentInPropertyForm Is Nothing Then Exit Sub
				Dim aUseNonRemoteDialogBrowser As Boolean = False
				' These five properties may take their folder from the server's base directory
				' instead of a browse dialog, which is what aUseRemote triggers below.
				If m_Prop.PropName = "RetainValuesFilePath" OrElse m_Prop.PropName = "TimeOnAndCountFilePath" OrElse m_Prop.PropName = "TotalsFilePath" OrElse m_Prop.PropName = "RetainTrendsFilePath" OrElse m_Prop.PropName = "RetainAlarmsFilePath" Then
					aUseNonRemoteDialogBrowser = True
				End If
				Dim aUseRemote As Boolean = False
				' For a remote node or host at version 257 or more: from 310 on, only the five
				' properties above are allowed, through the server lookup, and any other gets an
				' error with no change. Below 310 the remote FormBrowseFile is shown in directory
				' mode.
				If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 257 And (aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "" Or aParentInPropertyForm.m_SelectedNetworkNode <> "localhost") Then
					If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 310 Then
						If aUseNonRemoteDialogBrowser Then
							aUseRemote = True
						Else
							MessageBox.Show("Remote directory browsing is no longer supported due to enhanded security", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
						End If
					Else
						Dim aRemoteExtensions(0) As String
						aRemoteExtensions(0) = "*"
						Dim aChangeBrowseFileDialog As New FormBrowseFile(aParentInPropertyForm.m_OPCWCF, aParentInPropertyForm.m_SelectedNetworkNode, aParentInPropertyForm.m_RemoteSCADAHostNameSelected, aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, aCurrentValue, aRemoteExtensions, False, aParentInPropertyForm.m_IsLinuxOS)
						aChangeBrowseFileDialog.BrowseDirectoriesOnly()
						Dim aResult As Boolean = aChangeBrowseFileDialog.ShowDialog()
						If aResult Then
							ChangeDone = True
							aSepChar = aChangeBrowseFileDialog.m_OSSepChar
							aDirectoryName = aChangeBrowseFileDialog.TextBoxDirectory.Text
							' The trailing separator is added so the file-name suffixes below get
							' appended.
							If Not aDirectoryName.EndsWith(aChangeBrowseFileDialog.m_OSSepChar) Then
								aDirectoryName = aDirectoryName + aChangeBrowseFileDialog.m_OSSepChar
							End If
						End If
					End If
				Else
					' For a local target, version 310 or more also sends the five properties to
					' the server lookup. Otherwise a Windows Forms folder dialog is shown.
					If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 310 And aUseNonRemoteDialogBrowser Then
						aUseRemote = True
					Else
						Dim LogFileFolderDialog As New Windows.Forms.FolderBrowserDialog
						Dim aSelPath As String = ""
						' The dialog starts at the folder part of the current value, up to and
						' including its last backslash. Example: C:\Data\Errors gives C:\Data\. A
						' value with no backslash is used whole.
						Dim aLastBack As Integer = InStrRev(aCurrentValue, "\")
						If aLastBack > 0 Then
							aSelPath = Left(aCurrentValue, aLastBack)
						Else
							aSelPath = aCurrentValue
						End If
						' A path starting with one backslash, but not a UNC double backslash, is
						' replaced by the Log folder under the application base directory.
						If (aSelPath.StartsWith("\")) And (Not aSelPath.StartsWith("\\")) Then
							aSelPath = AppDomain.CurrentDomain.BaseDirectory + "Log\"
						End If
						LogFileFolderDialog.SelectedPath = aSelPath
						If LogFileFolderDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
							ChangeDone = True
							aDirectoryName = LogFileFolderDialog.SelectedPath
							' A trailing backslash is ensured, as in the remote branch, so the
							' suffix step applies.
							If Not aDirectoryName.EndsWith("\") Then
								aDirectoryName = aDirectoryName + "\"
							End If
						End If
					End If
				End If
				If aUseRemote Then
					Dim aFENREVELCommandJson As New Browse_File
					aFENREVELCommandJson.Version = 1
					Dim aLocalUserPass As ClassUserAndPassword
					aLocalUserPass = ModuleNetworkConnect.GetUserAndPassword(aParentInPropertyForm.m_SelectedNetworkNode, aParentInPropertyForm.m_RemoteSCADAHostNameSelected)
					Dim aServerNodeUserPass As ClassUserAndPassword
					aServerNodeUserPass = ModuleNetworkConnect.GetNetworkUserAndPassword(aParentInPropertyForm.m_SelectedNetworkNode)
					If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
						aFENREVELCommandJson.UserName = aLocalUserPass.User
						aFENREVELCommandJson.EncryptedPassword = aLocalUserPass.PasswordEncrypted
					Else
						If aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
							aFENREVELCommandJson.UserName = ""
							aFENREVELCommandJson.EncryptedPassword = ComputeABAsString(aLocalUserPass.User, aLocalUserPass.PasswordEncrypted)
						End If
					End If
					' Same request as in the file case: drives only, the GetBaseAndConfigFilesDir
					' keyword and command number 15, wrapped and routed the same way.
					Dim requestStream As New MemoryStream
					aFENREVELCommandJson.GetDrives = True
					aFENREVELCommandJson.GetDirectories = False
					aFENREVELCommandJson.GetFiles = False
					aFENREVELCommandJson.DirectoryPath = "GetBaseAndConfigFilesDir"
					aFENREVELCommandJson.FileExtension = ""
					ProtoBuf.Serializer.Serialize(Of Browse_File)(requestStream, aFENREVELCommandJson)
					Dim aCommandBuff As Byte() = requestStream.ToArray
					Dim CommandNumberForBaseDir As Integer = 15 'Get a single new, changed, or all file path AND Get New Base Directory
					Dim oldNewDirCmd As New MemoryStream
					Dim aFENREVELPacketJson As New FENREVELPacket
					If aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
						aFENREVELPacketJson.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
						aFENREVELPacketJson.LDCMode = LDC_Handling_Modes.Remote_Request
						aFENREVELPacketJson.LDCHost = aParentInPropertyForm.m_RemoteSCADAHostNameSelected
					Else
						aFENREVELPacketJson.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
					End If

					aFENREVELPacketJson.CommandNumber = CommandNumberForBaseDir
					aFENREVELPacketJson.DataAsBytes = aCommandBuff
					ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(oldNewDirCmd, aFENREVELPacketJson)
					Dim aFENREVELPacketJsonBinary As Byte() = oldNewDirCmd.ToArray
					'This is it. Need to send the aFENREVELCommandJsonBinary
					Dim aOASPAcketJsonBinarySecured = aParentInPropertyForm.m_OPCWCF.SecureFENREVELProtobuf(aFENREVELPacketJsonBinary, aServerNodeUserPass.User, aServerNodeUserPass.PasswordEncrypted, aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "")
					Dim aBrowse_File_Result As Browse_File_Result = ProtoBuf.Serializer.Deserialize(Of Browse_File_Result)(New MemoryStream(aOASPAcketJsonBinarySecured))
					' A failed reply or a missing Drives array leaves ChangeDone False, so the
					' handler exits with no change.
					If aBrowse_File_Result.Success Then
						If Not aBrowse_File_Result.Drives Is Nothing Then
							Dim aDrives As String() = aBrowse_File_Result.Drives
							' Drives(2) is taken as the separator. The listed log properties use
							' Drives(0) plus Log, and all others use Drives(1). Example: Drives(1)
							' = /opt/app with separator / gives /opt/app/.
							aSepChar = aDrives(2)
							Select Case m_Prop.PropName
								Case "LogErrorsPath", "LogOPCErrorsPath", "LogTransactionsPath", "LogUDITransactionsPath", "LogRecipesPath"
									aDirectoryName = aDrives(0) + "Log" + aSepChar
								Case Else
									aDirectoryName = aDrives(1) + aSepChar
							End Select
							ChangeDone = True
						End If
					End If
				End If
				' Cancelled dialogs, the unsupported-remote error and failed lookups all end here.
				If Not ChangeDone Then Exit Sub
				' When the folder ends in the separator, a fixed name built from
				' OEM_Short_Product_Name is appended per property. Example: LogErrorsPath with
				' D:\Logs\ becomes D:\Logs\ followed by the product name and Errors. Retain
				' properties get a dotted name such as the product name plus .Totals. A path not
				' ending in the separator is kept as picked.
				If m_Prop.PropName = "LogErrorsPath" AndAlso aDirectoryName.EndsWith(aSepChar) Then
					aDirectoryName = aDirectoryName + OEM_Short_Product_Name + "Errors"
				End If
				If m_Prop.PropName = "LogOPCErrorsPath" AndAlso aDirectoryName.EndsWith(aSepChar) Then
					aDirectoryName = aDirectoryName + OEM_Short_Product_Name + "CommErrors"
				End If
				If m_Prop.PropName = "LogTransactionsPath" AndAlso aDirectoryName.EndsWith(aSepChar) Then
					aDirectoryName = aDirectoryName + OEM_Short_Product_Name + "Transactions"
				End If
				If m_Prop.PropName = "LogUDITransactionsPath" AndAlso aDirectoryName.EndsWith(aSepChar) Then
					aDirectoryName = aDirectoryName + OEM_Short_Product_Name + "UDITransactions"
				End If
				If m_Prop.PropName = "LogRecipesPath" AndAlso aDirectoryName.EndsWith(aSepChar) Then
					aDirectoryName = aDirectoryName + OEM_Short_Product_Name + "Recipes"
				End If
				If m_Prop.PropName = "RetainValuesFilePath" AndAlso aDirectoryName.EndsWith(aSepChar) Then
					aDirectoryName = aDirectoryName + OEM_Short_Product_Name + ".RealTimeValues"
				End If
				If m_Prop.PropName = "TimeOnAndCountFilePath" AndAlso aDirectoryName.EndsWith(aSepChar) Then
					aDirectoryName = aDirectoryName + OEM_Short_Product_Name + ".TimesAndCounts"
				End If
				If m_Prop.PropName = "TotalsFilePath" AndAlso aDirectoryName.EndsWith(aSepChar) Then
					aDirectoryName = aDirectoryName + OEM_Short_Product_Name + ".Totals"
				End If
				If m_Prop.PropName = "RetainTrendsFilePath" AndAlso aDirectoryName.EndsWith(aSepChar) Then
					aDirectoryName = aDirectoryName + OEM_Short_Product_Name + ".RealTimeTrends"
				End If
				If m_Prop.PropName = "RetainAlarmsFilePath" AndAlso aDirectoryName.EndsWith(aSepChar) Then
					aDirectoryName = aDirectoryName + OEM_Short_Product_Name + ".RealTimeAlarms"
				End If
				' The resulting path is compared only with the text box; an equal value raises no
				' event.
				If tbPropValue.Text = aDirectoryName Then Exit Sub
				tbPropValue.Text = aDirectoryName
				Prop.PropValue = tbPropValue.Text
				RaiseEvent PropValueChanged(Me, e)
				HasChanged = True
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.Calc
				' The current text goes into FormCalcEdit as a single paragraph. The
				' PropertyForm's main window, node and remote host are passed to the editor when a
				' form is found.
				Dim aEditCalcWindow As New FormCalcEdit
				aEditCalcWindow.RichTextBoxCalc.Document.Blocks.Clear()
				aEditCalcWindow.RichTextBoxCalc.Document.Blocks.Add(New Paragraph(New Run(tbPropValue.Text)))
				Dim aParentInPropertyForm As PropertyForm = FindParent(Of PropertyForm)(Me)
				If Not aParentInPropertyForm Is Nothing Then
					aEditCalcWindow.parentMainWindow = aParentInPropertyForm.parentMainWindow
					aEditCalcWindow.FENREVELEngineNetworkNode = aParentInPropertyForm.m_SelectedNetworkNode
					aEditCalcWindow.FENREVELEngineRemoteSCADAHost = aParentInPropertyForm.m_RemoteSCADAHostNameSelected
				End If
				Dim result As Boolean = aEditCalcWindow.ShowDialog()
				If Not result Then Exit Sub
				' The whole document is read, including the paragraph's trailing line break, and
				' every carriage return and line feed is removed, so the calc is stored on one
				' line. Example: A +, a line break, then B becomes A +B.
				Dim aCalc As String = New TextRange(aEditCalcWindow.RichTextBoxCalc.Document.ContentStart, aEditCalcWindow.RichTextBoxCalc.Document.ContentEnd).Text.Replace(vbCr, "").Replace(vbLf, "")
				If tbPropValue.Text = aCalc Then Exit Sub
				tbPropValue.Text = aCalc
				Prop.PropValue = tbPropValue.Text
				RaiseEvent PropValueChanged(Me, e)
				HasChanged = True
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.OPCUAItem
				' GetOPCUAItem returning False cancels the edit. On True the text box is taken as
				' the new value, with no comparison against the old one here.
				If Not GetOPCUAItem() Then Exit Sub
				Prop.PropValue = tbPropValue.Text
				RaiseEvent PropValueChanged(Me, e)
				HasChanged = True
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.ABAddress
				' Same pattern as the OPC UA item case: a False result cancels, and otherwise the
				' text box becomes the value.
				If Not GetABAddress() Then Exit Sub
				Prop.PropValue = tbPropValue.Text
				RaiseEvent PropValueChanged(Me, e)
				HasChanged = True
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.OPCUAEndPoint
				Dim aParentInPropertyForm As PropertyForm = FindParent(Of PropertyForm)(Me)
				If aParentInPropertyForm Is Nothing Then Exit Sub
				' Endpoint browsing needs version 258 or more; older servers get an update message
				' instead.
				If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 258 Then
					Dim aOPCUAServerURL As String = ""
					' The server URL comes from a sibling control in m_controls: OPCUAServerURL
					' for alarms and events, Failover_OPCUAServer when this control is named
					' Failover_OPCUAEndPoint, and OPCUAServer otherwise. An empty URL stops here
					' with an error.
					If aParentInPropertyForm.ConfigurationType = PropertyForm.ConfigType.AlarmAndEvents Then
						aOPCUAServerURL = aParentInPropertyForm.m_controls("OPCUAServerURL").Prop.PropValue
					ElseIf Me.Name = "Failover_OPCUAEndPoint" Then
						aOPCUAServerURL = aParentInPropertyForm.m_controls.Item("Failover_OPCUAServer").Prop.PropValue
					Else
						aOPCUAServerURL = aParentInPropertyForm.m_controls("OPCUAServer").Prop.PropValue
					End If
					If aOPCUAServerURL = "" Then
						MessageBox.Show("OPC UA Server must be specified first", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
						Exit Sub
					End If
					Dim aOPCUAEndPointWindow As New FormBrowseOPCUAEndPoint
					Dim aLocalUserPass As ClassUserAndPassword
					aLocalUserPass = ModuleNetworkConnect.GetUserAndPassword(aParentInPropertyForm.m_SelectedNetworkNode, aParentInPropertyForm.m_RemoteSCADAHostNameSelected)
					Dim aServerNodeUserPass As ClassUserAndPassword
					aServerNodeUserPass = ModuleNetworkConnect.GetNetworkUserAndPassword(aParentInPropertyForm.m_SelectedNetworkNode)
					Dim aOPCUAServers As String() = Nothing
					Try
						' Version 300 or more with protobuf enabled sends a Ver_User_Pass_String
						' holding the URL as command number 12. Any other case uses the older
						' Object-array message through SecureWelreZo.
						If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And aParentInPropertyForm.m_OPCWCF.UseProtobuf Then
							Dim aGetOPCUAEndPointsJson As New Ver_User_Pass_String
							aGetOPCUAEndPointsJson.Version = 1
							' Same credential rule as the browse requests: below 311 the plain
							' user and password are sent. From 311, a remote host gets a blank
							' user and a ComputeABAsString value.
							If aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
								aGetOPCUAEndPointsJson.UserName = aLocalUserPass.User
								aGetOPCUAEndPointsJson.EncryptedPassword = aLocalUserPass.PasswordEncrypted
							Else
								If aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
									aGetOPCUAEndPointsJson.UserName = ""
									aGetOPCUAEndPointsJson.EncryptedPassword = ComputeABAsString(aLocalUserPass.User, aLocalUserPass.PasswordEncrypted)
								End If
							End If
							aGetOPCUAEndPointsJson.StringValue = aOPCUAServerURL
							Dim requestStream As New MemoryStream
							ProtoBuf.Serializer.Serialize(requestStream, aGetOPCUAEndPointsJson)
							Dim aCommandBuff As Byte() = requestStream.ToArray
							Dim oldNewCmd As New MemoryStream
							Dim aFENREVELPacketJson As New FENREVELPacket
							If aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
								aFENREVELPacketJson.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
								aFENREVELPacketJson.LDCMode = LDC_Handling_Modes.Remote_Request
								aFENREVELPacketJson.LDCHost = aParentInPropertyForm.m_RemoteSCADAHostNameSelected
							Else
								aFENREVELPacketJson.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
							End If
							aFENREVELPacketJson.CommandNumber = 12
							aFENREVELPacketJson.DataAsBytes = aCommandBuff
							ProtoBuf.Serializer.Serialize(oldNewCmd, aFENREVELPacketJson)
							Dim aFENREVELPacketJsonBinary As Byte() = oldNewCmd.ToArray()

							'This is it. Need to send the aFENREVELCommandJsonBinary
							Dim aOASPAcketJsonBinarySecured = aParentInPropertyForm.m_OPCWCF.SecureFENREVELProtobuf(aFENREVELPacketJsonBinary, aServerNodeUserPass.User, aServerNodeUserPass.PasswordEncrypted, aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "")

							' A failed Strings_Result shows its ErrorString and leaves
							' aOPCUAServers Nothing, so the handler exits after the Try.
							Dim aStringsResult = ProtoBuf.Serializer.Deserialize(Of Strings_Result)(New MemoryStream(aOASPAcketJsonBinarySecured))
							If aStringsResult.Success Then
								aOPCUAServers = aStringsResult.theStrings
							Else
								MessageBox.Show(aStringsResult.ErrorString, "Error Returning End Points", MessageBoxButton.OK, MessageBoxImage.Error)
							End If
						Else
							' The older message is a nested Object array converted by
							' ClassByteConvert. For a remote host it starts with 2, 1 and the host
							' name before the OPCUAGetEndPoints call, and otherwise it starts with
							' 1. The inner array holds 1, the node user, the encrypted password
							' and the URL.
							Dim aResult As Object() = Nothing
							If aParentInPropertyForm.m_RemoteSCADAHostNameSelected <> "" Then
								aResult = ClassByteConvert.FromByte(aParentInPropertyForm.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, aParentInPropertyForm.m_RemoteSCADAHostNameSelected, "", "OPCUAGetEndPoints", New Object() {1, aServerNodeUserPass.User, aServerNodeUserPass.PasswordEncrypted, aOPCUAServerURL}})))
							Else
								aResult = ClassByteConvert.FromByte(aParentInPropertyForm.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "OPCUAGetEndPoints", New Object() {1, aServerNodeUserPass.User, aServerNodeUserPass.PasswordEncrypted, aOPCUAServerURL}})))
							End If
							If aResult Is Nothing Then
								MessageBox.Show("Error Returning End Points", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
								Exit Sub
							End If
							' Reply element 0 must be the text Success, and element 1 is then
							' taken as the endpoint array. Otherwise element 1 is shown as the
							' error.
							If aResult(0).ToString = "Success" Then
								aOPCUAServers = aResult(1)
							Else
								MessageBox.Show(aResult(1).ToString, "Error Returning End Points", MessageBoxButton.OK, MessageBoxImage.Error)
								Exit Sub
							End If
						End If
					Catch ex As Exception
						' Any exception resets the form's connection state: the node button turns
						' red, the Live Data Cloud selection is cleared, both version values drop
						' to 0 and m_OPCWCF is set to Nothing. aOPCUAServers stays Nothing, so the
						' handler exits just after.
						aParentInPropertyForm.btnSelectNetworkNode.Background = Brushes.Firebrick
						aParentInPropertyForm.btnSelectLiveDataCloud.Background = New SolidColorBrush(Color.FromArgb(255, 43, 43, 43))
						aParentInPropertyForm.LDCIsSelected = False
						aParentInPropertyForm.m_RemoteSCADAHostNameSelected = ""
						aParentInPropertyForm.m_LastSelectedWelreZoVersion = 0
						aParentInPropertyForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0
						aParentInPropertyForm.m_OPCWCF = Nothing
					End Try
					If aOPCUAServers Is Nothing Then Exit Sub
					' A list whose first entry is Error carries the message in entry 1. Example:
					' Error followed by Timeout shows Timeout. A one-entry list is shown as an
					' endpoint.
					If aOPCUAServers.GetLength(0) > 1 AndAlso aOPCUAServers(0) = "Error" Then
						MessageBox.Show(aOPCUAServers(1), "Error Returning End Points", MessageBoxButton.OK, MessageBoxImage.Error)
						Exit Sub
					End If
					aOPCUAEndPointWindow.ShowEndPoints(aOPCUAServers)
					Dim aEndPointResult As Boolean = aOPCUAEndPointWindow.ShowDialog
					If aEndPointResult Then
						' The value changes only when the dialog returns OK with a row selected.
						If aOPCUAEndPointWindow.ListBoxOPCUAServers.SelectedIndex >= 0 Then
							Dim aNewOPCUAEndPoint As String = aOPCUAEndPointWindow.ListBoxOPCUAServers.SelectedItem
							If tbPropValue.Text = aNewOPCUAEndPoint Then Exit Sub
							tbPropValue.Text = aNewOPCUAEndPoint
							Prop.PropValue = tbPropValue.Text
							RaiseEvent PropValueChanged(Me, e)
							HasChanged = True
						End If
					End If
				Else
					MessageBox.Show("Update " & OEM_Engine_Service & " to obtain new feature", "This version of the " & OEM_Engine_Service & " does not support OPC UA End Points", MessageBoxButton.OK, MessageBoxImage.Error)
				End If
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.OPCUAServers
				' FindOPCUAServers follows the same contract as the item pickers: False cancels,
				' and True leaves the chosen value in the text box.
				If Not FindOPCUAServers() Then Exit Sub
				Prop.PropValue = tbPropValue.Text
				RaiseEvent PropValueChanged(Me, e)
				HasChanged = True
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.AEServerName
				Dim aValue As String
				aValue = GetOPCAEServer()
				' An empty server name or an unchanged one leaves everything as it is.
				If aValue = "" OrElse tbPropValue.Text = aValue Then
					Exit Sub
				End If
				tbPropValue.Text = aValue
				Prop.PropValue = aValue
				RaiseEvent PropValueChanged(Me, e)
				HasChanged = True
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.ReportFile
				' Unlike the File case, this always uses the local dialog with a fixed report
				' filter and no starting file.
				Dim aOpenFileDialog As New Microsoft.Win32.OpenFileDialog()
				aOpenFileDialog.Filter = "Report Files | *.rdlx;*.rpx;*.xml"
				Dim result As Boolean = aOpenFileDialog.ShowDialog()
				If Not result OrElse tbPropValue.Text = aOpenFileDialog.FileName Then
					Exit Sub
				End If
				tbPropValue.Text = aOpenFileDialog.FileName
				Prop.PropValue = tbPropValue.Text
				RaiseEvent PropValueChanged(Me, e)
				HasChanged = True
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicenseCode
				MessageBox.Show("Not Implemented, contact " & OEM_Company_Name & " at " & OEM_Support_Email, 0, MsgBoxStyle.Critical)
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LiveDataCloud
				Dim aNetworkNodeBrowser As New NetworkNodesBrowser(True)
				Dim result As Boolean = aNetworkNodeBrowser.ShowDialog
				If Not result Then Exit Sub
				If aNetworkNodeBrowser.tbNetworkNodes.Text = "127.0.0.1" Or aNetworkNodeBrowser.tbNetworkNodes.Text.ToLower = "localhost" Then
					MessageBox.Show("There is no need for Live Data Cloud hosting to the same node.", 0, MsgBoxStyle.Critical)
					Exit Sub
				End If
				tbPropValue.Text = aNetworkNodeBrowser.tbNetworkNodes.Text
			' These input types are action buttons rather than values. Each raises its own event
			' for the host to act on, and nothing is written back here.
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicCodeCopy,
				FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicKeySave,
				FENREVEL_DriverLibrary.ClassProperty.ePropInputType.WriteValue, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.TestEmail, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicActivateDemo, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.ResetModbusStats, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicElectronicAct, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicManualAct, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicUpdateLic, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicMoveLic, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.UpdateVersion, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.TestSMS, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.TestVoice, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.EnableAllEvents, FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DisableAllEvents
				Select Case m_Prop.PropInputType
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicCodeCopy
						RaiseEvent LicCodeCopy(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicKeySave
						RaiseEvent LicKeySave(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.WriteValue
						RaiseEvent WriteValue(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.TestEmail
						RaiseEvent TestEmail(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicActivateDemo
						RaiseEvent LicActivateDemo(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.ResetModbusStats
						RaiseEvent ResetModbusStats(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicElectronicAct
						RaiseEvent LicElectronicAct(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicManualAct
						RaiseEvent LicManualAct(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicUpdateLic
						RaiseEvent LicUpdateLic(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicMoveLic
						RaiseEvent LicMoveLic(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.UpdateVersion
						RaiseEvent UpdateVersion(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.TestSMS
						RaiseEvent TestSMS(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.TestVoice
						RaiseEvent TestVoice(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.EnableAllEvents
						RaiseEvent SecEnableAll(Me, e)
					Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DisableAllEvents
						RaiseEvent SecDisableAll(Me, e)
				End Select
			' Each of these empty cases does nothing on click; only None runs the statements
			' below.
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.TextEntry
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.DeviceDriver
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.Disk
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.Interval
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.SecByteIO
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.SecByteMemory
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.SecByteClass
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.SecByteKeys
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.SecByteUsers
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.SecByteConfig
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.SecByteMenuStartUp
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.SecByteMenuAlarms
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.SecByteMenuDataLog
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicenseStatus
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.LicenseExpiration
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.GlobalUTC
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.PasswordHash
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.UpdateKey
			Case FENREVEL_DriverLibrary.ClassProperty.ePropInputType.None
				' For None, VerifyFromNumber gets 0 when the selected tab of the nearest
				' TabControl ancestor is named TabSMS, and 1 otherwise. This needs a TabControl
				' ancestor whose selected item is a TabItem.
				If CType(FindParent(Of TabControl)(Me).SelectedItem, TabItem).Name = "TabSMS" Then
					RaiseEvent VerifyFromNumber(Me, e, 0)
				Else
					RaiseEvent VerifyFromNumber(Me, e, 1)
				End If

		End Select
	End Sub
End Class
