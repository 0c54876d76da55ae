using System.Reflection;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    /// <summary>
    /// Интервал в цифровом фильтре.
    /// </summary>
    [Obfuscation(ApplyToMembers = true, Exclude = true)]
    public enum NumericIntervalType
    {
        /// <summary>
        /// Закрытый интервал.
        /// </summary>
        Closed,
        /// <summary>
        /// Открытый справа.
        /// </summary>
        RightOpen,
        /// <summary>
        /// Открытый слева.
        /// </summary>
        LeftOpen,
        /// <summary>
        /// Открытый интервал.
        /// </summary>
        Open
    }
}
