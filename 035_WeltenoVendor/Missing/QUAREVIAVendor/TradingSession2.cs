// Trading session messages of the web API (namespace TradingSession2) that the repository lacks: the session
// information request and report with its segments, schedules, days and holidays. Written from the vendor's use
// (QUAREVIAVendor.Subscriptions.cs); offsets and dates are milliseconds; field numbers are this program's own.
using System.Collections.Generic;
using ProtoBuf;

namespace TradingSession2
{
    [ProtoContract]
    public class SessionInformationRequest
    {
        [ProtoMember(1)] public int SessionInfoId { get; set; }
    }

    [ProtoContract]
    public class SessionInformationReport
    {
        [ProtoMember(1)] public int SessionInfoId { get; set; }
        [ProtoMember(2)] public List<SessionSegment> SessionSegments { get; } = new();
    }

    /// <summary>The schedules valid from <see cref="FromUtcTime"/> to <see cref="ToUtcTime"/> (ms from base time).</summary>
    [ProtoContract]
    public class SessionSegment
    {
        [ProtoMember(1)] public long FromUtcTime { get; set; }
        [ProtoMember(2)] public long ToUtcTime { get; set; }
        [ProtoMember(3)] public List<SessionSchedule> SessionSchedules { get; } = new();
        [ProtoMember(4)] public List<SessionHoliday> DailyHolidays { get; } = new();
    }

    [ProtoContract]
    public class SessionSchedule
    {
        [ProtoMember(1)] public string Name { get; set; }
        [ProtoMember(2)] public List<SessionDay> SessionDays { get; } = new();
    }

    /// <summary>The session times on the given days, as offsets (ms) from the day's start.</summary>
    [ProtoContract]
    public class SessionDay
    {
        [ProtoMember(1)] public List<DayOfWeek> DaysOfWeeks { get; } = new();
        [ProtoMember(2)] public long PreOpenOffset { get; set; }
        [ProtoMember(3)] public long OpenOffset { get; set; }
        [ProtoMember(4)] public long CloseOffset { get; set; }
        [ProtoMember(5)] public long PostCloseOffset { get; set; }
    }

    [ProtoContract]
    public class SessionHoliday
    {
        [ProtoMember(1)] public long HolidayDate { get; set; }
        [ProtoMember(2)] public string HolidayName { get; set; }
    }
}
