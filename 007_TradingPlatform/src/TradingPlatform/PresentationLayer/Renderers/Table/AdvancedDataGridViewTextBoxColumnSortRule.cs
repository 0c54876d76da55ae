namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет правило по которому сортируются значения ячейки в таблице.
    /// </summary>
    public enum AdvancedDataGridViewTextBoxColumnSortRule
    {
        /// <summary>
        /// Строковое значение.
        /// </summary>
        Text,
        /// <summary>
        /// Числовое значение.
        /// </summary>
        Numeric,
        /// <summary>
        /// Дата.
        /// </summary>
        Date,
        Alfavit,
        Automatic,
        DateTime,
        Decimal,
        NumericNoFunc,
    }
}
