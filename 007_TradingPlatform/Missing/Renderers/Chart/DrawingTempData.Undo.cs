using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class DrawingTempData
    {
        /// <summary>The removed drawing's kind (the undo creates a drawing of it again).</summary>
        public DrawingType Type => DataCacheTool.Type;

        /// <summary>The removed drawing's settings (the undo gives them to the new drawing).</summary>
        public IList<SettingItem> Settings => DataCacheTool.Settings;

        /// <summary>The removed drawing's number (the undo puts it back on the new drawing).</summary>
        public int IdNumber => DataCacheTool.IdNumber;
    }
}
