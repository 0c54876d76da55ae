/*
 * Wraps WebSocketWrapper for the Coinbase feed. Raw text frames go into
 * CoinbaseWebsocketMessageProcessor, which parses them and raises JsonResponse objects that are
 * re-raised as OnReceived. Connect hooks the processor and socket events before opening, and
 * Disconnect unhooks them in the same pattern before closing. Send serializes subscription
 * requests with enums written as strings.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;
using WebSocket4Net;
using CoinbaseProVendor.Base;

namespace CoinbaseProVendor.Net
{
    internal class CoinbaseWebsocket(string url)
    {
        public WebSocketState State => _socket.State;
        public event Action<JsonResponse> OnReceived;

        private readonly WebSocketWrapper _socket = new(url);
        private readonly CoinbaseWebsocketMessageProcessor _messageProcessor = new();

        /// <summary>
        /// Set by Disconnect so that frames still arriving before the handlers are removed are not
        /// queued.
        /// </summary>
        private bool _stopReceiveMessages;


        public void Connect(int? maxSize = null)
        {
            // Cleared here so that a reconnect after Disconnect accepts frames again.
            _stopReceiveMessages = false;

            _messageProcessor.OnReceived += _processor_OnReceived;
            _messageProcessor.Start();

            _socket.Opened += _websocket_OnOpen;
            _socket.Error += _webosocket_OnError;
            _socket.MessageReceived += _websocket_OnMessage;
            _socket.Closed += _webosocket_OnClose;
            _socket.Open();
        }


        internal void Disconnect()
        {
            if (_socket == null)
                return;

            var currentState = _socket.State;
            // Raised before the handlers are detached, which closes the window in which a late
            // frame could reach the processor.
            _stopReceiveMessages = true;

            _messageProcessor.OnReceived -= _processor_OnReceived;
            _messageProcessor.Stop();

            _socket.Opened -= _websocket_OnOpen;
            _socket.Error -= _webosocket_OnError;
            _socket.MessageReceived -= _websocket_OnMessage;
            _socket.Closed -= _webosocket_OnClose;
            _socket.Close();
        }

        /// <summary>
        /// Serialization or send failures are logged at error level and not thrown, so the caller
        /// never sees them.
        /// </summary>
        internal void Send(CoinbaseChannelsJsonResponse request)
        {
            try
            {
                var json = JsonConvert.SerializeObject(request,
                    new StringEnumConverter());

                    _socket.Send(json);
            }
            catch (Exception ex)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log("Subscription failed - " + ex.Message, TradingPlatform.BusinessLayer.LoggingLevel.Error);
            }
        }

        private void _websocket_OnOpen(object sender, EventArgs args)
        {
        }

        /// <summary>
        /// Frames are only handed to the processor here; parsing happens there.
        /// </summary>
        private void _websocket_OnMessage(object sender, MessageReceivedEventArgs args)
        {
            if (_stopReceiveMessages)
                return;

            _messageProcessor.Push(args.Message);
        }

        private void _webosocket_OnError(object sender, SuperSocket.ClientEngine.ErrorEventArgs args)
        {
        }

        private void _webosocket_OnClose(object sender, EventArgs args)
        {
        }

        private void _processor_OnReceived(JsonResponse message)
        {
            OnReceived?.Invoke(message);
        }
    }
}
