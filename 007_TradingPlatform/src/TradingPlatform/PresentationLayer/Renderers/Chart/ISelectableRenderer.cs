/*
 * A renderer that can be selected. It has settable width, style as an int, colour and id, and a
 * removable flag.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface ISelectableRenderer
    {
        bool IsSelected { get; set; }
        int Width { get; set; }
        int Style { get; set; }
        Color Color { get; set; }
        int Id { get; set; }
        bool IsRemovable { get; set; }
    }
}
