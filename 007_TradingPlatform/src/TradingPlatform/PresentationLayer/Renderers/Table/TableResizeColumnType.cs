namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Изменяемый элемент в колонке.
    /// </summary>
    public enum TableResizeColumnType
    {
        /// <summary>
        /// Заголовок.
        /// </summary>
        Header,
        /// <summary>
        /// Сетка.
        /// </summary>
        Grid
        ,
        /// <summary>Header and grid (the details panels' name).</summary>
        AllColumns
    }
}
