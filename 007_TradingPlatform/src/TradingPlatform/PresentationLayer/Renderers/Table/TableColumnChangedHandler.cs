namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет обвязку изменения колонки таблицы.
    /// В качестве параметров принимает таблицу и индекс изменившейся колонки.
    /// </summary>
    public delegate void TableColumnChangedHandler(Table table, int index);
}
