namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Предоставляет функционал комментария к элементу.
    /// </summary>
    public interface IComment
    {
        /// <summary>
        /// Определяет текст комментария.
        /// </summary>
        string Comment { get; set; }
    }
}
