' Looks up the data type name of one tag field and returns it as text such as "Boolean" or
' "Double", or an empty string when it cannot be found. Names ending in ".Value" are sent to the
' server as a request for the tag's "DataType" property. That request is a protobuf packet or a
' packed object array, chosen by the last selected version number and by m_OPCWCF.UseProtobuf.
' Every other name is answered from a fixed table, keyed by the text after the last period, with
' no server call. The method reads the window fields m_NetworkNode, m_RemoteSCADAHostNameSelected,
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and m_OPCWCF, so they must be set before it is
' called; it never assigns to them.
Imports System.Windows.Controls
Imports System.ComponentModel
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.IO
Imports System.Linq
Imports BeldaTo
Imports Xceed.Wpf.Toolkit

Partial Public Class TagBrowser
    Inherits MetroWindow

#Region "Functions NOT Modularized Or Eliminated"
    ''' <summary>
    ''' The local table returns one of eight names ("Boolean", "String", "NVarchar", "Short",
    ''' "Integer", "Date", "Double", "Long"). The server path returns whatever CStr makes of the
    ''' server's reply. Callers should read "" as "unknown": an unknown field, an unsupported
    ''' version, a bad host prefix, a non-success reply and any exception inside the Try all give
    ''' "". The two credential lookups sit outside that Try, so their exceptions reach the caller.
    ''' TagName must not be Nothing, because calling EndsWith on Nothing throws a
    ''' NullReferenceException.
    ''' </summary>
    Friend Function GetSingleDataType(TagName As String) As String
        Dim BaseTagName As String
        'Excludes tags in alarms, subvalues, and any other "extra" item in the tag
        If TagName.EndsWith(".Value") Then
            ' BaseTagName starts as the full name and is trimmed until only the tag path remains.
            ' That path still ends in ".Value", and the parsing inside the Try relies on this.
            BaseTagName = TagName
            ' A leading "\\" marks a name prefixed with a host segment, and both the two
            ' backslashes and the host are cut off. Example: "\\host\Tank1.Value" becomes
            ' "host\Tank1.Value", the next backslash is at index 4, and removing five characters
            ' leaves "Tank1.Value".
            If BaseTagName.StartsWith("\\") Then
                BaseTagName = BaseTagName.Remove(0, 2)
                Dim SlashLocation As Integer = BaseTagName.IndexOf("\")
                ' SlashLocation is -1 when no backslash follows the host, as in "\\host.Value". It
                ' is 0 when the host segment is empty, as in "\\\Tank1.Value". Both cases return
                ' "" at once, before any credentials are fetched.
                If SlashLocation < 1 Then
                    Return ""
                Else
                    BaseTagName = BaseTagName.Remove(0, SlashLocation + 1)
                End If
            End If
            ' These network credentials for m_NetworkNode are passed only to the protobuf
            ' transport call. They are fetched before the version check, so the lookup runs even
            ' when the method then returns "" without contacting the server.
            Dim MyNetworkUserAndPassword As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
            ' The server is asked only when the last selected version number is at least 128.
            ' Below that, the method returns "" without any network traffic.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                ' This second credential set is for the node together with the selected remote
                ' host, where an empty host name means the local server. It travels inside the
                ' request itself, or from version 311 up is turned into a computed string by
                ' ABFunctions.ComputeABAsString.
                Dim MyUserAndPassword As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    Dim PeriodLocation As Integer
                    Dim LastItem As String = Nothing
                    ' The name is split twice at its last period. Because ".Value" is always still
                    ' at the end here, the first split always finds a period, and LastItem is the
                    ' name without ".Value". Example: "Plant.Line2.Tank1.Value" gives LastItem
                    ' "Plant.Line2.Tank1", then LastProperty "Plant.Line2" and ParameterName
                    ' "Tank1".
                    PeriodLocation = BaseTagName.LastIndexOf(".")
                    If PeriodLocation > -1 Then
                        LastItem = BaseTagName.Substring(0, PeriodLocation)
                    End If
                    ' The defaults cover a tag in no group. "Tank1.Value" leaves LastProperty as
                    ' "" and ParameterName as "Tank1", because LastItem has no period of its own.
                    Dim LastProperty As String = ""
                    Dim ParameterName As String = LastItem
                    PeriodLocation = LastItem.LastIndexOf(".")
                    If PeriodLocation > -1 Then
                        LastProperty = LastItem.Substring(0, PeriodLocation)
                        ParameterName = LastItem.Substring(PeriodLocation + 1)
                    End If
                    ' The protobuf request needs both a version number of at least 300 and the
                    ' connection's UseProtobuf flag; otherwise the object-array request below is
                    ' used. VB's And does not short-circuit, so UseProtobuf is read even when the
                    ' version is below 300.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf Then
                        Dim MySendMemoryStream As New IO.MemoryStream
                        Dim MyGet_Tag_Parameter_Value As New Get_Tag_Parameter_Value
                        MyGet_Tag_Parameter_Value.Version = 1
                        ' How credentials go into the request depends on the version. Below 311,
                        ' the user name and encrypted password are copied as they are. From 311 up
                        ' with a remote host, the user name is blank and the password field holds
                        ' the computed string. From 311 up without a remote host, both fields are
                        ' left unset.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            MyGet_Tag_Parameter_Value.UserName = MyUserAndPassword.User
                            MyGet_Tag_Parameter_Value.EncryptedPassword = MyUserAndPassword.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                MyGet_Tag_Parameter_Value.UserName = ""
                                MyGet_Tag_Parameter_Value.EncryptedPassword = ABFunctions.ComputeABAsString(MyUserAndPassword.User, MyUserAndPassword.PasswordEncrypted)
                            End If
                        End If
                        ' The request asks for the "DataType" property of the tag's "Value"
                        ' parameter. The tag's own name (ParameterName) goes into TagName and the
                        ' group path (LastProperty) into ReferenceGroup, matching the argument
                        ' order of the object-array request below.
                        MyGet_Tag_Parameter_Value.ParameterName = "Value"
                        MyGet_Tag_Parameter_Value.PropertyName = "DataType"
                        MyGet_Tag_Parameter_Value.TagName = ParameterName
                        MyGet_Tag_Parameter_Value.ReferenceGroup = LastProperty
                        ' The inner request is serialized alone, and its bytes become the
                        ' DataAsBytes payload of an outer OASPacket. The outer packet is then
                        ' serialized again for sending, so the server decodes two protobuf layers.
                        ProtoBuf.Serializer.Serialize(Of Get_Tag_Parameter_Value)(MySendMemoryStream, MyGet_Tag_Parameter_Value)
                        Dim getTagParameterValueData As Byte() = MySendMemoryStream.ToArray
                        Dim MySend As New IO.MemoryStream
                        Dim MyOASPacket As New OASPacket
                        ' A remote host needs the V2 remote-host packet version, with the host
                        ' name in LDCHost and LDCMode set to ToByte. The local server uses the V1
                        ' main packet version and leaves the LDC fields unset.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            MyOASPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            MyOASPacket.LDCMode = OASPacketLDCMode.ToByte
                            MyOASPacket.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            MyOASPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' This is the same command that the object-array request names as the
                        ' string "SecureGetTag_Parameter_Value".
                        MyOASPacket.CommandNumber = OPCWCF_10.OASPacketNumber.SecureGetTag_Parameter_Value
                        MyOASPacket.DataAsBytes = getTagParameterValueData
                        ProtoBuf.Serializer.Serialize(Of OASPacket)(MySend, MyOASPacket)
                        ' The last argument tells SecureFENREVELProtobuf whether a remote host is
                        ' involved, and the bytes it returns are the server's reply packet.
                        Dim SendPacket As Byte() = m_OPCWCF.SecureFENREVELProtobuf(MySend.ToArray(), MyNetworkUserAndPassword.User, MyNetworkUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        ' From version 311 up, the reply must go through ABFunctions.ConfigUnPack
                        ' before it can be deserialized. It is given the computed credential
                        ' string and a client instance ID. That ID is the same computed string for
                        ' a remote host, or m_OPCWCF.BaseInstanceID() for the local server.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                            Dim clientInstanceID As String = ""
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                clientInstanceID = ABFunctions.ComputeABAsString(MyUserAndPassword.User, MyUserAndPassword.PasswordEncrypted)
                            Else
                                clientInstanceID = m_OPCWCF.BaseInstanceID()
                            End If
                            Try
                                ' If unpacking throws, the method returns "" straight away instead
                                ' of trying to deserialize unreadable bytes.
                                SendPacket = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(MyUserAndPassword.User, MyUserAndPassword.PasswordEncrypted), clientInstanceID, SendPacket)
                            Catch ex As Exception
                                Return ""
                            End Try
                        End If
                        ' Below version 311 the reply bytes are read as they are; from 311 up they
                        ' are the unpacked bytes.
                        Dim MyReceive As New IO.MemoryStream(SendPacket)

                        ' Only a Result of exactly "Success" is used, and its value is then turned
                        ' into text with CStr. Any other result gives "". A missing OASValue
                        ' throws, which the outer Catch turns into "".
                        Dim GetReturnValue As Result_OASValue = ProtoBuf.Serializer.Deserialize(Of Result_OASValue)(MyReceive)
                        If GetReturnValue.Result = "Success" Then
                            Return CStr(GetReturnValue.OASValue.GetValue)
                        Else
                            Return ""
                        End If
                    Else
                        ' Both object-array requests carry the same inner array of seven values:
                        ' 1, the user name, the encrypted password, "Value", "DataType",
                        ' ParameterName and LastProperty. Unlike the protobuf path from 311 up,
                        ' the credentials here are always sent as they are.
                        Dim ReturnValue() As Object
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ' For a remote host, the inner array is wrapped as {2, 1, host, "",
                            ' command, arguments}. The result is packed by
                            ' ClassByteConvert.ToByte, sent through SecureWelreZo, and the reply
                            ' is unpacked by FromByte.
                            ReturnValue = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetTag_Parameter_Value", New Object() {1, MyUserAndPassword.User, MyUserAndPassword.PasswordEncrypted, "Value", "DataType", ParameterName, LastProperty}})))
                        Else
                            ' For the local server, the wrapper is the shorter {1, command,
                            ' arguments}, with no host entry.
                            ReturnValue = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetTag_Parameter_Value", New Object() {1, MyUserAndPassword.User, MyUserAndPassword.PasswordEncrypted, "Value", "DataType", ParameterName, LastProperty}})))
                        End If
                        ' A reply that unpacks to Nothing gives "". Otherwise element 0 holds the
                        ' status and element 1 the data type text.
                        If ReturnValue Is Nothing Then
                            Return ""
                        Else
                            ' A "Success" reply with fewer than two elements throws when element 1
                            ' is read. The outer Catch turns that into "".
                            If ReturnValue(0) = "Success" Then
                                Return CStr(ReturnValue(1))
                            Else
                                Return ""
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception from parsing, serializing, the transport calls or the
                    ' conversions inside the Try ends here and becomes "".
                    Return ""
                End Try
            Else
                Return ""
            End If
        Else
            ' Every name that does not end in ".Value" is answered locally from the text after its
            ' last period, with no credentials and no version check. Example:
            ' "\\host\Tank1.HighAlarmPriority" gives "HighAlarmPriority" and then "Integer"; any
            ' host prefix is simply ignored.
            Dim TagExtraPeriodLocation As Integer = TagName.LastIndexOf(".")
            TagExtraPeriodLocation = TagName.LastIndexOf(".")
            ' A name with no period has no field part to look up, so it falls through to the final
            ' "".
            If TagExtraPeriodLocation > -1 Then
                Dim TagExtra As String = TagName.Substring(TagExtraPeriodLocation + 1)
                ' The whole field text must equal one entry, and the first matching Case returns.
                ' So "Bit5" matches nothing, because the bit entries always use two digits, and a
                ' bare "Priority" returns "" because only the prefixed alarm forms are listed.
                Select Case TagExtra
                    ' Tag-level Boolean fields: the 64 bit fields Bit00 to Bit63, plus quality,
                    ' read/write, enable and reset switches. Example: "Tank1.Bit07" returns
                    ' "Boolean".
                    Case "Bit00", "Bit01", "Bit02", "Bit03", "Bit04", "Bit05", "Bit06", "Bit07", "Bit08", "Bit09",
                     "Bit10", "Bit11", "Bit12", "Bit13", "Bit14", "Bit15", "Bit16", "Bit17", "Bit18", "Bit19",
                     "Bit20", "Bit21", "Bit22", "Bit23", "Bit24", "Bit25", "Bit26", "Bit27", "Bit28", "Bit29",
                     "Bit30", "Bit31", "Bit32", "Bit33", "Bit34", "Bit35", "Bit36", "Bit37", "Bit38", "Bit39",
                     "Bit40", "Bit41", "Bit42", "Bit43", "Bit44", "Bit45", "Bit46", "Bit47", "Bit48", "Bit49",
                     "Bit50", "Bit51", "Bit52", "Bit53", "Bit54", "Bit55", "Bit56", "Bit57", "Bit58", "Bit59",
                     "Bit60", "Bit61", "Bit62", "Bit63", "AcknowledgeAlarmsEnable", "AlarmsDailyTimeRangeDisable",
                     "AlarmsDateRangeDisable", "BitmaskCompress", "EnableBitmask", "IsReadOnly", "IsWriteOnly",
                     "JSONStructureFromTag", "LimitWrites", "OneOrMoreAlarmsDisabled", "OneOrMoreAlarmsPotentiallyDisabled",
                     "OPCDeviceRead", "OPCEnumerate", "OPCItemKeepOnScan", "OverrideOPCQualityWhenBad", "Quality",
                     "QualityActual", "Quality_ResetCountsAndTime", "ReadOnlyValue", "ResetValue", "TargetEnable",
                     "TargetWriteContinuously", "TimeOnAndCountsEnable", "TimeOnAndCountsReset",
                     "TimeOnAndCountsResetEnable", "Total_Enable", "Total_Active", "Total_Active_By_Tag",
                     "Total_Gain_By_Tag", "Total_Reset_Daily", "Total_Reset_Monthly", "Total_Reset_By_Tag", "TrendPoint",
                     "WriteOnlyValue"
                        Return "Boolean"

                    ' Tag-level text fields: addresses, names, descriptions, units, and the string
                    ' forms of timestamps.
                    Case "ABAddress", "AlarmsDateRangeDisableEndString", "AlarmsDateRangeDisableStartString", "Bitmask",
                     "DataSource", "DataType", "DefaultValueDataTypeWhenBad", "Description", "Document",
                     "JSONStructureTag", "OPCDeviceReadTag", "OPCItem", "PreviousTimestampString", "SiemensAddress",
                     "SimulationType", "SourceWhenBad", "Tag", "TagID", "TagName", "TagNameWithoutGroups",
                     "TargetOPCItem", "TimeOnAndCountsResetTag", "TimeOnUnits", "TimestampString",
                     "TimestampPolledString", "Total_Active_Tag", "Total_Gain_Tag", "Total_Reset_Tag", "UDPClientTag",
                     "Units"
                        Return "String"

                    ' These four fields return "NVarchar" rather than "String", so callers can
                    ' tell them apart from ordinary text fields.
                    Case "AcknowledgeAlarmsGroups", "Calculation", "JSONStructure", "OPCEnumerateStrings"
                        Return "NVarchar"

                    ' Hour and minute settings and OPCQuality return "Short".
                    Case "AlarmsDailyTimeRangeDisableEndHour", "AlarmsDailyTimeRangeDisableEndMinute",
                    "AlarmsDailyTimeRangeDisableStartHour", "AlarmsDailyTimeRangeDisableStartMinute", "OPCQuality",
                     "TimeOnAndCountsDailyResetHour", "TimeOnAndCountsDailyResetMinute", "Total_Reset_Hour",
                     "Total_Reset_Minute"
                        Return "Short"

                    ' The timestamps themselves return "Date". Their Ticks and UNIX forms are in
                    ' the "Long" group, and their String forms are in the "String" group.
                    Case "AlarmsDateRangeDisableEnd", "AlarmsDateRangeDisableStart", "PreviousTimestamp", "Timestamp",
                     "TimestampPolled"
                        Return "Date"

                    ' Scaling, range, rate, deadband, total and time-on fields return "Double".
                    Case "Gain", "HighRange", "LowRange", "Offset", "OPCUpdateRate", "ResetTimeDelay", "SimulationRate",
                     "TargetFloatDeadband", "TargetOPCUpdateRate", "TargetWriteContinuouslyFrequency",
                     "TimeOnAndCountsPeriod1", "TimeOnAndCountsPeriod2", "Total", "TotalAverage", "TotalPrevious",
                     "TotalPreviousAverage", "Total_Sample_Rate", "Total_Gain", "Total_Initial", "ValueTimeOn",
                     "ValueTimeOnCurrentDay", "ValueTimeOnPeriod1", "ValueTimeOnPeriod2", "ValueTimeOnTotal"
                        Return "Double"

                    ' Counters and the Ticks and UNIX timestamps return "Long".
                    Case "PreviousTimestampTicks", "Quality_BadCount", "Quality_BadReadCount", "Quality_BadWriteCount",
                        "Quality_GoodCount", "Quality_GoodReadCount", "Quality_GoodWriteCount", "TimestampTicks",
                         "TimestampUNIX", "TimestampPolledTicks", "TimestampPolledUNIX", "TotalSamples",
                         "TotalPreviousSamples", "ValueCountCurrentDay", "ValueCountPeriod1", "ValueCountPeriod2",
                         "ValueCountTotal"
                        Return "Long"

                    ' From here the table repeats one pattern for each alarm family: HighHigh,
                    ' High, Low, LowLow, Digital and ROC. Each family has Boolean, String,
                    ' NVarchar, Short, Integer, Date and Long groups, with the family name as
                    ' prefix. A field added to one family is found only there unless it is also
                    ' listed for the others.
                    Case "AlarmStatusHighHigh", "HighHighAlarmAcknowledge", "HighHighAlarmAcknowledged",
                    "HighHighAlarmActive", "HighHighAlarmDailyTimeRangeDisable", "HighHighAlarmDateRangeDisable",
                     "HighHighAlarmEnable", "HighHighAlarmEnableWithTag", "HighHighAlarmIsReadOnly",
                     "HighHighAlarmLatchEnable", "HighHighAlarmLatchReset", "HighHighAlarmLimitWrites",
                     "HighHighAlarmLogAsEvent", "HighHighAlarmOPCDeviceRead", "HighHighAlarmOverrideOPCQualityWhenBad",
                     "HighHighAlarmQuality", "HighHighAlarmQualityActual", "HighHighAlarmReadOnlyValue",
                     "HighHighAlarmTimeOnAndCountsEnable", "HighHighAlarmTimeOnAndCountsReset",
                     "HighHighAlarmTimeOnAndCountsResetEnable", "HighHighAlarmTrendPoint"
                        Return "Boolean"

                    Case "HighHighAlarmABAddress", "HighHighAlarmDataSource",
                    "HighHighAlarmDateRangeDisableEndString", "HighHighAlarmDateRangeDisableStartString",
                    "HighHighAlarmDefaultValueDataTypeWhenBad", "HighHighAlarmDocument",
                    "HighHighAlarmDynamicAlarmText", "HighHighAlarmDynamicAlarmTextTag", "HighHighAlarmEnableTag",
                    "HighHighAlarmGroup", "HighHighAlarmOPCDeviceReadTag", "HighHighAlarmOPCItem",
                     "HighHighAlarmPreviousTimestampString", "HighHighAlarmSiemensAddress", "HighHighAlarmSimulationType",
                     "HighHighAlarmSourceWhenBad", "HighHighAlarmTag", "HighHighAlarmTagID", "HighHighAlarmText",
                     "HighHighAlarmTextValue", "HighHighAlarmTimeOnAndCountsResetTag", "HighHighAlarmTimeOnUnits",
                     "HighHighAlarmTimestampString", "HighHighAlarmTimestampPolledString", "HighHighAlarmUDPClientTag",
                     "HighHighAlarmUnits"
                        Return "String"

                    ' Calculation is the only NVarchar field in each alarm family.
                    Case "HighHighAlarmCalculation"
                        Return "NVarchar"

                    ' Besides the hour and minute fields and OPCQuality, the alarm families list a
                    ' TimeStampOffset field as "Short", which the tag-level table does not have.
                    Case "HighHighAlarmDailyTimeRangeDisableEndHour", "HighHighAlarmDailyTimeRangeDisableEndMinute",
                    "HighHighAlarmDailyTimeRangeDisableStartHour", "HighHighAlarmDailyTimeRangeDisableStartMinute",
                     "HighHighAlarmOPCQuality", "HighHighAlarmTimeOnAndCountsDailyResetHour",
                     "HighHighAlarmTimeOnAndCountsDailyResetMinute", "HighHighAlarmTimeStampOffset"
                        Return "Short"

                    ' Priority is the only field in the whole table that returns "Integer", and it
                    ' appears once in each alarm family.
                    Case "HighHighAlarmPriority"
                        Return "Integer"

                    Case "HighHighAlarmDateRangeDisableEnd", "HighHighAlarmDateRangeDisableStart",
                    "HighHighAlarmPreviousTimestamp", "HighHighAlarmTimestamp", "HighHighAlarmTimestampPolled"
                        Return "Date"

                    ' The counter fields put "Alarm" first (for example AlarmHighHighCountTotal),
                    ' while the other fields in the family start with "HighHighAlarm". Both
                    ' spellings must be kept exactly as they are for a match.
                    Case "HighHighAlarmPreviousTimestampTicks", "HighHighAlarmTimestampTicks", "HighHighAlarmTimestampUNIX",
                        "HighHighAlarmTimestampPolledTicks", "HighHighAlarmTimestampPolledUNIX",
                        "AlarmHighHighCountCurrentDay", "AlarmHighHighCountPeriod1", "AlarmHighHighCountPeriod2",
                        "AlarmHighHighCountTotal"
                        Return "Long"

                    ' High alarm family, laid out the same way as HighHigh.
                    Case "AlarmStatusHigh", "HighAlarmAcknowledge", "HighAlarmAcknowledged", "HighAlarmActive",
                    "HighAlarmDailyTimeRangeDisable", "HighAlarmDateRangeDisable", "HighAlarmEnable",
                     "HighAlarmEnableWithTag", "HighAlarmIsReadOnly", "HighAlarmLatchEnable", "HighAlarmLatchReset",
                     "HighAlarmLimitWrites", "HighAlarmLogAsEvent", "HighAlarmOPCDeviceRead",
                     "HighAlarmOverrideOPCQualityWhenBad", "HighAlarmQuality", "HighAlarmQualityActual",
                     "HighAlarmReadOnlyValue", "HighAlarmTimeOnAndCountsEnable", "HighAlarmTimeOnAndCountsReset",
                     "HighAlarmTimeOnAndCountsResetEnable", "HighAlarmTrendPoint"
                        Return "Boolean"

                    Case "HighAlarmABAddress", "HighAlarmDataSource", "HighAlarmDateRangeDisableEndString", "HighAlarmDateRangeDisableStartString",
                    "HighAlarmDefaultValueDataTypeWhenBad", "HighAlarmDocument", "HighAlarmDynamicAlarmText",
                    "HighAlarmDynamicAlarmTextTag", "HighAlarmEnableTag", "HighAlarmGroup", "HighAlarmOPCDeviceReadTag",
                     "HighAlarmOPCItem", "HighAlarmPreviousTimestampString", "HighAlarmSiemensAddress",
                     "HighAlarmSimulationType", "HighAlarmSourceWhenBad", "HighAlarmTag", "HighAlarmTagID", "HighAlarmText",
                     "HighAlarmTextValue", "HighAlarmTimeOnAndCountsResetTag", "HighAlarmTimeOnUnits",
                     "HighAlarmTimestampString", "HighAlarmTimestampPolledString", "HighAlarmUDPClientTag", "HighAlarmUnits"
                        Return "String"

                    Case "HighAlarmCalculation"
                        Return "NVarchar"

                    Case "HighAlarmDailyTimeRangeDisableEndHour", "HighAlarmDailyTimeRangeDisableEndMinute",
                    "HighAlarmDailyTimeRangeDisableStartHour", "HighAlarmDailyTimeRangeDisableStartMinute",
                     "HighAlarmOPCQuality", "HighAlarmTimeOnAndCountsDailyResetHour",
                     "HighAlarmTimeOnAndCountsDailyResetMinute", "HighAlarmTimeStampOffset"
                        Return "Short"

                    Case "HighAlarmPriority"
                        Return "Integer"

                    Case "HighAlarmDateRangeDisableEnd", "HighAlarmDateRangeDisableStart", "HighAlarmPreviousTimestamp",
                    "HighAlarmTimestamp", "HighAlarmTimestampPolled"
                        Return "Date"

                    Case "HighAlarmPreviousTimestampTicks", "HighAlarmTimestampTicks", "HighAlarmTimestampUNIX",
                        "HighAlarmTimestampPolledTicks", "HighAlarmTimestampPolledUNIX", "AlarmHighCountCurrentDay",
                        "AlarmHighCountPeriod1", "AlarmHighCountPeriod2", "AlarmHighCountTotal"
                        Return "Long"

                    ' Low alarm family, laid out the same way.
                    Case "AlarmStatusLow", "LowAlarmAcknowledge", "LowAlarmAcknowledged", "LowAlarmActive",
                    "LowAlarmDailyTimeRangeDisable", "LowAlarmDateRangeDisable", "LowAlarmEnable", "LowAlarmEnableWithTag",
                     "LowAlarmIsReadOnly", "LowAlarmLatchEnable", "LowAlarmLatchReset", "LowAlarmLimitWrites",
                     "LowAlarmLogAsEvent", "LowAlarmOPCDeviceRead", "LowAlarmOverrideOPCQualityWhenBad", "LowAlarmQuality",
                     "LowAlarmQualityActual", "LowAlarmReadOnlyValue", "LowAlarmTimeOnAndCountsEnable",
                     "LowAlarmTimeOnAndCountsReset", "LowAlarmTimeOnAndCountsResetEnable", "LowAlarmTrendPoint"
                        Return "Boolean"

                    Case "LowAlarmABAddress", "LowAlarmDataSource", "LowAlarmDateRangeDisableEndString",
                    "LowAlarmDateRangeDisableStartString", "LowAlarmDefaultValueDataTypeWhenBad", "LowAlarmDocument",
                    "LowAlarmDynamicAlarmText", "LowAlarmDynamicAlarmTextTag", "LowAlarmEnableTag", "LowAlarmGroup",
                     "LowAlarmOPCDeviceReadTag", "LowAlarmOPCItem", "LowAlarmPreviousTimestampString", "LowAlarmSiemensAddress",
                     "LowAlarmSimulationType", "LowAlarmSourceWhenBad", "LowAlarmTag", "LowAlarmTagID", "LowAlarmText",
                     "LowAlarmTextValue", "LowAlarmTimeOnAndCountsResetTag", "LowAlarmTimeOnUnits", "LowAlarmTimestampString",
                     "LowAlarmTimestampPolledString", "LowAlarmUDPClientTag", "LowAlarmUnits"
                        Return "String"

                    Case "LowAlarmCalculation"
                        Return "NVarchar"

                    Case "LowAlarmDailyTimeRangeDisableEndHour", "LowAlarmDailyTimeRangeDisableEndMinute",
                    "LowAlarmDailyTimeRangeDisableStartHour", "LowAlarmDailyTimeRangeDisableStartMinute",
                     "LowAlarmOPCQuality", "LowAlarmTimeOnAndCountsDailyResetHour", "LowAlarmTimeOnAndCountsDailyResetMinute",
                     "LowAlarmTimeStampOffset"
                        Return "Short"

                    Case "LowAlarmPriority"
                        Return "Integer"

                    Case "LowAlarmDateRangeDisableEnd", "LowAlarmDateRangeDisableStart", "LowAlarmPreviousTimestamp",
                    "LowAlarmTimestamp", "LowAlarmTimestampPolled"
                        Return "Date"

                    Case "LowAlarmPreviousTimestampTicks", "LowAlarmTimestampTicks", "LowAlarmTimestampUNIX",
                         "LowAlarmTimestampPolledTicks", "LowAlarmTimestampPolledUNIX", "AlarmLowCountCurrentDay",
                         "AlarmLowCountPeriod1", "AlarmLowCountPeriod2", "AlarmLowCountTotal"
                        Return "Long"

                    ' LowLow alarm family, laid out the same way.
                    Case "AlarmStatusLowLow", "LowLowAlarmAcknowledge", "LowLowAlarmAcknowledged", "LowLowAlarmActive",
                    "LowLowAlarmDailyTimeRangeDisable", "LowLowAlarmDateRangeDisable", "LowLowAlarmEnable",
                     "LowLowAlarmEnableWithTag", "LowLowAlarmIsReadOnly", "LowLowAlarmLatchEnable", "LowLowAlarmLatchReset",
                     "LowLowAlarmLimitWrites", "LowLowAlarmLogAsEvent", "LowLowAlarmOPCDeviceRead",
                     "LowLowAlarmOverrideOPCQualityWhenBad", "LowLowAlarmQuality", "LowLowAlarmQualityActual",
                     "LowLowAlarmReadOnlyValue", "LowLowAlarmTimeOnAndCountsEnable", "LowLowAlarmTimeOnAndCountsReset",
                     "LowLowAlarmTimeOnAndCountsResetEnable", "LowLowAlarmTrendPoint"
                        Return "Boolean"

                    Case "LowLowAlarmABAddress", "LowLowAlarmDataSource", "LowLowAlarmDateRangeDisableEndString",
                    "LowLowAlarmDateRangeDisableStartString", "LowLowAlarmDefaultValueDataTypeWhenBad", "LowLowAlarmDocument",
                    "LowLowAlarmDynamicAlarmText", "LowLowAlarmDynamicAlarmTextTag", "LowLowAlarmEnableTag",
                    "LowLowAlarmGroup", "LowLowAlarmOPCDeviceReadTag", "LowLowAlarmOPCItem",
                     "LowLowAlarmPreviousTimestampString", "LowLowAlarmSiemensAddress", "LowLowAlarmSimulationType",
                     "LowLowAlarmSourceWhenBad", "LowLowAlarmTag", "LowLowAlarmTagID", "LowLowAlarmText", "LowLowAlarmTextValue",
                     "LowLowAlarmTimeOnAndCountsResetTag", "LowLowAlarmTimeOnUnits", "LowLowAlarmTimestampString",
                     "LowLowAlarmTimestampPolledString", "LowLowAlarmUDPClientTag", "LowLowAlarmUnits"
                        Return "String"

                    Case "LowLowAlarmCalculation"
                        Return "NVarchar"

                    Case "LowLowAlarmDailyTimeRangeDisableEndHour", "LowLowAlarmDailyTimeRangeDisableEndMinute",
                    "LowLowAlarmDailyTimeRangeDisableStartHour", "LowLowAlarmDailyTimeRangeDisableStartMinute",
                     "LowLowAlarmOPCQuality", "LowLowAlarmTimeOnAndCountsDailyResetHour",
                     "LowLowAlarmTimeOnAndCountsDailyResetMinute", "LowLowAlarmTimeStampOffset"
                        Return "Short"

                    Case "LowLowAlarmPriority"
                        Return "Integer"

                    Case "LowLowAlarmDateRangeDisableEnd", "LowLowAlarmDateRangeDisableStart", "LowLowAlarmPreviousTimestamp",
                    "LowLowAlarmTimestamp", "LowLowAlarmTimestampPolled"
                        Return "Date"

                    Case "LowLowAlarmPreviousTimestampTicks", "LowLowAlarmTimestampTicks", "LowLowAlarmTimestampUNIX",
                         "LowLowAlarmTimestampPolledTicks", "LowLowAlarmTimestampPolledUNIX", "AlarmLowLowCountCurrentDay",
                         "AlarmLowLowCountPeriod1", "AlarmLowLowCountPeriod2", "AlarmLowLowCountTotal"
                        Return "Long"

                    ' The Digital family has one Boolean the other families lack:
                    ' DigitalAlarmLimit, which is the last entry in this group.
                    Case "AlarmStatusDigital", "DigitalAlarmAcknowledge", "DigitalAlarmAcknowledged",
                    "DigitalAlarmActive", "DigitalAlarmDailyTimeRangeDisable", "DigitalAlarmDateRangeDisable",
                     "DigitalAlarmEnable", "DigitalAlarmEnableWithTag", "DigitalAlarmIsReadOnly", "DigitalAlarmLatchEnable",
                     "DigitalAlarmLatchReset", "DigitalAlarmLimitWrites", "DigitalAlarmLogAsEvent",
                     "DigitalAlarmOPCDeviceRead", "DigitalAlarmOverrideOPCQualityWhenBad", "DigitalAlarmQuality",
                     "DigitalAlarmQualityActual", "DigitalAlarmReadOnlyValue", "DigitalAlarmTimeOnAndCountsEnable",
                     "DigitalAlarmTimeOnAndCountsReset", "DigitalAlarmTimeOnAndCountsResetEnable", "DigitalAlarmTrendPoint",
                     "DigitalAlarmLimit"
                        Return "Boolean"

                    Case "DigitalAlarmABAddress", "DigitalAlarmDataSource", "DigitalAlarmDateRangeDisableEndString",
                    "DigitalAlarmDateRangeDisableStartString", "DigitalAlarmDefaultValueDataTypeWhenBad", "DigitalAlarmDocument",
                    "DigitalAlarmDynamicAlarmText", "DigitalAlarmDynamicAlarmTextTag", "DigitalAlarmEnableTag",
                    "DigitalAlarmGroup", "DigitalAlarmOPCDeviceReadTag", "DigitalAlarmOPCItem",
                     "DigitalAlarmPreviousTimestampString", "DigitalAlarmSiemensAddress", "DigitalAlarmSimulationType",
                     "DigitalAlarmSourceWhenBad", "DigitalAlarmTag", "DigitalAlarmTagID", "DigitalAlarmText",
                     "DigitalAlarmTextValue", "DigitalAlarmTimeOnAndCountsResetTag", "DigitalAlarmTimeOnUnits", "DigitalAlarmTimestampString",
                     "DigitalAlarmTimestampPolledString", "DigitalAlarmUDPClientTag", "DigitalAlarmUnits"
                        Return "String"

                    Case "DigitalAlarmCalculation"
                        Return "NVarchar"

                    Case "DigitalAlarmDailyTimeRangeDisableEndHour", "DigitalAlarmDailyTimeRangeDisableEndMinute",
                    "DigitalAlarmDailyTimeRangeDisableStartHour", "DigitalAlarmDailyTimeRangeDisableStartMinute",
                     "DigitalAlarmOPCQuality", "DigitalAlarmTimeOnAndCountsDailyResetHour",
                     "DigitalAlarmTimeOnAndCountsDailyResetMinute", "DigitalAlarmTimeStampOffset"
                        Return "Short"

                    Case "DigitalAlarmPriority"
                        Return "Integer"

                    Case "DigitalAlarmDateRangeDisableEnd", "DigitalAlarmDateRangeDisableStart", "DigitalAlarmPreviousTimestamp",
                    "DigitalAlarmTimestamp", "DigitalAlarmTimestampPolled"
                        Return "Date"

                    Case "DigitalAlarmPreviousTimestampTicks", "DigitalAlarmTimestampTicks", "DigitalAlarmTimestampUNIX",
                         "DigitalAlarmTimestampPolledTicks", "DigitalAlarmTimestampPolledUNIX", "AlarmDigitalCountCurrentDay",
                         "AlarmDigitalCountPeriod1", "AlarmDigitalCountPeriod2", "AlarmDigitalCountTotal"
                        Return "Long"

                    ' ROC alarm family, laid out the same way as the others.
                    Case "AlarmStatusROC", "ROCAlarmAcknowledge", "ROCAlarmAcknowledged",
                    "ROCAlarmActive", "ROCAlarmDailyTimeRangeDisable", "ROCAlarmDateRangeDisable", "ROCAlarmEnable",
                     "ROCAlarmEnableWithTag", "ROCAlarmIsReadOnly", "ROCAlarmLatchEnable",
                     "ROCAlarmLatchReset", "ROCAlarmLimitWrites", "ROCAlarmLogAsEvent", "ROCAlarmOPCDeviceRead",
                     "ROCAlarmOverrideOPCQualityWhenBad", "ROCAlarmQuality", "ROCAlarmQualityActual", "ROCAlarmReadOnlyValue",
                     "ROCAlarmTimeOnAndCountsEnable", "ROCAlarmTimeOnAndCountsReset",
                     "ROCAlarmTimeOnAndCountsResetEnable", "ROCAlarmTrendPoint"
                        Return "Boolean"

                    Case "ROCAlarmABAddress", "ROCAlarmDataSource", "ROCAlarmDateRangeDisableEndString",
                    "ROCAlarmDateRangeDisableStartString", "ROCAlarmDefaultValueDataTypeWhenBad", "ROCAlarmDocument",
                    "ROCAlarmDynamicAlarmText", "ROCAlarmDynamicAlarmTextTag", "ROCAlarmEnableTag", "ROCAlarmGroup",
                     "ROCAlarmOPCDeviceReadTag", "ROCAlarmOPCItem", "ROCAlarmPreviousTimestampString", "ROCAlarmSiemensAddress",
                     "ROCAlarmSimulationType", "ROCAlarmSourceWhenBad", "ROCAlarmTag",
                     "ROCAlarmTagID", "ROCAlarmText", "ROCAlarmTextValue", "ROCAlarmTimeOnAndCountsResetTag",
                     "ROCAlarmTimeOnUnits", "ROCAlarmTimestampString", "ROCAlarmTimestampPolledString", "ROCAlarmUDPClientTag",
                     "ROCAlarmUnits"
                        Return "String"

                    Case "ROCAlarmCalculation"
                        Return "NVarchar"

                    Case "ROCAlarmDailyTimeRangeDisableEndHour", "ROCAlarmDailyTimeRangeDisableEndMinute",
                    "ROCAlarmDailyTimeRangeDisableStartHour", "ROCAlarmDailyTimeRangeDisableStartMinute",
                     "ROCAlarmOPCQuality", "ROCAlarmTimeOnAndCountsDailyResetHour", "ROCAlarmTimeOnAndCountsDailyResetMinute",
                     "ROCAlarmTimeStampOffset"
                        Return "Short"

                    Case "ROCAlarmPriority"
                        Return "Integer"

                    Case "ROCAlarmDateRangeDisableEnd", "ROCAlarmDateRangeDisableStart", "ROCAlarmPreviousTimestamp",
                        "ROCAlarmTimestamp", "ROCAlarmTimestampPolled"
                        Return "Date"

                    Case "ROCAlarmPreviousTimestampTicks", "ROCAlarmTimestampTicks", "ROCAlarmTimestampUNIX",
                        "ROCAlarmTimestampPolledTicks", "ROCAlarmTimestampPolledUNIX", "AlarmROCCountCurrentDay",
                        "AlarmROCCountPeriod1", "AlarmROCCountPeriod2", "AlarmROCCountTotal"
                        Return "Long"

                End Select
            End If
            ' Reached when the name has no period or its field text matches no Case.
            Return ""
        End If
    End Function
#End Region

End Class
