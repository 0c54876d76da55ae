using System.Drawing;

namespace TradingPlatform.BusinessLayer;

/// <summary>Objects dragged over or dropped on a host window: the source (the first object) and the rest, at a screen point.</summary>
public partial class NativeDragEventArgs : EventArgs
{
    public object Source { get; }
    public object[] Data { get; }
    public Point Location { get; }
    public NativeDragDropEffects Effects { get; set; }
    public bool Handled { get; set; }

    public NativeDragEventArgs(object source, object[] data, Point location)
    {
        this.Source = source;
        this.Data = data ?? Array.Empty<object>();
        this.Location = location;
    }

    public NativeDragEventArgs(NativeDragDropEffects effects, object source, object[] data, Point location)
        : this(source, data, location)
    {
        this.Effects = effects;
    }
}
