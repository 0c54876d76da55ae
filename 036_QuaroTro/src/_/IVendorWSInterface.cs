/*
 * Delegate shapes for stream callbacks, carrying raw or parsed messages, connection state changes,
 * best quotes, trades, order books and other received items, plus a contract for looking up stream
 * metadata. Most handlers that take a MarketInfo receive it first, as the sender.
 */
using System.Text.Json;
using QuaroTro.API.Models;
using StreamConnectionManager.Models;

namespace 냂;

/// <summary>
/// JsonElement is a struct, so passing it by ref avoids a copy and lets the handler replace the
/// caller's element.
/// </summary>
internal delegate void JsonMessageHandler(ref JsonElement index, string uid, string instrumentID, bool isUpdate);
internal delegate void MessageHandler(string message);
internal delegate void StateChangedHandler(MarketInfo sender, QuavaBexTicker target, bool connect);
internal delegate void ClientEventHandler(MarketInfo sender, BestQuote args);
internal delegate void ClientResultHandler(MarketInfo sender, QuavaBexTrade result);
internal delegate void ClientMessageHandler(MarketInfo sender, QuavaBexOrderBook message);
internal delegate void ItemReceivedHandler(냂냌 item);
internal delegate void DataReceivedHandler(냂냊 data);
internal delegate void UpdateReceivedHandler(낤.낤낰 update);
internal delegate void EventReceivedHandler(낤.낤낣 item);

internal interface IStreamMetadataProvider
{
    /// <summary>
    /// Follows the Try pattern: it returns false on failure and reports why through error.
    /// </summary>
    bool TryGetStreamMetadata(string p0, out StreamMetadata metadata, out string error);
}
