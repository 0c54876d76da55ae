/*
 * Base class for vendors that receive data over streams owned by a shared connection manager.
 * Connect registers the vendor as a listener using the subclass-supplied config and attaches log,
 * error and disconnect handlers; Disconnect detaches them and unregisters. The handlers log each
 * event and set the Disconnected flag when a stream drops without an error or with a critical one.
 * Subclasses override OnMessage and OnStreamReconnected, and call Subscribe or Unsubscribe, which
 * do nothing unless Connect has run and Disconnect has not.
 */
using System;
using System.Linq;

using StreamConnectionManager;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace BinanceVendor
{
    internal abstract class StreamVendor : Vendor, IStreamListener
    {
        private readonly VendorContext context;
        private readonly VendorFactory factory;
        private ActionRepeater actionRepeater;
        private bool disconnected;
        /// <summary>
        /// Set by the subclass constructor; its Endpoint, with the context's stream library
        /// setting, forms ManagerKey.
        /// </summary>
        protected StreamConnectionManagerConfig config;
        /// <summary>
        /// Null before Connect and after Disconnect, which is why the Subscribe and Unsubscribe
        /// calls use the null-conditional operator.
        /// </summary>
        private IStreamConnectionManager connectionManager;
        private string id;
        public VendorContext Context
        {
            get => context;
            init => context = value;
        }

        public virtual VendorFactory Factory
        {
            get => factory;
            init => factory = value;
        }

        protected internal ActionRepeater ActionRepeater
        {
            get => actionRepeater;
            set => actionRepeater = value;
        }

        internal bool Disconnected
        {
            get => disconnected;
            private set => disconnected = value;
        }

        protected StreamVendor(StreamConnectionManagerConfig config)
        {
            this.config = config;
        }

        public override ConnectionResult Connect(ConnectRequestParameters parameters)
        {
            // Cleared first so a flag left from an earlier session does not carry into this one.
            Disconnected = false;
            // Ends with the runtime type name, so vendor subclasses with different type names on
            // the same connection get different ids.
            Id = parameters.ConnectionId + a.co.냎() + GetType().Name;

            connectionManager = StreamConnectionManagerFactory.RegisterListener(this, config);
            connectionManager.Log += OnManagerLog;
            connectionManager.Error += OnManagerError;
            connectionManager.StreamConnectionDisconnected += OnStreamConnectionDisconnected;

            // Returns success without waiting on any stream; later failures arrive through the
            // Error and StreamConnectionDisconnected handlers.
            return ConnectionResult.CreateSuccess(a.co.낰(), null);
        }

        public override void Disconnect()
        {
            // When Connect never ran or Disconnect already did, unregistering is skipped and only
            // the base Disconnect runs.
            if (connectionManager is not null)
            {
                connectionManager.Log -= OnManagerLog;
                connectionManager.Error -= OnManagerError;
                connectionManager.StreamConnectionDisconnected -= OnStreamConnectionDisconnected;

                // Cleared before unregistering, so Subscribe calls from this point on are skipped.
                connectionManager = null;
                StreamConnectionManagerFactory.UnregisterListener(this);
            }

            base.Disconnect();
        }

        /// <summary>
        /// The flag is set here; Connect sets it back to false.
        /// </summary>
        protected void MarkDisconnected()
        {
            Disconnected = true;
        }

        public string Id
        {
            get => id;
            private set => id = value;
        }

        /// <summary>
        /// Recomputed on every access from the current config and settings.
        /// </summary>
        public StreamConnectionManagerKey ManagerKey => new StreamConnectionManagerKey(config.Endpoint, Context.Settings.StreamConnectionLibrary);

        public virtual void OnMessage(StreamMetadata stream, object message) { }
        public virtual void OnStreamReconnected(StreamConnectionKey streamConnectionKey) { }

        private void OnManagerLog(object? sender, StreamConnectionEventArgs e)
        {
            // Null or empty text is dropped rather than logged.
            if (string.IsNullOrEmpty(e.Text))
            {
                return;
            }

            Core.Instance.Loggers.Log(e.Text, (LoggingLevel)1, Context.VendorName);
        }

        private void OnManagerError(object? sender, StreamConnectionEventArgs e)
        {
            // With no error object, only the sender is logged at level 1 and the Disconnected flag
            // is left unchanged.
            if (e.Error == null)
            {
                Core.Instance.Loggers.Log(a.co.낣() + sender + a.co.냯(), (LoggingLevel)1);
                return;
            }

            Core.Instance.Loggers.Log($"{Context.VendorName}{a.co.냬()}{sender}{a.co.납()}{e.Error.Code}{a.co.낷()}{e.Error.Text}{a.co.냂()}{e.Error.IsCritical}", (LoggingLevel)2);
            // A non-critical error is only logged at level 2; a critical one also marks the vendor
            // disconnected.
            if (e.Error.IsCritical)
            {
                MarkDisconnected();
            }
        }

        private void OnStreamConnectionDisconnected(object? sender, StreamConnectionEventArgs e)
        {
            // A disconnect with no error is treated as a loss of connection, just like one with a
            // critical error.
            if (e.Error == null)
            {
                Core.Instance.Loggers.Log(a.co.낤() + sender + a.co.냭(), (LoggingLevel)1);
                MarkDisconnected();
            }
            else if (e.Error.IsCritical)
            {
                Core.Instance.Loggers.Log($"{Context.VendorName}{a.co.너()}{sender}{a.co.납()}{e.Error.Code}{a.co.낷()}{e.Error.Text}{a.co.난()}", (LoggingLevel)1);
                MarkDisconnected();
            }
            else
            {
                // A non-critical error is only logged, so Disconnected stays false.
                Core.Instance.Loggers.Log($"{Context.VendorName}{a.co.냣()}{sender}{a.co.넎()}{e.Error?.Code}{a.co.낷()}{e.Error?.Text}", (LoggingLevel)1);
            }
        }

        protected void Subscribe(StreamMetadata[] streams, Action? callback)
        {
            connectionManager?.Subscribe(this, streams, callback);
        }

        protected void Subscribe(string symbol, params string[] streams)
        {
            // For symbol "BTCUSDT" with streams "trade" and "depth", this builds two entries whose
            // names are "btcusdt" plus a fixed separator plus the stream name, and whose topics
            // are "trade" and "depth".
            Subscribe(streams.Select((string x) => new StreamMetadata
            {
                Name = symbol.ToLowerInvariant() + a.co.넌냳() + x,
                Topic = x
            }).ToArray(), null);
        }

        protected void Unsubscribe(StreamMetadata[] streams, Action? callback)
        {
            connectionManager?.Unsubscribe(this, streams, callback);
        }

        protected void Unsubscribe(string symbol, params string[] streams)
        {
            // Builds names exactly as the matching Subscribe overload does, so they match the
            // entries that were subscribed.
            Unsubscribe(streams.Select((string x) => new StreamMetadata
            {
                Name = symbol.ToLowerInvariant() + a.co.넌냳() + x,
                Topic = x
            }).ToArray(), null);
        }
    }
}
