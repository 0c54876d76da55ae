using System.Runtime.Serialization;

namespace PolygonVendor.RestApi.Internal;

/// <summary>One bar of a snapshot (day, minute, previous day): the OHLC and volume the day-bar updater reads.</summary>
[DataContract]
internal class SnapshotBar
{
    [DataMember(Name = "o")]
    public double Open { get; set; }

    [DataMember(Name = "h")]
    public double High { get; set; }

    [DataMember(Name = "l")]
    public double Low { get; set; }

    [DataMember(Name = "c")]
    public double Close { get; set; }

    [DataMember(Name = "v")]
    public double Volume { get; set; }
}
