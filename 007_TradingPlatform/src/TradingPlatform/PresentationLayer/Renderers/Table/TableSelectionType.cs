namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Тип строки таблицы при выделении.
    /// </summary>
    public enum TableSelectionType
    {
        /// <summary>
        /// Отсутствует выделение.
        /// </summary>
        None,
        /// <summary>
        /// Выделение после клика.
        /// </summary>
        Click,
        /// <summary>
        /// Выделение после наведение курсора.
        /// </summary>
        Hover,
        /// <summary>
        /// Всегда выделена.
        /// </summary>
        AlwaysSelect,
        /// <summary>
        /// В режиме мульти-выделения - выделена только одна строка.
        /// </summary>
        OnlyOneSelectedLine
    }
}
