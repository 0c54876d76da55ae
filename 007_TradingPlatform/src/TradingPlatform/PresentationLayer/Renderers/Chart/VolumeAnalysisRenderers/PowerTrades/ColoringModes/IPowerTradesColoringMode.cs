/*
 * A customizable, theme-aware colouring mode for power trades. It names its mode, says whether
 * alert sounds and Telegram messages are allowed, and gives a pen and brush for each area. It can
 * also reset sounds to their defaults and return the sound file path for each area.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades.ColoringModes
{
    public interface IPowerTradesColoringMode : ICustomizable, IThemeChanged
    {
        PowerTradesColoringMode ColoringMode { get; }
        bool AllowPlayAlertSound { get; }
        bool AllowSendToTelegram { get; }

        (Pen, Brush) GetStyle(PowerTradesArea area);

        void ResetSoundToDefault();

        string GetSoundFilePath(PowerTradesArea area);
    }
}
