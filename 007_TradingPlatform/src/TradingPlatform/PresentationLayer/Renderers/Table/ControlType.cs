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
        ,
        NumericUpDown = NumericSpinner, // 046's multiple order entry table
        /// <summary>A link drawn over a gradient (the symbol details panel's name).</summary>
        GradientRendererLink = Link,
        /// <summary>A numeric spinner (the symbol details panel's name).</summary>
        NumericSpinner,
        /// <summary>An editable text (the account overview panel's custom name).</summary>
        TextBox,
        /// <summary>A cell edited in place by its setting (the watchlist's comment cell); a value of its own.</summary>
        InPlace = 100,
        /// <summary>An on/off switch (the symbols mapping panel's name).</summary>
        Tumbler = CheckBox,
        /// <summary>A flat button (the order placing strategies panel's name).</summary>
        LightButton = Button,
        Checkbox = CheckBox, // the copy-trading panel's name (lct)
        NumericTextBox = NumericSpinner, // the option desk's position cells
        BUTTON = Button, // the trading signals panel's name (046)
        TextButton = Button, // a button with a text or a glyph (the strategies manager's row buttons)
        GlyphButton = Button, // 046's backtest results table: a button drawn as its glyph
        TradingNumeric = NumericSpinner, // the forward curve's custom price cell
        HistogramInTextControl = Histogram, // 046's market depth table: a histogram drawn in the cell behind its text
    }
}
