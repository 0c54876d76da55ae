namespace TradingPlatform.PresentationLayer.Renderers.Table {
    /// <summary>
    /// Перечень типов перемещения в таблице: по вертикали, по горизонтали, изменение колонки и перемещение самой колонки.
    /// </summary>
    public enum TableMovingType
    {
        /// <summary>
        /// Вертикальное перемещение.
        /// </summary>
        VerticalScroll,
        /// <summary>
        /// Горизонтальное перемещение.
        /// </summary>
        HorizontalScroll,
        /// <summary>
        /// Изменение колонки.
        /// </summary>
        ColumnResize,
        /// <summary>
        /// Перемещение колонки.
        /// </summary>
        ColumnMoving,
        /// <summary>
        /// Перемещение отсутствует.
        /// </summary>
        None,
        /// <summary>
        /// Перемещение строки.
        /// </summary>
        RowMoving
    }
}
