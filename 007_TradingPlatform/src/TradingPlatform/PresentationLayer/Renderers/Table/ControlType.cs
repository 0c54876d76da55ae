namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Элемент управления в ячейке таблицы.
    /// </summary>
    public enum ControlType
    {
        /// <summary>
        /// Отсутствует.
        /// </summary>
        Empty,
        /// <summary>
        /// Ссылка.
        /// </summary>
        Link,
        /// <summary>
        /// Чекбокс.
        /// </summary>
        CheckBox,
        /// <summary>
        /// Кнопка.
        /// </summary>
        Button,
        /// <summary>
        /// Панель настроек.
        /// </summary>
        EditPlugin,
        /// <summary>
        /// Гистограмма.
        /// </summary>
        Histogram,
        PushButton = Button // the panels' name
        ,
        /// <summary>A selector (the details panels' name).</summary>
        ComboBox
    }
}
