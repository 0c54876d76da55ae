namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет шаблон для наблюдателя за элементом <see cref="TableItem"/>.
    /// </summary>
    public interface IItemListener
    {
        /// <summary>
        /// Обновляет элемент.
        /// </summary>
        /// <param name="item">
        /// Элемент <see cref="TableItem"/>.
        /// </param>
        void updateItem(TableItem item);
    }
}
