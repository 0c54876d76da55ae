namespace IQFeedVendor.IQFeedApi
{
    using System;

    /// <summary>
    /// Identification values the client reports to the gateway.
    /// </summary>
    public class IQ_Config
    {
        /// <summary>
        /// Gets client socket protocol version
        /// </summary>
        public Version Protocol => new Version(a.g.낒낣());

        /// <summary>
        /// Gets the client product ID
        /// </summary>
        public string ProductID => a.g.낒냯();
    }
}
