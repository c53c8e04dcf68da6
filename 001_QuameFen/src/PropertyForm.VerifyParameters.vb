' Checks the alarm notification group settings before they are accepted, and quotes text for
' Excel. The settings live in the m_controls collection, looked up by property name, with each
' value read through Prop.PropValue. VerifyParameters runs its checks in a fixed order and stops
' at the first failure. On that failure it shows an Xceed toolkit error box naming the setting and
' returns False. It returns True only when every check passes. FullConvertForExcelForceString is a
' separate helper that wraps a string in double quotes so Excel keeps it as text.
Imports System.Windows
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox


Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


#Region "Properties"

    ''' <summary>
    ''' Returns True when every setting is consistent, otherwise False after one error message. The
    ''' order of the checks decides which problem the user sees first: the group name, then the tag
    ''' flags, then the priorities, then the e-mail, tag-output, SMS and voice sections. Only one
    ''' message is shown per call, so a user with several problems has to correct and retry once for
    ''' each.
    ''' </summary>
    Private Function VerifyParameters() As Boolean

        ' The group name is checked before anything else, so a missing name is always the first
        ' error reported, whatever else is wrong.
        If m_controls("Name").Prop.PropValue = "" Then

            MessageBox.Show("Specify Alarm Notification Group Name First", "Alarm Notification Group Name Missing", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False

        End If


        ' A tag-driven option needs a tag name. The flag and the empty tag name must both hold to
        ' fail. Because the plain And operator evaluates both sides, both entries are read even
        ' when the flag is off.
        If (m_controls("UseTagValueToActivateNotification").Prop.PropValue = True) And (m_controls("TagForActivateNotification").Prop.PropValue = "") Then

            MessageBox.Show("Activate Notification Needs Tag Name Specified", "Activate Notification Controlled by Tag", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False

        End If


        ' This runs whether or not e-mail alarms are enabled. So the tag name for the To address
        ' is required whenever its flag is set, and the e-mail block later can rely on it.
        If (m_controls("UseTagValueForEMailToAddress").Prop.PropValue = True) And (m_controls("TagForEMailToAddress").Prop.PropValue = "") Then

            MessageBox.Show("Setting EMail To Address from Tag Needs Tag Name Specified", "EMail To Address Controlled by Tag", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False

        End If

        ' Same rule as the To-address tag, applied to the resend To address, and also outside the
        ' e-mail block.
        If (m_controls("UseTagValueForEMailResendToAddress").Prop.PropValue = True) And (m_controls("TagForEMailResendToAddress").Prop.PropValue = "") Then

            MessageBox.Show("Setting EMail Resend To Address from Tag Needs Tag Name Specified", "EMail Resend To Address Controlled by Tag", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False

        End If


        ' This is only a numeric test. Range and the whole-number check come later, after both
        ' priorities have passed it.
        If Not (IsNumeric(m_controls("MinPriority").Prop.PropValue)) Then

            MessageBox.Show("The Minimum Priority Is Not a Number", "Minimum Priority Filter is not a Valid Number", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False

        End If


        ' Maximum gets the same numeric test. A failure here is reported only when the minimum
        ' already passed.
        If Not (IsNumeric(m_controls("MaxPriority").Prop.PropValue)) Then

            MessageBox.Show("The Maximum Priority Is Not a Number", "Maximum Priority Filter is not a Valid Number", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False

        End If

        ' Both priorities have already passed IsNumeric above, so these conversions only see text
        ' that IsNumeric accepted. Values that are not whole numbers in Integer range are reported
        ' here. Equal limits pass, for example Min 5 and Max 5,
        ' while Min 5 and Max 3 are rejected.
        Dim minPriority As Integer
        Dim maxPriority As Integer
        ' AndAlso stops after the first failed parse, so the maximum is parsed only when the
        ' minimum succeeded. Either failure gives the same combined message.
        If Not (Integer.TryParse(CStr(m_controls("MinPriority").Prop.PropValue), minPriority) AndAlso Integer.TryParse(CStr(m_controls("MaxPriority").Prop.PropValue), maxPriority)) Then

            MessageBox.Show("The Minimum or Maximum Priority Is Not a Whole Number", "Minimum/Maximum Priority Filter is not a Valid Number", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False

        End If

        ' Both values are now valid Integers. This is the only cross-field range rule in the
        ' method.
        If minPriority > maxPriority Then

            MessageBox.Show("The Minimum Priority Is Greater Than the Maximum Priority", "Minimum/Maximum Priority Filter is not a Valid Number", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False

        End If


        ' All e-mail checks below apply only when e-mail alarms are switched on. With the flag
        ' off, blank servers, addresses or ports are accepted.
        If m_controls("EMailAlarms").Prop.PropValue = True Then

            'Check to see if the Resend Time is a valid value
            If (m_controls("EMailResend").Prop.PropValue = True) Then

                ' The resend delay only has to be numeric when resending is enabled. A blank or
                ' non-numeric delay is ignored otherwise.
                If Not (IsNumeric(m_controls("ResendTimeDelay").Prop.PropValue)) Then

                    MessageBox.Show("The Resend Time Delay is invalid.", "Resend Time Delay is not a Valid Number", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False

                End If

            End If

            'Check to see if the From Field is blank
            If m_controls("EMailFromAddress").Prop.PropValue = "" Then

                MessageBox.Show("The From Address is blank", "From E-Mail Address is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If


            ' A blank To address is allowed when the To address comes from a tag. The check above
            ' already ensured that such a tag has a name. For example, a blank address with the
            ' tag flag set passes. The same blank address with the flag cleared fails here.
            If (m_controls("EMailToAddress").Prop.PropValue = "") And (Not (m_controls("UseTagValueForEMailToAddress").Prop.PropValue = True)) Then

                MessageBox.Show("The To Address is blank", "To E-Mail Addresses is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False
                
            End If

            ' The outgoing server only has to be non-blank. Its format is not examined.
            If m_controls("EMailOutgoingMailServer").Prop.PropValue = "" Then

                MessageBox.Show("The Outgoing Mail Server is blank", "To E-Mail Outgoing Mail Server is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If

            ' IsNumeric only tests that the text reads as a number. The value is not limited to a
            ' port range here, so any numeric text passes.
            If Not (IsNumeric(m_controls("EMailOutgoingPortNumber").Prop.PropValue)) Then

                MessageBox.Show("The Outgoing Port Number is invalid", "To E-Mail Outgoing Port Number is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If


            ' A username and password are needed only when credentials are turned on. Without
            ' credentials, both may stay blank.
            If (m_controls("EMailUseCredentials").Prop.PropValue = True) Then
            
                ' The username is tested before the password, so when both are blank the username
                ' message appears.
                If m_controls("EMailUsername").Prop.PropValue = "" Then

                    MessageBox.Show("The Username is blank", "To E-Mail Username is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False

                End If

                If m_controls("EMailPassword").Prop.PropValue = "" Then

                    MessageBox.Show("The Password is blank", "To E-Mail Password is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False

                End If
                
            End If

            'Check to see if the Disable sending mail for a time gap is a valid number
            If (m_controls("EMailDisableSendingMultipleEMails").Prop.PropValue = True) Then

                ' The minutes value is validated only when repeated e-mails are being suppressed.
                If Not (IsNumeric(m_controls("EMailDisableSendingTimePeriodMinutes").Prop.PropValue)) Then

                    MessageBox.Show("The Time Period for disabling multiple E-mails is invalid.", "Disable time period is not a Valid Number", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False

                End If

            End If


            ' The incoming port is checked whenever e-mail alarms are on, even when
            ' acknowledgement by e-mail is off. A blank incoming port therefore stops validation
            ' for any e-mail configuration.
            If Not (IsNumeric(m_controls("EMailIncomingPortNumber").Prop.PropValue)) Then

                MessageBox.Show("The Incoming Port Number is invalid", "Incoming Port Number is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If

            ' The flag value is used directly as the condition, without comparing it to True. The
            ' server, username and password below are required only when acknowledgement is
            ' enabled.
            If (m_controls("EMailEnableAcknowledge").Prop.PropValue) Then

                ' Server, username and password are checked in that order, and the first blank one
                ' is reported.
                If m_controls("EMailIncomingMailServer").Prop.PropValue = "" Then

                    MessageBox.Show("The Incoming Mail Server is blank", "Incoming Mail Server is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False

                End If

                If m_controls("EMailIncomingUsername").Prop.PropValue = "" Then

                    MessageBox.Show("The Incoming Username is blank", "Incoming Mail Username is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False

                End If

                If m_controls("EMailIncomingPassword").Prop.PropValue = "" Then

                    MessageBox.Show("The Incoming Password is blank", "Incoming Mail Password is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False


                End If

            End If

        End If

        ' Each tag output that is switched on needs a tag name. Every branch returns, so this
        ' ElseIf chain behaves like separate checks and reports only the first output in this
        ' order that lacks a name.
        If m_controls("UseTagValueForActiveAlarms").Prop.PropValue = True AndAlso m_controls("TagForActiveAlarms").Prop.PropValue = "" Then
            MessageBox.Show("The Tag for Active Alarms is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False
        ElseIf m_controls("UseTagValueForActiveNotAckedAlarms").Prop.PropValue = True AndAlso m_controls("TagForActiveNotAckedAlarms").Prop.PropValue = "" Then
            MessageBox.Show("The Tag for Active Alarms that are not Acknowledged is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False
        ElseIf m_controls("UseTagValueForActiveAckedAlarms").Prop.PropValue = True AndAlso m_controls("TagForActiveAckedAlarms").Prop.PropValue = "" Then
            MessageBox.Show("The Tag for Active Alarms that are Acknowledged is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False
        ElseIf m_controls("UseTagValueForNotActiveNotAckedAlarms").Prop.PropValue = True AndAlso m_controls("TagForNotActiveNotAckedAlarms").Prop.PropValue = "" Then
            MessageBox.Show("The Tag for Alarms Not Active and Not Acknowledged is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False
        ElseIf m_controls("UseTagValueForNotActiveAckedAlarms").Prop.PropValue = True AndAlso m_controls("TagForNotActiveAckedAlarms").Prop.PropValue = "" Then
            MessageBox.Show("The Tag for Alarms Not Active and Acknowledged is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False
        ElseIf m_controls("UseTagValueForActiveAlarmsCount").Prop.PropValue = True AndAlso m_controls("TagForActiveAlarmsCount").Prop.PropValue = "" Then
            MessageBox.Show("The Tag for Active Alarms Count is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False
        ElseIf m_controls("UseTagValueForActiveNotAckedAlarmsCount").Prop.PropValue = True AndAlso m_controls("TagForActiveNotAckedAlarmsCount").Prop.PropValue = "" Then
            MessageBox.Show("The Tag for Active Alarms that are not Acknowledged Count is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False
        ElseIf m_controls("UseTagValueForActiveAckedAlarmsCount").Prop.PropValue = True AndAlso m_controls("TagForActiveAckedAlarmsCount").Prop.PropValue = "" Then
            MessageBox.Show("The Tag for Active Alarms that are Acknowledged Count is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False
        ElseIf m_controls("UseTagValueForNotActiveNotAckedAlarmsCount").Prop.PropValue AndAlso m_controls("TagForNotActiveNotAckedAlarmsCount").Prop.PropValue = "" Then
            MessageBox.Show("The Tag for Alarms Not Active and Not Acknowledged Count is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False
        ElseIf m_controls("UseTagValueForNotActiveAckedAlarmsCount").Prop.PropValue = True AndAlso m_controls("TagForNotActiveAckedAlarmsCount").Prop.PropValue = "" Then
            MessageBox.Show("The Tag for Alarms Not Active and Acknowledged Count is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
            Return False
        End If

        ' When this output is enabled, it needs both a tag name and a numeric time period. The tag
        ' name is reported first.
        If (m_controls("UseTagValueForNumberOfActiveAlarmsInPeriod").Prop.PropValue = True) Then

            If (m_controls("TagForNumberOfActiveAlarmsInPeriod").Prop.PropValue = "") Then

                MessageBox.Show("The Tag For Number Of Active Alarms In Period is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If

            ' The time period is only tested for being numeric. Zero or negative numbers are not
            ' rejected here.
            If Not (IsNumeric(m_controls("TimePeriodForNumberOfActiveAlarms").Prop.PropValue)) Then

                MessageBox.Show("The Time Period for the Number Of Active Alarms is Invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If

        End If

        ' Same pair of rules as the active-alarms-in-period output: a tag name, then a numeric
        ' period.
        If (m_controls("UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod").Prop.PropValue = True) Then

            If (m_controls("TagForNumberOfAlarmsStillActiveMoreThanPeriod").Prop.PropValue = "") Then

                MessageBox.Show("The Tag For Number Of Alarms Still Active In Period is blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If

            If Not (IsNumeric(m_controls("TimePeriodForNumberOfAlarmsStillActive").Prop.PropValue)) Then

                MessageBox.Show("The Time Period for the Number Of Alarms Still Active is Invalid", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If

        End If


        ' The SMS checks mirror the e-mail block and run only when SMS alarms are enabled.
        If m_controls("SMSAlarms").Prop.PropValue = True Then

            'Check to see if the Resend Time is a valid value
            If (m_controls("SMSResend").Prop.PropValue = True) Then

                ' The SMS resend delay must be numeric only when SMS resending is on.
                If Not (IsNumeric(m_controls("SMSResendTimeDelay").Prop.PropValue)) Then

                    MessageBox.Show("The SMS Resend Time Delay is invalid.", "SMS Resend Time Delay is not a Valid Number", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False

                End If

            End If

            'Check to see if the From Field is blank
            If m_controls("SMSFromNumber").Prop.PropValue = "" Then

                MessageBox.Show("The SMS From Number is blank", "SMS From Number is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If


            ' As with e-mail, a blank To number is accepted when the To number is taken from a
            ' tag.
            If (m_controls("SMSToNumber").Prop.PropValue = "") And (Not (m_controls("UseTagValueForSMSToNumber").Prop.PropValue = True)) Then

                MessageBox.Show("The SMS To Number is blank", "SMS To Number is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If


            'Check to see if the Disable sending mail for a time gap is a valid number
            If (m_controls("SMSDisableSendingMultipleSMS").Prop.PropValue = True) Then

                ' The suppression period for repeated SMS messages is validated only when that
                ' suppression is enabled.
                If Not (IsNumeric(m_controls("SMSDisableSendingTimePeriodMinutes").Prop.PropValue)) Then

                    MessageBox.Show("The Time Period for disabling multiple SMS Messages is invalid.", "Disable time period is not a Valid Number", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False

                End If

            End If

            ' The account SID and the authentication token are both required for SMS. The SID is
            ' checked first.
            If m_controls("SMSAccountSID").Prop.PropValue = "" Then

                MessageBox.Show("The SMS Account SID needs to be specified.", "SMS Account SID Missing", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If


            If m_controls("SMSAuthenticationToken").Prop.PropValue = "" Then

                MessageBox.Show("The SMS Authentication Token needs to be specified.", "SMS Authentication Token Missing", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If

        End If

        ' The voice checks follow the same order as the SMS block: resend delay, From number, To
        ' number, suppression period, then the credentials.
        If m_controls("VoiceAlarms").Prop.PropValue = True Then

            'Check to see if the Resend Time is a valid value
            If (m_controls("VoiceResend").Prop.PropValue) Then

                ' The resend flag is used directly as the condition here.
                If Not (IsNumeric(m_controls("VoiceResendTimeDelay").Prop.PropValue)) Then

                    MessageBox.Show("The Voice Resend Time Delay is invalid.", "Voice Resend Time Delay is not a Valid Number", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False

                End If

            End If

            'Check to see if the From Field is blank
            If m_controls("VoiceFromNumber").Prop.PropValue = "" Then

                MessageBox.Show("The Voice From Number is blank", "Voice From Number is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If


            ' The Not is applied to the flag value itself. So a blank To number passes when the
            ' voice To number comes from a tag.
            If (m_controls("VoiceToNumber").Prop.PropValue = "") And (Not m_controls("UseTagValueForVoiceToNumber").Prop.PropValue) Then

                MessageBox.Show("The Voice To Number is blank", "Voice To Number is invalid", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If


            'Check to see if the Disable sending mail for a time gap is a valid number
            If (m_controls("VoiceDisableSendingMultipleVoice").Prop.PropValue = True) Then

                If Not (IsNumeric(m_controls("VoiceDisableSendingTimePeriodMinutes").Prop.PropValue)) Then

                    MessageBox.Show("The Time Period for disabling multiple Voice Messages is invalid.", "Disable time period is not a Valid Number", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                    Return False

                End If

            End If

            ' The voice account SID and authentication token are both required when voice alarms
            ' are on, and are checked in that order.
            If m_controls("VoiceAccountSID").Prop.PropValue = "" Then

                MessageBox.Show("The Voice Account SID needs to be specified.", "Voice Account SID Missing", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If


            If m_controls("VoiceAuthenticationToken").Prop.PropValue = "" Then

                MessageBox.Show("The Voice Authentication Token needs to be specified.", "Voice Authentication Token Missing", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.None)
                Return False

            End If

        End If

        ' This is reached only when no earlier check returned, meaning every applicable setting
        ' passed.
        Return True

    End Function

    ' Function to force correct string conversion to Excel.  As Excel will convert anything in quotes to a string automatically and strip out quotes.

    Private Function FullConvertForExcelForceString(ByVal StringToConvert As String) As String

        ' Nothing is passed through unchanged, so the caller can still tell a missing value from
        ' an empty one. Empty text becomes a pair of quote characters.
        Dim FullyConverted As String
        If StringToConvert Is Nothing Then
            FullyConverted = StringToConvert
        Else
            ' Each embedded quote is doubled and the whole value is wrapped in quotes. For
            ' example, the text 5"x becomes "5""x", which Excel reads back as the string 5"x.
            ' Doubling must come before wrapping so that the outer quotes are not doubled.
            FullyConverted = Chr(34) & StringToConvert.Replace(Chr(34), Chr(34) & Chr(34)) & Chr(34)
        End If
        Return FullyConverted

    End Function

#End Region

End Class
