namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Состояния элемента выделения.
    /// </summary>
    public enum CheckState
    {
        /// <summary>
        /// Без выделения.
        /// </summary>
        Unchecked,
        /// <summary>
        /// В выделении.
        /// </summary>
        Checked,
        /// <summary>
        /// Неопределенный.
        /// </summary>
        Indeterminate
    }
}
