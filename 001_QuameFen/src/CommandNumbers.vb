' Command numbers and packet constants that the program names and nothing else defines. The library part
' (002_BeldaTo/src/BeldaTo/CommandNumbers.cs) and the engine stand-in use the same numbers for the same operations.
'
' Each value is marked where it comes from:
'   [lit]  a literal elsewhere in the code (this program or the library) uses this number for the same operation;
'   [pos]  a fixed slot: other call sites put this literal in the same packet field or argument;
'   [free] no literal anywhere gives it: a number unused in both parts, chosen once here.

''' <summary>FENREVELPacket.Version, and the first element of a legacy call: 1 direct, 2 relayed to a remote SCADA host.
''' Plain Integer constants, since they also travel in legacy object arrays.</summary>
Friend NotInheritable Class FENREVELPacketVersion
    Friend Const V1_MainFENREVELPlugin As Integer = 1             ' [pos] {1, "Func", args}, Version = 1
    Friend Const V2_RemoteSCADAHostPlugin As Integer = 2          ' [pos] {2, 1, host, "", "Func", args}, Version = 2
End Class

''' <summary>LDCMode of a relayed packet, and the second element of a relayed legacy call.</summary>
Friend NotInheritable Class OASSDCModeType
    Friend Const RemoteSCADAHost As Integer = 1                   ' [pos] {2, 1, host, ...}, LDCMode = 1
End Class

' LDCMode values: 0 when the packet is for the connected service itself, 1 when it is relayed to LDCHost. [pos]
Friend Enum LDC_Handling_Modes
    DoNotHandleLDC = 0
    Remote_Request = 1
End Enum

Friend Enum LDCModeEnum
    LDCHost = 1
    ldcmSingle = 1
End Enum

Friend Enum OASLDCMode
    Command_on_LDC = 1
End Enum

Friend Enum LDCBrowseModeEnum
    NoLDC = 0
    LDCMode = 1
End Enum

Friend Enum LDCModes
    LDCLocalToCloud = 1
End Enum

Friend Enum OASPacketLDCMode
    ToByte = 1
End Enum

Friend Enum LinkedDatabaseClientType
    LDUseHostForDatabase = 1
End Enum

Partial Friend Class FENREVELPacket

    Friend Enum LDCModeEnum
        LDCgrDataAtLDC = 1                                        ' [pos] relayed packet
    End Enum

    Friend Enum eLDCMode
        LDCModeRegularPacketSendHostName = 1                      ' [pos] relayed packet
    End Enum

    Friend Enum enumLDCMode
        User = 1                                                  ' [pos] relayed packet
    End Enum

    Friend Enum FENREVELCommand
        eSecureAddRecipe = 220                                    ' [lit] library Config.RecipeGroupsAndNotificationCSV.cs (SecureAddRecipe)
        eSecureRemoveRecipe = 221                                 ' [free] as the library's recipe remove
        eSecureGetCSVReportConfiguration = 270                    ' [lit] library Config.ReportCSVAndSecurityNames.cs (CSVReportHeaderString)
        eSecureGetCSVReportStrings = 271                          ' [free] CSV export follows its header, as 230/231, 258/259, 395/396
        eSecureAddDataRoute = 391                                 ' [free] data route: 388 save, 389 load, 390 last path, 394-396 CSV
    End Enum

End Class

''' <summary>Result of ModuleNetworkConnect.CheckPreferredNetwork.</summary>
Friend Enum ENextConnectionType
    NextConnectionType_TryNone = 0                                ' [lit] CheckPreferredNetwork: no port answers
    NextConnectionType_UseTCP = 1                                 ' [lit] primary port
    NextConnectionType_UseBackup = 2                              ' [lit] backup port
    NextConnectionType_UseWCF = 3                                 ' [lit] port 58724
End Enum

