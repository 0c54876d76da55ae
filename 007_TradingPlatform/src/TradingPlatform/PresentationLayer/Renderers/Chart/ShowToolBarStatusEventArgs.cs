/*
 * Event arguments that carry one public Status flag for subscribers.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ShowToolBarStatusEventArgs : EventArgs
    {
        public bool Status;
    }
}
