/*
 * Declares the item label placement with explicit values 0 to 2, and this panel's own TimeFormat
 * and clock style.
 */
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Obsolete.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace GlobalTimesPanel
{
    enum ItemLabelPlacment
    {
        Above = 0,
        Below = 1,
        Inline = 2
    }

    /// <summary>
    /// Hour24 is 0 and AMPM is 1, unlike ExchangeTimesPanel's TimeFormat, whose values are 12 and
    /// 24.
    /// </summary>
    [Obfuscation(Exclude = true)]
    enum TimeFormat
    {
        Hour24,
        AMPM
    }

    [Obfuscation(Exclude = true)]
    enum ClockStyleType
    {
        Analog,
        Digital
    }
}
