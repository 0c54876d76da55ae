using System.Reflection;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Определяет тип вставления строки внутрь таблицы - вверх или вниз.
    /// </summary>
    [Obfuscation(ApplyToMembers = true, Exclude = true)]
    public enum UpDownType
    {
        /// <summary>
        /// Вставка вверх.
        /// </summary>
        Up,
        /// <summary>
        /// Вставка вниз.
        /// </summary>
        Down,
        /// <summary>
        /// Вставка отсутствует.
        /// </summary>
        None
    }
}
