using System.Reflection;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Тип отображения столбца
    /// </summary>
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public enum CustomColumnType
    {
        /// <summary>
        /// Отображать значение
        /// </summary>
        None = 0,
        /// <summary>
        /// Отображать значение и границы, задаваемые пользователем
        /// </summary>
        Value = 1,
        /// <summary>
        /// Отображать кнопку закрытия позиции
        /// </summary>
        Button = 2
    }
}
