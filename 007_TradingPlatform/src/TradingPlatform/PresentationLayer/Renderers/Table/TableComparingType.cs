namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет тип сравнения значений таблицы.
    /// </summary>
    public enum TableComparingType
    {
        /// <summary>
        /// Строковое значение.
        /// </summary>
        String,
        /// <summary>
        /// Целочисленное значение.
        /// </summary>
        Int,
        /// <summary>
        /// Вещественное значение.
        /// </summary>
        Double,
        /// <summary>
        /// Длинное числовое значение.
        /// </summary>
        Long,
        /// <summary>
        /// Дата и время.
        /// </summary>
        DateTime,
        // The numeric kinds as TableColumn names them (each sorts as a number).
        Numeric = Double,
        NumericNegative = Int,
        MultiNumeric = Long,
        // the names the panels use
        ByString = String,
        ByDateTime = DateTime,
        Number = Double,
        Time = DateTime,
        Text = String,
        // the names 046's reports panel uses
        StringType = String,
        Date = DateTime,
        Datetime = DateTime,
        // the names the account overview and trades panels use
        Decimal = Double,
        Integer = Int,
        Currency = Double,
        Percentage = Double,
        Count = Int,
        Lexicographically = String,
        // the positions panel's names
        Alphabetical = String,
        Numeral = Double,
        // the watchlist's names
        DateAndTime = DateTime,
        // the symbols mapping panel's name
        Default = String,
        // the alerts manager's columns that are not sorted by value
        None = String,
        // the option analytics tables' names
        Double2Decimals = Double,
        StringWithCultureIgnore = String,
        DateTimeWithMinute = DateTime,
        SortableDateTime = DateTime, // the strategies manager's log time
        // the event trading panel's names
        DOUBLE = Double,
        STRING = String,
        // the account performance statistics' text columns (parameter name, group)
        Auto = String,
    }
}
