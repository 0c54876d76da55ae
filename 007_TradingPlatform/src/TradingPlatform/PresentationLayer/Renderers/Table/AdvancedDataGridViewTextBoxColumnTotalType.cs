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
        AbsoluteSum
    }
}
