namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет поставщика описаний колонок.
    /// </summary>
    public interface IColumnDefinitionProvider
    {
        /// <summary>
        /// Определения колонок.
        /// </summary>
        TableColumnDefinition[] ColumnDefinitions { get; }
    }
}
