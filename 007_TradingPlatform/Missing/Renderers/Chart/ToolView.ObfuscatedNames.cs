// Chart leftovers: the drawing view's state under the names the obfuscated views of src/ (the fixed-range
// profile's view, the order tool) read: 낒냕냕 is the view's movement, 낒냕낗 its selection; on the movement 낒낣넑 is
// IsMoving, 낒낣냪 IsCreating (the drawing is being placed), 낒낣났 PrevY.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract partial class ToolView
    {
        internal Movement 낒냕냕 => this.movement;

        internal Selection 낒냕낗 => this.selection;
    }

    public partial class Movement
    {
        internal bool 낒낣넑
        {
            get => this.IsMoving;
            set => this.IsMoving = value;
        }

        internal bool 낒낣냪 => this.IsCreating;

        internal int 낒낣났
        {
            get => this.PrevY;
            set => this.PrevY = value;
        }
    }

    public abstract partial class DataCacheTool
    {
        /// <summary>Takes the theme's colours (the views call it without the table flag, which the base ignores).</summary>
        public void ThemeChanged() => this.ThemeChanged(true);
    }

    internal static class CustomProfileDataCacheToolExtensions
    {
        /// <summary>The fixed-range profile's load of its range (the view's name for <see cref="CustomProfileDataCacheTool.LoadWithShadow"/>).</summary>
        internal static void 낿(this CustomProfileDataCacheTool tool, TradingPlatform.BusinessLayer.Symbol symbol, System.DateTime from, System.DateTime to, bool forceReload, double customTickSize, TradingPlatform.BusinessLayer.ISessionsContainer sessionsContainer)
            => tool.LoadWithShadow(symbol, from, to, forceReload, customTickSize, sessionsContainer);
    }
}
