namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет обвязку по двойному нажатию строки.
    /// В качестве параметров принимаются таблица и строка.
    /// </summary>
    public delegate void TableRowDoubleClickHandler(Table table, TableRow row);
}
