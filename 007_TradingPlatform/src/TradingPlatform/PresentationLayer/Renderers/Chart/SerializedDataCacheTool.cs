/*
 * Captures a data cache tool's id number, drawing type, points and settings at construction and
 * exposes them through getters only. The readonly fields fix which objects are held, not what
 * those objects contain.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal class SerializedDataCacheTool
    {
        private readonly int idNumber;
        private readonly TradingPlatform.BusinessLayer.Chart.DrawingType type;
        private readonly double[][] points;
        private readonly System.Collections.Generic.IList<SettingItem> settings;

        public int IdNumber
        {
            get { return idNumber; }
        }

        public TradingPlatform.BusinessLayer.Chart.DrawingType Type
        {
            get { return type; }
        }

        public double[][] Points
        {
            get { return points; }
        }

        public System.Collections.Generic.IList<SettingItem> Settings
        {
            get { return settings; }
        }

        public SerializedDataCacheTool(TradingPlatform.PresentationLayer.Renderers.Chart.DataCacheTool drawing)
        {
            this.idNumber = drawing.IdNumber;
            this.type = drawing.Type;
            this.points = drawing.Points;
            this.settings = drawing.Settings;
        }

        /// <summary>
        /// Casts straight to DataCacheTool, so passing any other IDrawing implementation throws
        /// InvalidCastException before the main constructor runs.
        /// </summary>
        public SerializedDataCacheTool(TradingPlatform.BusinessLayer.Chart.IDrawing drawing) : this((TradingPlatform.PresentationLayer.Renderers.Chart.DataCacheTool)drawing) {}
    }
}
