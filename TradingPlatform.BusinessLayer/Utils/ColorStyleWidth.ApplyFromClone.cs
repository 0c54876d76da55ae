namespace TradingPlatform.BusinessLayer.Utils
{
    public partial class ColorStyleWidth
    {
        /// <summary>Takes the colour, style and width of another line (the volume bars' moving-average line keeps its
        /// own object when a setting changes).</summary>
        public void ApplyFromClone(ColorStyleWidth other)
        {
            if (other == null)
                return;
            this.Color = other.Color;
            this.Style = other.Style;
            this.Width = other.Width;
        }
    }
}
