using System;
using System.Linq;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Provides base capabilities of interaction with the application.
    /// </summary>
    /// <remarks>Obsolete from version v1.2.1. Use the <see cref="IApplication"/>Instance property in plugins.</remarks>
    public sealed class Application
    {
        /// <summary>
        /// The period of the timer that sends OnTimer event (in milliseconds).
        /// </summary>
        public const int TIMER_PERIOD = 500;

        /// <summary>
        /// Provides the IApplication interface instance.
        /// </summary>
        private static IApplication _instance;

        /// <summary>
        /// Provides the IApplication interface instance.
        /// </summary>
        public static IApplication Instance
        {
            // The setter is private and nothing shown assigns it, so any value reaches it only
            // from outside normal calls.
            get { return _instance; }
            private set { _instance = value; }
        }

        /// <summary>
        /// Private constructor: the class only exposes static members and cannot be created.
        /// </summary>
        private Application()
        {
        }
    }
}
