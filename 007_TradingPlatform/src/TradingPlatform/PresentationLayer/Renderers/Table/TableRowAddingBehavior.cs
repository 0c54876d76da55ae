namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет поведение добавления строки в таблицу.
    /// </summary>
    public enum TableRowAddingBehavior
    {
        /// <summary>
        /// Статичное.
        /// </summary>
        Static,
        /// <summary>
        /// Потоковое.
        /// </summary>
        Stream,
        // 046's time and sales: live trades stream in (rows hidden by the filter are dropped), history is loaded as a whole
        AddInTail = Stream, AddRecordInTheEnd = Stream, AddInHead = Static,
    }
}
