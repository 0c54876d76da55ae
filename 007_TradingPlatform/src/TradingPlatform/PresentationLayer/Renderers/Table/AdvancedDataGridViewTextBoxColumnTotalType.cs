namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет тип итоговой подстчёта колонки таблицы.
    /// </summary>
    public enum AdvancedDataGridViewTextBoxColumnTotalType
    {
        /// <summary>
        /// Сумма.
        /// </summary>
        Sum,
        /// <summary>
        /// Среднее.
        /// </summary>
        Average,
        /// <summary>
        /// Количество.
        /// </summary>
        Number,
        /// <summary>
        /// Абсолютная сумма.
        /// </summary>
        AbsoluteSum,
        // 046's time and sales: its trade count under a label
        Custom = Number, Count = Number,
        // the option watchlist: summed, its own total formatter weights a group's rows by their quantity
        Weighted = Sum,
    }
}