''' <summary>Result of ModuleNetworkConnect.CheckPreferredNetwork, as ClassClientNetworkNode reads it.</summary>
Friend Enum ConnectionType
    NoConnection = 0                                              ' [lit] as above
    TCP = 1
    OASTCP = 2
    Net_Tcp = 3
End Enum

Friend Enum command
    GetConnectedClients = 27                                      ' [lit] library Config.AlarmGroupsAndTagNames.cs (Connected_Nodes)
    GetFENREVELVersion = 300                                      ' [lit] command 300 with inner type 6 (PropertyForm.VersionUpdate.vb)
    SecureGetAllAlarmGroups = 336                                 ' [lit] library Config.AlarmGroupsAndTagNames.cs
    Ver_Vefiry_User_Pass = 383                                    ' [lit] PropertyForm.ServiceConnect.xaml.vb (Ver_User_Pass log-in check)
End Enum

Friend Enum Commands
    SecurityLogon = 383                                           ' [lit] as command.Ver_Vefiry_User_Pass
End Enum

Friend Enum CommandsFromConfigToRuntime
    GetVersionInRuntimeAndLicenseString = 319                     ' [lit] MainWindow.xaml.vb (Version_Runtime_License)
    LoginConnect = 383                                            ' [lit] as command.Ver_Vefiry_User_Pass
End Enum

Friend Enum FENREVELPacketNumbers
    SecureGetTagNames = 48                                        ' [lit] TagBrowser.ShowTags.xaml.vb (Get_Tag_Names)
    SecureGetCSVTagStrings = 66                                   ' [lit] PropertyForm.TagCSVExport.vb (Ver_User_Pass_Strings of columns)
    GetVersionInRuntimeAndLicenseString = 319                     ' [lit] MainWindow.xaml.vb
End Enum

Namespace OPCWCF_10
    Friend Enum OASPacketNumber
        SecureGetTag_Parameter_Value = 58                         ' [lit] library Config.TagParameters.cs (Get_Tag_Parameter_Value)
    End Enum
End Namespace

''' <summary>Alarm-logging (AlarmDB) configuration commands.</summary>
Friend Enum CommandsEnum
    SaveAlarmDBConfiguration = 91                                 ' [lit] library Config.AlarmLoggingConfiguration.cs
    LoadAlarmDBConfiguration = 92                                 ' [lit] library Config.AlarmLoggingConfiguration.cs
    GetLastUsedAlarmDBConfigurationFilePath = 124                 ' [free] the last-path series: 118 tags, 120 reports, 122 security, 126, 128, 130
    RemoveAlarmDB = 233                                           ' [lit] library Config.AlarmLoggingGroups.cs
End Enum

''' <summary>Alarm-notification CSV commands, and the A&amp;E page's delete.</summary>
Friend Enum FENREVELCommandCodes
    ' DeleteAlarmAndEventGroup (PropertyForm.AlarmNotificationCSVAndAEGroup.vb) sends this to delete an A&E server (legacy "DeleteAEOPCServer"):
    ' the A&E server removal, 152, as FENREVELCommands.RemoveAEServer.
    DeleteAlarmNotificationGroup = 152                            ' [lit] library Config.AEOPCServers.cs
    SecureCSVImportAlarmNotificationConfiguration = 257           ' [lit] library Config.RecipeGroupsAndNotificationCSV.cs
    CSVAlarmNotificationHeaderString = 258                        ' [lit] library Config.Notify.cs
    CSVAlarmNotificationConfiguration = 259                       ' [lit] library Config.RecipeGroupsAndNotificationCSV.cs
    SecureCSVImportAlarmNotificationConfigurationConfigPack = 1257 ' [lit] library Config.RecipeGroupsAndNotificationCSV.cs
End Enum

''' <summary>Commands of PropertyForm.ApplyChanges and the delete buttons.</summary>
Friend Enum FENREVELCommands
    AddMoveRename = 46                                            ' [lit] library Config.AddRemoveTags.cs: removes the old tag (Add_Tag_Group, as SecureRemoveTag)
    ConfigValues = 65                                             ' [lit] PropertyForm.SecurityNamesUsersAndStatus.xaml.vb: Config_Values below 303
    RemoveSecurity = 104                                          ' [lit] library Config.SecurityGroupsAndUsers.cs
    RemoveUser = 137                                              ' [lit] library Config.SecurityGroupsAndUsers.cs
    RemoveDB = 151                                                ' [lit] library Config.ABTagsAndDataLoggingGroups.cs
    RemoveAEServer = 152                                          ' [lit] library Config.AEOPCServers.cs
    RemoveDriver = 169                                            ' [lit] library Config.DriverInterfaces.cs
    RemoveRecipe = 221                                            ' [free] as the library's recipe remove
    RemoveAlarmDB = 233                                           ' [lit] library Config.AlarmLoggingGroups.cs
    RemoveAlarmNF = 249                                           ' [lit] PropertyForm.AlarmNotification.xaml.vb
    RemoveReport = 261                                            ' [lit] library Config.RecipeCSVAndReportGroups.cs
    ConfigValuesWithEncrpt = 384                                  ' [lit] PropertyForm.SecurityNamesUsersAndStatus.xaml.vb: Config_Values_with_Encryption, 303 on
    RemoveDataRoute = 392                                         ' [free] data route, next to eSecureAddDataRoute 391
    RemoveSecurityWithLocalInstance = 1104                        ' [lit] library Config.SecurityGroupsAndUsers.cs (packed)
    RemoveUserWithLocalInstance = 1137                            ' [lit] library Config.SecurityGroupsAndUsers.cs (packed)
    ConfigValuesWithLocalInstance = 1384                          ' [lit] PropertyForm.SecurityNamesUsersAndStatus.xaml.vb: packed, 311 on
End Enum
