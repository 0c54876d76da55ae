namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Отступы при рисовании данных в строках таблицы
    /// </summary>
    public enum TableLineSpacing
    {
        /// <summary>
        /// Row spacing applied when drawing table data.
        /// </summary>
        Normal,
        Compact,
        Double,
        // The names the table settings use.
        Narrow = Compact,
        Wide = Double
    }
}
