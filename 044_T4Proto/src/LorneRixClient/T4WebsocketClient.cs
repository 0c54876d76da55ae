/*
 * Runs a binary protobuf websocket connection: outgoing payloads are wrapped in ClientMessage
 * envelopes and serialized, and incoming frames are parsed as ServerMessage. Connect opens the
 * socket and arms a 20-second timer that sends Heartbeat messages. Heartbeat replies are handled
 * here to measure round-trip time, and every other server message is raised through
 * MessageReceived. Disconnect stops the timer and closes and disposes the readonly socket, so a
 * new connection needs a new instance.
 */
using System;
using System.Diagnostics;
using System.Net;
using System.Security.Authentication;
using System.Threading;
using Google.Protobuf;
using LorneRix.API.Websocket.Utils;
using SuperSocket.ClientEngine;
using T4Proto.V1.Service;
using WebSocket4Net;

namespace LorneRixClient;

internal class T4WebsocketClient
{
    private const int HeartbeatIntervalSeconds = 20;

    protected readonly WebSocket webSocket;

    private readonly object syncRoot;

    private readonly System.Threading.Timer heartbeatTimer;

    private readonly Stopwatch roundTripStopwatch;

    public Action<string> ConnectionClosed;

    public event Action<ServerMessage> MessageReceived;

    public WebSocketState State => webSocket.State;

    /// <summary>
    /// The stopwatch restarts when a heartbeat is sent and stops when a heartbeat comes back, so
    /// after a reply this holds that round trip; until the reply arrives it keeps counting.
    /// </summary>
    public TimeSpan RoundTripTime => roundTripStopwatch.Elapsed;

    public T4WebsocketClient(string url)
    {
        // Automatic pings are off because liveness is handled by the Heartbeat messages, and TLS
        // is limited to versions 1.2 and 1.3.
        webSocket = new WebSocket(url, a.ba.넌냻(), null, null, a.ba.넌냻(), a.ba.넌냻(), WebSocketVersion.None, (EndPoint)null, SslProtocols.Tls12 | SslProtocols.Tls13, 0)
        {
            EnableAutoSendPing = false
        };
        webSocket.Opened += OnOpened;
        webSocket.DataReceived += OnDataReceived;
        webSocket.Error += OnError;
        webSocket.Closed += OnClosed;
        // Created disarmed, with infinite due time and period; Connect starts it only once the
        // socket is open.
        heartbeatTimer = new System.Threading.Timer(OnHeartbeatTimer, null, Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
        roundTripStopwatch = new Stopwatch();
        syncRoot = new object();
    }

    internal bool Send(IMessage message, out string error)
    {
        error = null;
        // A null envelope means no ClientMessage property matches the payload type; the error text
        // ends with that type's name.
        ClientMessage clientMessage = ValvatixWebsocketMessageHelper.CreateClientMessage(message);
        if (clientMessage == null)
        {
            error = $"{a.ba.냂냂()}{message.GetType()}";
            return false;
        }
        byte[] array = MessageExtensions.ToByteArray(clientMessage);
        webSocket.Send(array, 0, array.Length);
        return true;
    }

    public bool Connect(CancellationToken cancellationToken, out string error)
    {
        error = null;
        webSocket.Open();
        // Polls every 100 ms until the caller cancels, 60 seconds pass or the socket opens. Only
        // the timeout sets error, so a caller's cancel returns false with error still null.
        CancellationTokenSource cancellationTokenSource = new CancellationTokenSource(TimeSpan.FromSeconds(60.0));
        while (!cancellationToken.IsCancellationRequested && !cancellationTokenSource.IsCancellationRequested && webSocket.State != WebSocketState.Open)
        {
            System.Threading.Thread.Sleep(100);
        }
        if (cancellationTokenSource.IsCancellationRequested)
        {
            error = a.ba.냂낤();
        }
        cancellationTokenSource.Dispose();
        bool isOpen = webSocket.State == WebSocketState.Open;
        if (isOpen)
        {
            heartbeatTimer.Change(TimeSpan.FromSeconds(20.0), TimeSpan.FromSeconds(20.0));
        }
        return isOpen;
    }

    public void Disconnect()
    {
        heartbeatTimer?.Change(Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
        if (webSocket != null)
        {
            webSocket.Close();
            webSocket.Opened -= OnOpened;
            webSocket.DataReceived -= OnDataReceived;
            webSocket.Error -= OnError;
            webSocket.Closed -= OnClosed;
            webSocket.Dispose();
        }
    }

    private void OnOpened(object sender, EventArgs e)
    {
        global::TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(a.ba.냂냭(), global::TradingPlatform.BusinessLayer.LoggingLevel.System);
    }

    private void OnDataReceived(object sender, WebSocket4Net.DataReceivedEventArgs e)
    {
        ServerMessage serverMessage = ServerMessage.Parser.ParseFrom(e.Data);
        // Heartbeat replies stop the round-trip stopwatch and are never passed on to
        // MessageReceived subscribers.
        if (serverMessage.PayloadCase == ServerMessage.PayloadOneofCase.Heartbeat)
        {
            if (roundTripStopwatch.IsRunning)
            {
                roundTripStopwatch.Stop();
            }
        }
        else
        {
            MessageReceived?.Invoke(serverMessage);
        }
    }

    private void OnError(object sender, SuperSocket.ClientEngine.ErrorEventArgs e)
    {
        global::TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(a.ba.냂너() + e.Exception.Message, global::TradingPlatform.BusinessLayer.LoggingLevel.System);
    }

    private void OnClosed(object sender, EventArgs e)
    {
        // Subscribers to ConnectionClosed are notified before the close is logged.
        ConnectionClosed?.Invoke(a.ba.냂난());
        global::TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(a.ba.냂냣(), global::TradingPlatform.BusinessLayer.LoggingLevel.System);
    }

    private void OnHeartbeatTimer(object state)
    {
        roundTripStopwatch.Restart();
        Send(new Heartbeat(), out var _);
    }
}
