namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Перечень составных частей таблицы.
    /// </summary>
    public enum TableZone
    {
        /// <summary>
        /// Ячейка.
        /// </summary>
        Cell,
        /// <summary>
        /// Заголовок.
        /// </summary>
        Header,
        /// <summary>
        /// Сетка.
        /// </summary>
        Grid,
        /// <summary>
        /// Таблица.
        /// </summary>
        Table,
        /// <summary>
        /// Вертикальная прокрутка.
        /// </summary>
        VerticalScroll,
        /// <summary>
        /// Активная зона вертикальной прокрутки.
        /// </summary>
        VerticalScrollActiveZone,
        /// <summary>
        /// Заголовок сетки.
        /// </summary>
        HeaderGrid,
        /// <summary>
        /// Кнопка прокрутки сверху.
        /// </summary>
        TopScrollButton,
        /// <summary>
        /// Кнопка прокрутки снизу.
        /// </summary>
        BottomScrollButton,
        /// <summary>
        /// Фильтр заголовка.
        /// </summary>
        HeaderFilter,
        /// <summary>
        /// Горизонтальная прокрутка.
        /// </summary>
        HorizontalScroll,
        /// <summary>
        /// Активная зона горизонтальной прокрутки.
        /// </summary>
        HorizontalScrollActiveZone,
        /// <summary>
        /// Кнопка прокрутки слева.
        /// </summary>
        LeftScrollButton,
        /// <summary>
        /// Кнопка прокрутки справа.
        /// </summary>
        RightScrollButton,
        Row = Cell, // the option desk's name for a hit on a row's cell
    }
}
