// A stand-in for the engine service: the alarm notification page of the property commands (Properties.cs) and the
// settings of an alarm notification group. The group holds every setting the page's verification and tests read:
// the priority filter, the tags that activate the notification or take the alarm states and counts, and the e-mail,
// SMS and voice settings. The page shows them in tabs: the group's own, then one per channel (the SMS one named
// TabSMS, which its verification row reads), each channel's tab with its test button and the SMS and voice tabs with
// their verification row.
using System;
using System.Collections.Generic;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static partial class PropertiesCommands
    {
        // ClassProperty.ePropInputType: a tag picked through TagBrowser, the voice test button, the verification row (None).
        private const int TagRow = 70, TestVoice = 76, VerifyFromNumber = 0;

        /// <summary>
        /// The page's tabs (name, header, image), each with its settings (pairs of name and default value, whose type is
        /// the setting's type) and its buttons (s_Buttons). Name comes first, in the first tab.
        /// </summary>
        private static readonly (string Name, string Header, string Image, object[] Settings, string[] Buttons)[] s_NotificationTabs =
        {
            ("AlarmNotification", "Alarm Notification", "appbar.alert.png", new object[]
            {
                "Enabled", false, "NotificationType", "Email", "Recipients", "", "AlarmGroups", new string[0], "MinPriority", 0, "MaxPriority", 1000,
                "UseTagValueToActivateNotification", false, "TagForActivateNotification", "",
                "UseTagValueForActiveAlarms", false, "TagForActiveAlarms", "", "UseTagValueForActiveNotAckedAlarms", false, "TagForActiveNotAckedAlarms", "",
                "UseTagValueForActiveAckedAlarms", false, "TagForActiveAckedAlarms", "", "UseTagValueForNotActiveNotAckedAlarms", false, "TagForNotActiveNotAckedAlarms", "",
                "UseTagValueForNotActiveAckedAlarms", false, "TagForNotActiveAckedAlarms", "",
                "UseTagValueForActiveAlarmsCount", false, "TagForActiveAlarmsCount", "", "UseTagValueForActiveNotAckedAlarmsCount", false, "TagForActiveNotAckedAlarmsCount", "",
                "UseTagValueForActiveAckedAlarmsCount", false, "TagForActiveAckedAlarmsCount", "", "UseTagValueForNotActiveNotAckedAlarmsCount", false, "TagForNotActiveNotAckedAlarmsCount", "",
                "UseTagValueForNotActiveAckedAlarmsCount", false, "TagForNotActiveAckedAlarmsCount", "",
                "UseTagValueForNumberOfActiveAlarmsInPeriod", false, "TagForNumberOfActiveAlarmsInPeriod", "", "TimePeriodForNumberOfActiveAlarms", 60.0,
                "UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod", false, "TagForNumberOfAlarmsStillActiveMoreThanPeriod", "", "TimePeriodForNumberOfAlarmsStillActive", 60.0,
            }, new string[0]),
            ("TabEmail", "E-Mail", "appbar.globe.wire.png", new object[]
            {
                "EMailAlarms", false, "EMailFromAddress", "", "EMailToAddress", "", "UseTagValueForEMailToAddress", false, "TagForEMailToAddress", "",
                "EMailResend", false, "ResendTimeDelay", 60.0, "UseTagValueForEMailResendToAddress", false, "TagForEMailResendToAddress", "",
                "EMailOutgoingMailServer", "", "EMailOutgoingPortNumber", 25, "EMailUseCredentials", false, "EMailUsername", "", "EMailPassword", "",
                "EMailDisableSendingMultipleEMails", false, "EMailDisableSendingTimePeriodMinutes", 60.0,
                "EMailEnableAcknowledge", false, "EMailIncomingMailServer", "", "EMailIncomingPortNumber", 110, "EMailIncomingUsername", "", "EMailIncomingPassword", "",
            }, new[] { "TestEmail" }),
            ("TabSMS", "SMS", "appbar.iphone.png", Channel("SMS"), new[] { "TestSMS", "VerifySMSFromNumber" }),
            ("TabVoice", "Voice", "appbar.sound.3.png", Channel("Voice"), new[] { "TestVoice", "VerifyVoiceFromNumber" }),
        };

        /// <summary>The settings of the SMS or voice channel, named by its prefix.</summary>
        private static object[] Channel(string prefix)
        {
            return new object[]
            {
                prefix + "Alarms", false, prefix + "FromNumber", "", prefix + "ToNumber", "", "UseTagValueFor" + prefix + "ToNumber", false, "TagFor" + prefix + "ToNumber", "",
                prefix + "Resend", false, prefix + "ResendTimeDelay", 60.0, prefix + "DisableSendingMultiple" + prefix, false, prefix + "DisableSendingTimePeriodMinutes", 60.0,
                prefix + "AccountSID", "", prefix + "AuthenticationToken", "",
            };
        }

        /// <summary>The alarm notification group's parameters after Name, as pairs of name and default (the SectionStore's).</summary>
        internal static object[] NotificationParameters()
        {
            return s_NotificationTabs.SelectMany(t => t.Settings).ToArray();
        }

        /// <summary>
        /// The page's rows: the tag settings picked through TagBrowser, the passwords and authentication tokens in the
        /// page's password box, the others as they are; the defaults (item null) in their tabs.
        /// </summary>
        private static FENREVEL_Property[] NotificationPage(string item, List<FENREVEL_Property> props)
        {
            foreach (FENREVEL_Property p in props)
            {
                if (p.Name.StartsWith("TagFor", StringComparison.Ordinal))
                    p.InputType = TagRow;
                else if (p.Name.EndsWith("Password", StringComparison.Ordinal) || p.Name.EndsWith("AuthenticationToken", StringComparison.Ordinal))
                    p.InputType = PasswordProtect;
            }
            if (item != null)
                return props.ToArray();
            Dictionary<string, FENREVEL_Property> byName = props.ToDictionary(p => p.Name);
            return s_NotificationTabs.SelectMany((t, i) => new[] { Tab("<TAB>", t.Name, t.Header, t.Image) }
                .Concat((i == 0 ? new[] { SectionStore.NameParameter } : new string[0]).Concat(t.Settings.Where((s, j) => j % 2 == 0).Cast<string>()).Concat(t.Buttons).Select(n => byName[n]))
                .Concat(new[] { Tab("</TAB>", t.Name, "", t.Image) })).ToArray();
        }
    }
}
