// A stand-in for the engine service: runtime alarms added by clients (commands 205, 336, 378).
using System;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class AlarmHandlers
    {
        /// <summary>The 23 columns of Alarm_Data_Raw, in the order GetAllAlarms reads them.</summary>
        private static readonly string[] Header =
        {
            "AlarmID", "AlarmType", "Group", "Priority", "Text", "Active", "Acked", "AlarmLimit", "AlarmValue",
            "ClearedValue", "AlarmDateTime", "ClearedDateTime", "AckedDateTime", "AckedUser", "TimeDelay",
            "TimeOffset", "Units", "Document", "Comment", "LastUserForComment", "TagName", "TagReference", "TagParameter",
        };

        /// <summary>
        /// AddAlarms: parallel arrays, one entry per alarm. An alarm id already listed is updated unless
        /// ForceNewAlarm asks for a new entry; an inactive alarm is cleared; AckDirectly acknowledges it.
        /// </summary>
        [Command(378)]
        internal static byte[] AddAlarms(Request r)
        {
            var a = r.Read<Add_Alarms>();
            int n = a.AlarmIDs?.Length ?? 0;
            Array[] columns = { a.AlarmTypes, a.AlarmGroups, a.AlarmPriorities, a.AlarmText, a.AlarmActive, a.AlarmValues,
                                a.AlarmTimestamps, a.AlarmTimeDelays, a.AckDirectly, a.ForceNewAlarm };
            if (columns.Any(c => (c?.Length ?? 0) != n))
                return r.Error("The alarm arrays are not all the same length");
            for (int i = 0; i < n; i++)
            {
                var alarm = a.ForceNewAlarm[i] ? null : r.State.Alarms.LastOrDefault(x => x.AlarmID == a.AlarmIDs[i]);
                if (alarm == null)
                {
                    alarm = new Alarm_Data_Raw { AlarmID = a.AlarmIDs[i], AlarmDateTime = a.AlarmTimestamps[i] };
                    r.State.Alarms.Add(alarm);
                }
                alarm.AlarmType = a.AlarmTypes[i];
                alarm.Group = a.AlarmGroups[i];
                alarm.Priority = a.AlarmPriorities[i];
                alarm.Text = a.AlarmText[i];
                alarm.TimeDelay = a.AlarmTimeDelays[i];
                if (a.AlarmActive[i])
                {
                    if (!alarm.Active)
                        alarm.AlarmDateTime = a.AlarmTimestamps[i];
                    alarm.Active = true;
                    alarm.AlarmValue = a.AlarmValues[i];
                }
                else
                {
                    alarm.Active = false;
                    alarm.ClearedValue = a.AlarmValues[i];
                    alarm.ClearedDateTime = a.AlarmTimestamps[i];
                }
                if (a.AckDirectly[i])
                {
                    alarm.Acked = true;
                    alarm.AckedDateTime = a.AlarmTimestamps[i];
                    alarm.AckedUser = r.User;
                }
            }
            return r.Ok();
        }

        /// <summary>GetAllAlarms: the header and every alarm.</summary>
        [Command(205)]
        internal static byte[] GetAllAlarms(Request r)
        {
            return r.Reply(new Get_All_Alarms_Response { Success = true, HeaderColumns = Header, Alarms = r.State.Alarms.ToArray() });
        }

        /// <summary>GetAllAlarmGroups: the distinct groups of the alarms.</summary>
        [Command(336)]
        internal static byte[] GetAllAlarmGroups(Request r)
        {
            return r.Ok(r.State.Alarms.Select(x => x.Group ?? "").Distinct().OrderBy(g => g, StringComparer.Ordinal).ToArray());
        }
    }
}
