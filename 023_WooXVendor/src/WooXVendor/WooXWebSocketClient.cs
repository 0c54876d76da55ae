/*
 * Wraps a WebSocket4Net connection that exchanges JSON messages. Connect opens the socket with a
 * time limit and, on success, starts a buffered processor and a ping timer. Incoming text is
 * parsed into a JObject; messages with the token TryHandleServiceMessage looks up are handled here
 * as ping and pong, and all others are pushed to the processor, which raises MessageReceived. Send
 * serializes objects with null fields left out, and Disconnect stops the ping timer, the processor
 * and the socket in turn.
 */
using System;
using System.Diagnostics;
using System.Security.Authentication;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using WebSocket4Net;
using WooXVendor.Models;

namespace WooXVendor;

internal class WooXWebSocketClient
{
    private const string EventKey = "event";

    private const string PingEvent = "ping";

    private const string PongEvent = "pong";

    private readonly string url;

    /// <summary>
    /// MessageReceived handlers are invoked through this processor rather than directly inside the
    /// socket's receive handler.
    /// </summary>
    private readonly ActionBufferedProcessor processor;

    private readonly WebSocket4Net.WebSocket webSocket;

    private readonly System.Threading.Timer pingTimer;

    /// <summary>
    /// Measures the time from the last ping sent to the matching pong; PingTime keeps growing while
    /// no pong has arrived.
    /// </summary>
    private readonly Stopwatch pingStopwatch;

    private readonly JsonSerializerSettings serializerSettings;

    /// <summary>
    /// Written by OnError and returned by Connect as the error when the open did not time out.
    /// </summary>
    private string lastExceptionMessage;

    internal bool IsConnected => webSocket.State == WebSocket4Net.WebSocketState.Open;

    internal string LastExceptionMessage
    {
        get
        {
            return lastExceptionMessage;
        }
        private set
        {
            lastExceptionMessage = value;
        }
    }

    internal TimeSpan PingTime => pingStopwatch.Elapsed;

    internal event Action<JObject> MessageReceived;

    public WooXWebSocketClient(string url)
    {
        this.url = url;
        processor = new ActionBufferedProcessor();
        pingTimer = new System.Threading.Timer(OnPingTimer, null, -1, -1);
        pingStopwatch = new Stopwatch();
        serializerSettings = new JsonSerializerSettings
        {
            NullValueHandling = NullValueHandling.Ignore
        };
        // TLS 1.0, 1.1 and 1.2 are the protocols offered for secure connections.
        webSocket = new WebSocket4Net.WebSocket(this.url, a.ab.냘(), null, null, a.ab.냘(), a.ab.냘(), WebSocketVersion.None, null, SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, 0);
        webSocket.Opened += OnOpened;
        webSocket.DataReceived += OnDataReceived;
        webSocket.MessageReceived += OnMessageReceived;
        webSocket.Error += OnError;
        webSocket.Closed += OnClosed;
    }

    /// <summary>
    /// Waits up to 30 seconds, or until the caller cancels; either cancellation returns false.
    /// </summary>
    internal bool Connect(CancellationToken token, out string error)
    {
        // The 30-second source is kept apart from the linked one so the error below can tell a
        // timeout from a cancellation by the caller.
        var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30.0));
        using var cancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(token, cts.Token);
        var openTask = webSocket.OpenAsync();
        bool result;
        try
        {
            // Wait throws OperationCanceledException when either token fires, which becomes a
            // false result.
            openTask.Wait(cancellationTokenSource.Token);
            result = openTask.Result;
        }
        catch (OperationCanceledException)
        {
            result = false;
        }
        // On timeout the error names the url; otherwise it is whatever OnError recorded, which is
        // null if no error was ever reported.
        if (cts.IsCancellationRequested)
        {
            error = a.ab.냇() + url;
        }
        else
        {
            error = LastExceptionMessage;
        }
        if (result)
        {
            processor.Start();
            // The first ping goes out at once, then one every 10 seconds.
            pingTimer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(10.0));
        }
        return result;
    }

    internal void Disconnect()
    {
        // The ping timer stops first, a running tick waited for, so no ping is sent on a closing socket.
        using (var stopped = new ManualResetEvent(false))
            if (pingTimer.Dispose(stopped))
                stopped.WaitOne();
        processor.Stop();
        webSocket.Close();
        webSocket.Opened -= OnOpened;
        webSocket.DataReceived -= OnDataReceived;
        webSocket.MessageReceived -= OnMessageReceived;
        webSocket.Error -= OnError;
        webSocket.Closed -= OnClosed;
        webSocket.Dispose();
    }

    private void OnClosed(object sender, EventArgs e)
    {
        TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(a.ab.넁() + url + a.ab.넏(), LoggingLevel.System, a.ab.낒());
    }

    private void OnError(object sender, SuperSocket.ClientEngine.ErrorEventArgs e)
    {
        // Only records the message; Connect reads it to explain a failed open.
        LastExceptionMessage = a.ab.넁() + url + a.ab.냧() + e.Exception.Message;
    }

    private void OnMessageReceived(object sender, MessageReceivedEventArgs e)
    {
        try
        {
            var result = JsonConvert.DeserializeObject<JObject>(e.Message);
            // Service messages are answered here and never reach MessageReceived.
            if (!TryHandleServiceMessage(result))
            {
                processor.Push(() =>
                {
                    MessageReceived?.Invoke(result);
                });
            }
        }
        catch (Exception ex)
        {
            // A message that fails to parse or to handle is logged and dropped, and the socket
            // keeps running.
            TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, a.ab.냪(), LoggingLevel.System, a.ab.낒());
        }
    }

    private void OnDataReceived(object sender, WebSocket4Net.DataReceivedEventArgs e)
    {
    }

    private void OnOpened(object sender, EventArgs e)
    {
        TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(a.ab.냟() + url + a.ab.넑(), LoggingLevel.System, a.ab.낒());
    }

    /// <summary>
    /// The stopwatch restarts before the send so PingTime covers the whole round trip.
    /// </summary>
    private void OnPingTimer(object state)
    {
        pingStopwatch.Restart();
        SendPing();
    }

    /// <summary>
    /// While the socket is not open, messages are dropped without any error.
    /// </summary>
    protected void Send(object message)
    {
        if (IsConnected)
        {
            webSocket.Send(JsonConvert.SerializeObject(message, serializerSettings));
        }
    }

    /// <summary>
    /// Any message with this token counts as a service message, even when its name matches neither
    /// case. A name equal to the one SendPing sends is answered with a pong, and a name equal to
    /// the one SendPong sends stops the stopwatch.
    /// </summary>
    private bool TryHandleServiceMessage(JObject message)
    {
        var jToken = message.SelectToken(a.ab.낵());
        if (jToken == null)
        {
            return false;
        }
        var eventName = jToken.Value<string>();
        if (eventName == a.ab.났())
        {
            SendPong();
        }
        else if (eventName == a.ab.낡())
        {
            pingStopwatch.Stop();
        }
        return true;
    }

    private void SendPing()
    {
        Send(new WooXEventMessage
        {
            Event = a.ab.났()
        });
    }

    private void SendPong()
    {
        Send(new WooXEventMessage
        {
            Event = a.ab.낡()
        });
    }
}
