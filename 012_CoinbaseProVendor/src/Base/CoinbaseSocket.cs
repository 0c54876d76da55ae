/*
 * Wraps a WebSocket4Net client for one host, with TLS 1.0 to 1.2 and automatic pings at an
 * interval of 30. Callers subscribe through the four public events, whose accessors feed private
 * events. They then call Start, which opens the socket and hooks those private events onto the
 * socket's own events.
 */
namespace CoinbaseProVendor.Base
{
    using System;
    using System.Security.Authentication;
    using SuperSocket.ClientEngine;
    using WebSocket4Net;

    using WsSsl = System.Security.Authentication.SslProtocols;

    internal class CoinbaseSocket
    {
        #region Private Variables

        private readonly WebSocket4Net.WebSocket socket;
        private event EventHandler Opened;
        private event EventHandler Closed;
        private event EventHandler<ErrorEventArgs> Error;
        private event EventHandler<MessageReceivedEventArgs> MessageReceived;

        #endregion
        #region Public Properteis
        public WebSocketState State => socket.State;

        #endregion



        #region Constructors

        public CoinbaseSocket(string host)
        {
            socket = new(
                host,
                subProtocol: "",
                sslProtocols: WsSsl.Tls | WsSsl.Tls11 | WsSsl.Tls12,
                cookies: null,
                customHeaderItems: null,
                userAgent: "",
                origin: "",
                version: WebSocketVersion.None,
                httpConnectProxy: null);

            socket.AutoSendPingInterval = 30;
            socket.EnableAutoSendPing = true;
        }

        #endregion
        #region Methods
        public void Connect()
        {
            Disconnect();
        }
        public void Disconnect()
        {
            socket.Close();
        }
        public void Dispose()
        {
            socket.Dispose();
        }
        public void Send(string message)
        {
            socket.Send(message);
        }
        #endregion
        #region Event Handling

        public void Start()
        {
            // Each += below copies the private event's current invocation list. Only handlers
            // added before Start are called, and later adds or removes through the public events
            // do not reach the socket. With no handler the field is null and nothing is attached.
            socket.Open();
            // Calling Start again attaches the same handlers a second time, so each would then run
            // twice per event.
            socket.MessageReceived += MessageReceived;
            socket.Closed          += Closed;
            socket.Error           += Error;
            socket.Opened          += Opened;
        }

        public event EventHandler StartOpened
        {
            add { Opened += value; }
            remove { Opened -= value; }
        }
        public event EventHandler StartClosed
        {
            add { Closed += value; }
            remove { Closed -= value; }
        }
        public event EventHandler<ErrorEventArgs> GetError
        {
            add { Error += value; }
            remove { Error -= value; }
        }
        public event EventHandler<MessageReceivedEventArgs> GetMessages
        {
            add { MessageReceived += value; }
            remove { MessageReceived -= value; }
        }

        #endregion
    }
}
