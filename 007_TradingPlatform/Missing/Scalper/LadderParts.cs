// Ladder pieces the control base and the position info name and the repository lacks (written from their callers).
namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    using System;

    /// <summary>The platform-wide choice of offset units (ticks or points) the ladder's position info shows P/L in.</summary>
    public class OffsetModeSetting
    {
        public static OffsetModeSetting Instance { get; } = new();

        private OffsetModeView offsetMode = OffsetModeView.Ticks;

        public OffsetModeView OffsetMode
        {
            get => offsetMode;
            set
            {
                if (offsetMode == value)
                    return;
                offsetMode = value;
                OffsetModeChanged?.Invoke();
            }
        }

        public event Action OffsetModeChanged;
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Model
{
    public partial class Level2ModelBase
    {
        /// <summary>One scroll step up (the control's auto-scroll while the scroll mode is Up).</summary>
        internal virtual void ScrollUpDefault() => 낒(1);

        /// <summary>One scroll step down.</summary>
        internal virtual void ScrollDownDefault() => 낿(1);
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    /// <summary>
    /// Base of the ladder's price-panel columns: the control base lists their settings apart, under its display
    /// columns group, one subgroup per panel.
    /// </summary>
    public abstract class ScalperPricePanelRenderer : ScalperRendererBase
    {
    }
}

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>The names of the context menu plugin and its parameters (as the watchlist's menu sends them).</summary>
    internal static class Names
    {
        public const string NativeContextMenu = "NativeContextMenu";
        public const string KeyNativeContextMenu = "Menu";
        public const string KeyPosition = "StartPoint";
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer
{
    public partial class PositionInfoItem
    {
        /// <summary>The value shown when there is no position (nothing to show).</summary>
        private string null_value = "-";
    }
}
