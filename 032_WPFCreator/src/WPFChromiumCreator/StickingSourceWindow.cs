/*
 * Offers another window's current bounds as a snapping target rectangle.
 */
using System.Drawing;

namespace WPFChromiumCreator;

internal class StickingSourceWindow : IStickingSource
{
    public MitanoWPFWindow Window { get; set; }
    public Rectangle Rectangle => this.Window.Bounds;
}
