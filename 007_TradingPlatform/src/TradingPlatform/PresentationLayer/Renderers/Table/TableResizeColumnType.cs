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
        ,
        /// <summary>Every column's border (the symbol details panel's name).</summary>
        PerAll = AllColumns,
        // 046's time and sales: resized by the header where shown, else in the grid
        ColumnHeaderSelect = Header, ColumnSelect = Grid
    }
}
