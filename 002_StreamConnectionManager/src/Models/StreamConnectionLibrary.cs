/*
 * Defines an enum of seven named values, numbered zero through six by default.
 */
namespace StreamConnectionManager.Models;

public enum StreamConnectionLibrary
{
    WebSocket4Net,
    NativeDotNet,
    ClientWebSocket,
    SystemNetWebSocket,
    Bybit,
    HuobiGlobalFutureLib,
    Custom
}
