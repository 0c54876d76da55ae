namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет обвязку клика по ячейке таблицы.
    /// В качестве параметров принимает столбец и строку.
    /// </summary>
    public delegate void TableCellClickedHandler(Table table, int columnIndex, int rowIndex);
}
