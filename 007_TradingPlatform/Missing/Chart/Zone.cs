using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A clickable part of a renderer's panel: where it lies, whether the mouse is over it, what a click does.</summary>
    public class Zone
    {
        public Rectangle ControlRectangle;

        public bool Hovered;

        /// <summary>Run when the zone is clicked (null: the zone only shows).</summary>
        public Action ZoneAction;
    }
}
