using System;
using System.Globalization;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Provides data for the AfterApplicationCultureChanged event.
    /// </summary>
    public sealed class ApplicationEventArgs : EventArgs
    {
        /// <summary>
        /// Gets the culture info of the application.
        /// </summary>
        public CultureInfo Culture { get; private set; }

        /// <summary>
        /// Initializes a new instance of ApplicationEventArgs class.
        /// </summary>
        /// <param name="culture">The culture info of the application.</param>
        public ApplicationEventArgs(CultureInfo culture)
        {
            // Stored as given; null is not rejected.
            Culture = culture;
        }
    }
}
