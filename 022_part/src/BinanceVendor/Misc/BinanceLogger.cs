namespace BinanceVendor.Misc
{
    using System;
    using StreamConnectionManager.Abstractions;
    using TradingPlatform.BusinessLayer.Integration;

    /// <summary>
    /// Logger for Binance connections, implementing both connection logging 
    /// and debug logging interfaces.
    /// </summary>
    public class BinanceLogger : ConnectionLogger, IDebugLogger, IDisposable
    {
        /// <summary>
        /// All instances share the same fixed log name; connectionId tells connections apart.
        /// </summary>
        public BinanceLogger(string connectionId) : base(a.co.냇(), connectionId)
        {
        }

        /// <summary>
        /// Explicit implementation routes debug messages into the connection log.
        /// </summary>
        void IDebugLogger.Log(string message)
        {
            base.Log(message);
        }

        /// <summary>
        /// Explicit, so Dispose is reachable only through an IDisposable reference.
        /// </summary>
        void IDisposable.Dispose()
        {
            base.Dispose();
        }
    }
}
