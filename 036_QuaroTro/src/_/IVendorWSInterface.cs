using System.Text.Json;
using StreamConnectionManager.Models;

namespace 냂;

/// <summary>
/// The element is passed by ref so handlers can read it in place; isUpdate tells a snapshot from an
/// incremental update.
/// </summary>
internal delegate void JsonMessageHandler(ref JsonElement index, string uid, string instrumentID, bool isUpdate);
internal delegate void MessageHandler(string message);
internal delegate void StateChangedHandler(냂낧 sender, 냂낱 target, bool connect);
internal delegate void ClientEventHandler(냂낧 sender, 냂냛 args);
internal delegate void ClientResultHandler(냂낧 sender, 냂냓 result);
internal delegate void ClientMessageHandler(냂낧 sender, 냂냷 message);
internal delegate void ItemReceivedHandler(냂냌 item);
internal delegate void DataReceivedHandler(냂냊 data);
internal delegate void UpdateReceivedHandler(낤.낤낰 update);
internal delegate void EventReceivedHandler(낤.낤낣 item);

internal interface IStreamMetadataProvider
{
    /// <summary>
    /// Follows the Try pattern, returning false and setting error when no metadata exists for the
    /// key.
    /// </summary>
    bool TryGetStreamMetadata(string p0, out StreamMetadata metadata, out string error);
}
