/*
 * Builds a topic request whose operation string is chosen once by the constructor flag and cannot
 * be changed afterwards, since the setter of Op is private.
 */
using Newtonsoft.Json;

namespace 낣;

/// <summary>
/// 구독하거나 구독 취소하는 경우 사용
/// </summary>
internal class SubscriptionRequest : HuobiWssRequest
{
    #region Fields

    private string op;
    private string topic;

    #endregion Fields

    #region Properties

    [JsonProperty("op")]
    public string Op { get => op; private set { op = value; } }

    /// <summary>
    /// The subscription topic
    /// </summary>
    [JsonProperty("topic")]
    public string Topic
    {
        get { return topic; }
        set { topic = value; }
    }

    #endregion Properties

    public SubscriptionRequest(bool t)
    {
        // True and false each select a different operation string.
        Op = t
            ? a.az.낒냴()
            : a.az.낒냮();
    }
}
