using System.Drawing;

namespace TradingPlatform.BusinessLayer.Native;

/// <summary>A mouse action in a host control: the buttons, the click count, the point (control coordinates) and the wheel delta.</summary>
public class NativeMouseEventArgs : EventArgs
{
    public NativeMouseButtons Button { get; }
    public int Clicks { get; }
    public int X { get; }
    public int Y { get; }
    public int Delta { get; }
    public bool Handled { get; set; }

    public Point Location => new(this.X, this.Y);

    public NativeMouseEventArgs(NativeMouseButtons button, int clicks, int x, int y, int delta)
    {
        this.Button = button;
        this.Clicks = clicks;
        this.X = x;
        this.Y = y;
        this.Delta = delta;
    }
}
