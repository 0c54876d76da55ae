// Parameters of the non-time bar kinds that Historical2's NonTimedBarRequest names and the repository lacks. The
// vendor requests time bars only, so nothing sets or reads them; each carries the bar size it names.
using ProtoBuf;

namespace Historical2
{
    [ProtoContract]
    public class ConstantVolumeBarParameters
    {
        [ProtoMember(1)] public Quarevia.Decimal VolumeLevel { get; set; }
    }

    [ProtoContract]
    public class PointAndFigureParameters
    {
        [ProtoMember(1)] public uint BoxSize { get; set; }
        [ProtoMember(2)] public uint Reversal { get; set; }
    }

    [ProtoContract]
    public class RenkoBarParameters
    {
        [ProtoMember(1)] public uint BrickSize { get; set; }
    }

    [ProtoContract]
    public class RangeBarParameters
    {
        [ProtoMember(1)] public uint RangeSize { get; set; }
    }

    [ProtoContract]
    public class TickBarParameters
    {
        [ProtoMember(1)] public uint TickCount { get; set; }
    }
}

namespace Historical2
{
    /// <summary>The status of a bar report (TimeBarReport.StatusCode).</summary>
    public enum BarReportStatusCode
    {
        BarReportStatusCodeSuccess = 0,
        BarReportStatusCodeSubscribed = 1,
        BarReportStatusCodeDropped = 2,
        BarReportStatusCodeUpdate = 3,
        BarReportStatusCodeDisconnected = 4,
        BarReportStatusCodeInvalidated = 5,
        BarReportStatusCodeFailure = 101,
        BarReportStatusCodeAccessDenied = 103,
        BarReportStatusCodeNotFound = 104,
        BarReportStatusCodeOutsideAllowedRange = 105,
        BarReportStatusCodeInvalidParams = 106,
        BarReportStatusCodeActiveRequestsLimitViolation = 107,
        BarReportStatusCodeSubscriptionLimitViolation = 108,
        BarReportStatusCodeRequestRateLimitViolation = 109,
    }
}
