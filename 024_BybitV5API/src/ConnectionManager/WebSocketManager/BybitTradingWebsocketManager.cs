/*
 * Sends requests like its parent but expects the connection to return a ready response object; any
 * other reply, null included, yields null instead of parsed JSON.
 */
using BybitV5API.API.Requests;
using BybitV5API.API.Responses;
using StreamConnectionManager.Models;

namespace BybitV5API.ConnectionManager.WebSocketManager;

internal class BybitTradingWebsocketManager : BybitPrivateWebsocketManager
{
    public override BybitWebSocketResponse? SendRequest(string apiKey, BybitWebSocketRequest request, CancellationToken token) => Manager.SendRequest(new StreamConnectionKey(apiKey), request, token) as BybitWebSocketResponse;
}
