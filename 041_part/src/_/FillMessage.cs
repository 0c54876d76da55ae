using Newtonsoft.Json;

// ReSharper disable once IdentifierTypo
namespace 낣;

/// <summary>
/// 체결 정보
/// </summary>
internal class FillMessage : HuobiOrderBook
{
    private const string SnapshotEvent = "snapshot";
    private string eventType;

    /// <summary>
    /// 이벤트 타입
    /// </summary>
    [JsonProperty("event")]
    public string Event
    {
        set => eventType = value;
        get => eventType;
    }

    /// <summary>
    /// True only when the event field equals the value the a.az helper returns.
    /// </summary>
    public override bool IsSnapshot => Event == a.az.넌냂();
}
