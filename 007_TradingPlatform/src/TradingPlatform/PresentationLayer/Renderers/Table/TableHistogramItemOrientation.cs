namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Ориентированность колонки таблицы типа гистограмма.
    /// </summary>
    public enum TableHistogramItemOrientation
    {
        /// <summary>
        /// Влево.
        /// </summary>
        Left,
        /// <summary>
        /// Вправо.
        /// </summary>
        Right
    }
}
