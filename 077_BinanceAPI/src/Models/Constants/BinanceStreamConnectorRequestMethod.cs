/*
 * Method names for stream subscription messages and for WebSocket API requests. Stream control
 * uses uppercase verbs, while session and user data stream requests use dotted lowercase names.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceStreamConnectorRequestMethod
{
    public const string SUBSCRIBE = "SUBSCRIBE";
    public const string UNSUBSCRIBE = "UNSUBSCRIBE";
    public const string LIST_SUBSCRIPTIONS = "LIST_SUBSCRIPTIONS";
    public const string SET_PROPERTY = "SET_PROPERTY";
    public const string GET_PROPERTY = "GET_PROPERTY";

    // WebSocket API

    // https://developers.binance.com/docs/binance-spot-api-docs/websocket-api/request-security

    public const string SESSION_LOGON = "session.logon";
    public const string SESSION_STATUS = "session.status";
    public const string SESSION_LOGOUT = "session.logout";

    /// <summary>
    /// The user data stream pairs differ only by suffix, so each subscribe value has an unsubscribe
    /// counterpart with the same suffix.
    /// </summary>
    public const string SUBSCRIBE_USER_DATA_STREAM = "userDataStream.subscribe";
    public const string UNSUBSCRIBE_USER_DATA_STREAM = "userDataStream.unsubscribe";

    /// <summary>
    /// The signature pair adds a .signature suffix to the plain pair above.
    /// </summary>
    public const string SUBSCRIBE_USER_DATA_STREAM_SIGNATURE = "userDataStream.subscribe.signature";
    public const string UNSUBSCRIBE_USER_DATA_STREAM_SIGNATURE = "userDataStream.unsubscribe.signature";

    /// <summary>
    /// The listen token pair adds a .listenToken suffix to the plain pair.
    /// </summary>
    public const string SUBSCRIBE_USER_DATA_STREAM_BY_LISTEN_TOKEN = "userDataStream.subscribe.listenToken";
    public const string UNSUBSCRIBE_USER_DATA_STREAM_BY_LISTEN_TOKEN = "userDataStream.unsubscribe.listenToken";
}
