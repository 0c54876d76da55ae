// VWAP: the VWAP drawing's view (VwapToolView) gives the drawing the handler that reloads its line;
// the drawing calls it when a setting that needs a new calculation changes (its OnRequiredSettingsChanged).
using System;

namespace ChartTools
{
    internal partial class CustomVwapDataCacheTool
    {
        private Action reloadHandler;

        /// <summary>Sets the handler called when the line must be calculated anew (replacing the previous one).</summary>
        internal void SetReloadHandler(Action handler)
        {
            if (this.reloadHandler != null)
                this.OnRequiredSettingsChanged -= this.reloadHandler;
            this.reloadHandler = handler;
            if (handler != null)
                this.OnRequiredSettingsChanged += handler;
        }
    }
}
