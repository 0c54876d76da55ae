/*
 * Keeps one Bybit stream listener registered with the stream connection manager factory and turns
 * that manager's error, log and disconnect events into string events and connection state. Connect
 * stores the listener, registers it to get the manager and then attaches handlers. Disconnect
 * detaches those handlers and unregisters the listener, so the two calls should be paired because
 * each Connect adds the handlers again. Errors are formatted as "[code] text", stored in
 * LastErrorMessage and raised through OnError. Only critical errors, or disconnects without error
 * details, clear IsConnected.
 */
using System;
using System.Text;
using StreamConnectionManager.Models;
using StreamConnectionManager;
using BybitV5API.Utils;
using StreamConnectionManager.Abstractions;

namespace BybitV5API.ConnectionManager.WebSocketManager
{
    internal abstract class BybitWebSocketManager
    {
        internal BybitStreamListener Listener { get; private set; }
        internal IStreamConnectionManager Manager { get; private set; }

        public string LastErrorMessage { get; private set; }

        /// <summary>
        /// Reads through Manager, so it is only usable after Connect has assigned one.
        /// </summary>
        public TimeSpan Ping => this.Manager.Ping;
        public bool IsConnected { get; private set; }

        public event Action<string> OnError;

        public event Action<string> OnLog;

        public BybitWebSocketManager()
        {
        }

        internal void Connect(BybitStreamListener listener, StreamConnectionManagerConfig config)
        {
            this.Listener = listener;
            this.LastErrorMessage = null;

            this.Manager = StreamConnectionManagerFactory.RegisterListener(listener, config); ;

            this.Listener.OnMessageReceived += Listener_OnMessageReceived;

            this.Manager.StreamConnectionDisconnected += Manager_StreamConnectionDisconnected;
            this.Manager.Error += Manager_Error;
            this.Manager.Log += Manager_Log;

            // Set only when no error text was recorded after LastErrorMessage was cleared above;
            // an error with neither code nor text records an empty string and still counts as
            // none.
            if (string.IsNullOrEmpty(LastErrorMessage))
                IsConnected = true;
        }
        /// <summary>
        /// Detaches handlers, unregisters the listener and marks the manager disconnected.
        /// </summary>
        internal virtual void Disconnect()
        {
            IsConnected = false;

            if (Listener != null)
            {
                Listener.OnMessageReceived -= Listener_OnMessageReceived;
                StreamConnectionManagerFactory.UnregisterListener(Listener);
            }

            if (Manager != null)
            {
                Manager.StreamConnectionDisconnected -= Manager_StreamConnectionDisconnected;
                Manager.Error -= Manager_Error;
                Manager.Log -= Manager_Log;
            }
        }
        private void Manager_Log(object sender, StreamConnectionEventArgs e)
        {
            if (string.IsNullOrEmpty(e.Text))
                return;

            OnLog?.Invoke(e.Text);
        }
        private void Manager_Error(object sender, StreamConnectionEventArgs e)
        {
            // Without error details a generic message naming the sender is raised, and neither
            // LastErrorMessage nor IsConnected changes.
            if (e.Error == null)
            {
                OnError?.Invoke($"Unknown stream connection error ({sender})");
                return;
            }

            var sb = new StringBuilder();

            // For example, code 10003 with text "invalid key" becomes "[10003] invalid key"; a
            // missing code leaves just the text.
            if (e.Error.Code.HasValue)
                sb.Append('[').Append(e.Error.Code).Append(']').Append(' ');

            if (!string.IsNullOrEmpty(e.Error.Text))
                sb.Append(e.Error.Text);

            this.LastErrorMessage = sb.ToString();

            OnError?.Invoke(this.LastErrorMessage);

            if (e.Error.IsCritical)
                this.IsConnected = false;
        }

        private void Manager_StreamConnectionDisconnected(object sender, StreamConnectionEventArgs e)
        {
            // A close without error details always counts as a disconnect.
            if (e.Error == null)
            {
                OnError?.Invoke($"WebSocket closed with unknown error ({sender}). Disconnect");

                this.IsConnected = false;
                return;
            }

            var sb = new StringBuilder();

            if (e.Error.Code.HasValue)
                sb.Append('[').Append(e.Error.Code).Append(']').Append(' ');

            if (!string.IsNullOrEmpty(e.Error.Text))
                sb.Append(e.Error.Text);

            this.LastErrorMessage = sb.ToString();

            OnError?.Invoke(this.LastErrorMessage);

            // A non-critical close only reports the error, so IsConnected can stay true after this
            // event.
            if (e.Error.IsCritical)
                this.IsConnected = false;
        }

        /// <summary>
        /// Runs for each message the listener raises after Connect; the base does nothing, so
        /// derived managers override it.
        /// </summary>
        protected virtual void Listener_OnMessageReceived(StreamMetadata meta, object message)
        {
        }

        /// <summary>
        /// Formats the error like the handlers above, but when details are missing it only clears
        /// IsConnected and raises nothing.
        /// </summary>
        private void ProcessError(StreamConnectionEventArgs e)
        {
            if (e.Error == null)
            {
                this.IsConnected = false;
                return;
            }

            var sb = new StringBuilder();

            if (e.Error.Code.HasValue)
                sb.Append('[').Append(e.Error.Code).Append(']').Append(' ');

            if (!string.IsNullOrEmpty(e.Error.Text))
                sb.Append(e.Error.Text);

            this.LastErrorMessage = sb.ToString();

            OnError?.Invoke(this.LastErrorMessage);

            if (e.Error.IsCritical)
                this.IsConnected = false;
        }
    }
}
