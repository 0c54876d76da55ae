namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Перечень возможных линий в сетке таблицы.
    /// </summary>
    public enum TableGridType
    {
        /// <summary>
        /// Вертикальные линии.
        /// </summary>
        Vertical,
        /// <summary>
        /// Горизонтальные линии.
        /// </summary>
        Horizontal,
        /// <summary>
        /// Все линии.
        /// </summary>
        All,
        /// <summary>
        /// Линии отсутствуют.
        /// </summary>
        None,
        // The names the table settings use.
        HorizontalOnly = Horizontal,
        VerticalOnly = Vertical,
        Both = All
        ,
        /// <summary>Lines around each cell (the symbol details panel's name).</summary>
        BoxBorders = All
    }
}
