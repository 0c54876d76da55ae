namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    /// <summary>
    /// The market-depth row's running values under the names its builder (MDDataModel) and its readers (the quantity
    /// and price columns) use: 낒냤넏 is the cumulative size from the top of the window down to this row, 낒냤냧 the
    /// size-weighted average price of those rows. They are the row's two auxiliary values.
    /// </summary>
    public partial class MDDataItem
    {
        internal double 낒냤넏 { get => auxiliaryValue1; set => auxiliaryValue1 = value; }

        internal double 낒냤냧 { get => auxiliaryValue2; set => auxiliaryValue2 = value; }
    }
}
