/*
 * Wraps a WebSocket4Net connection to the SoldeZa stream URL and turns its callbacks into three
 * events. Each text message is deserialized as SoldeZaData and raised as Message; parse failures
 * and socket errors are raised as Error, and closing raises Closed. Connect blocks on a reset
 * event that the opened, error and closed callbacks all set, so it returns once the socket opens
 * or fails, or when the token is cancelled. Connect must run before Disconnect or any socket
 * callback, because the event is created there.
 */
using System;
using System.Threading;
using SoldeZa.API.Models;
using Newtonsoft.Json;
using SuperSocket.ClientEngine;
using WebSocket4Net;

namespace SoldeZa.API
{
    public class SoldeZaStream
    {
        #region Private Fields
        
        private readonly WebSocket webSocket;
        
        private ManualResetEventSlim connectEvent;

        #endregion Private Fields

        #region Public Properties
        
        public bool Connected => webSocket.State == WebSocketState.Open;

        #endregion Public Properties

        #region Events
        
        public event EventHandler<SoldeZaEventArgs> Message;
        
        public event EventHandler<SoldeZaEventArgs> Error;
        
        public event EventHandler<EventArgs> Closed;
        
        #endregion Events

        #region Construction / Destruction
        
        public SoldeZaStream(string url)
        {
            webSocket = new WebSocket(url);

            webSocket.Opened += WebSocketOnOpened;
            webSocket.MessageReceived +=  WebSocketOnMessageReceived;
            webSocket.Error +=  WebSocketOnError;
            webSocket.Closed +=  WebSocketOnClosed;
        }

        #endregion Construction / Destruction

        #region Implementation

        public void Connect(CancellationToken cancellation)
        {
            connectEvent = new ManualResetEventSlim();

            webSocket.Open();

            // Returns without throwing on cancellation or failure; callers check Connected to
            // learn whether the socket opened.
            WaitHandle.WaitAny(new[] { connectEvent.WaitHandle, cancellation.WaitHandle });
        }

        public void Disconnect()
        {
            // Releases a Connect call that is still waiting, before the socket is closed.
            connectEvent.Set();
            
            webSocket.Close();
        }

        #endregion Implementation
        
        #region Delegate Methods

        private void WebSocketOnOpened(object sender, System.EventArgs e)
        {
            connectEvent.Set();
        }

        private void WebSocketOnMessageReceived(object sender, MessageReceivedEventArgs e)
        {
            // Any message containing the text "tick" anywhere is left out of the log.
            if (!e.Message.Contains("tick"))
            {
                SoldeZaClient.LogInput(e.Message);
            }
            
            try
            {
                var data = JsonConvert.DeserializeObject<SoldeZaData>(e.Message);
                
                // Exceptions thrown by Message handlers are also caught below and re-raised as
                // Error.
                OnMessage(data);
            }
            catch (Exception ex)
            {
                OnError(ex);
            }
        }

        private void WebSocketOnError(object sender, ErrorEventArgs e)
        {
            connectEvent.Set();

            OnError(e.Exception);
        }

        private void WebSocketOnClosed(object sender, System.EventArgs e)
        {
            connectEvent.Set();
            
            OnClosed();
        }
        
        private void OnMessage(SoldeZaData data)
        {
            Message?.Invoke(this, new SoldeZaEventArgs(data));
        }

        private void OnError(Exception ex)
        {
            Error?.Invoke(this, new SoldeZaEventArgs(ex));
        }

        private void OnClosed()
        {
            Closed?.Invoke(this, System.EventArgs.Empty);
        }
        
        #endregion Delegate Methods
    }
}
