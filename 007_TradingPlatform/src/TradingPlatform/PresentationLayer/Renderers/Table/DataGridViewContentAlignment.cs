namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Выравнивание контента.
    /// </summary>
    public enum DataGridViewContentAlignment
    {
        /// <summary>
        /// Выравнивание не установлено.
        /// </summary>
        NotSet = 0,
        /// <summary>
        /// Слева сверху.
        /// </summary>
        TopLeft = 1,
        /// <summary>
        /// Сверху по центру.
        /// </summary>
        TopCenter = 2,
        /// <summary>
        /// Справа сверху.
        /// </summary>
        TopRight = 4,
        /// <summary>
        /// Слева по центру.
        /// </summary>
        MiddleLeft = 16,
        /// <summary>
        /// По центру.
        /// </summary>
        MiddleCenter = 32,
        /// <summary>
        /// Справа по центру.
        /// </summary>
        MiddleRight = 64,
        /// <summary>
        /// Снизу слева.
        /// </summary>
        BottomLeft = 256,
        /// <summary>
        /// Снизу по центру.
        /// </summary>
        BottomCenter = 512,
        /// <summary>
        /// Снизу справа.
        /// </summary>
        BottomRight = 1024
    }
}
