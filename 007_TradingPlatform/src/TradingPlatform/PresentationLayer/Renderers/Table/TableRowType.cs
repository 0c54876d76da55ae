namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Вид строки таблицы.
    /// </summary>
    public enum TableRowType
    {
        /// <summary>
        /// Видимая.
        /// </summary>
        Visible,
        /// <summary>
        /// Отображаемая.
        /// </summary>
        Displayed,
        /// <summary>
        /// Видимая фильтром.
        /// </summary>
        VisibleByFilter,
        /// <summary>
        /// Количество отфильтрованных строк.
        /// </summary>
        CountFiltered
    }
}
