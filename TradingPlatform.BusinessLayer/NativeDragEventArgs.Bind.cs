using System.Drawing;

namespace TradingPlatform.BusinessLayer;

public partial class NativeDragEventArgs
{
    /// <summary>The point of the drag (046's bind panel finds the child window under it).</summary>
    public Point MousePosition => this.Location;
}
