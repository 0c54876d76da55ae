// Absent from the repository: the drawing-settings toolbar's button with a drop-down list of values, written from
// ChartDrawingSettingsToolbarRenderer (which opens, draws and picks from its popup).
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.PresentationLayer.Renderers.Chart.ToolbarToolTypes;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>A toolbar button whose click opens a list of values; the current value is marked and a picked one is applied.</summary>
internal abstract class DropDownToolButton : ToolButton
{
    /// <summary>Whether its popup is open (the toolbar sets it before drawing the button).</summary>
    public bool IsContextMenuExpanded { get; set; }

    /// <summary>The values the popup lists.</summary>
    public abstract IEnumerable<ToolbarMenuOption> GetOptions();

    /// <summary>The value the active tool has now.</summary>
    protected abstract object CurrentValue { get; }

    /// <summary>Applies the picked value to the active tool.</summary>
    public abstract void SelectValue(object value);

    /// <summary>0 when the two values are the same value; else their order (values that can't be ordered: unequal).</summary>
    public virtual int Compare(object x, object y)
    {
        if (Equals(x, y))
            return 0;
        if (x == null)
            return -1;
        if (y == null)
            return 1;
        return x.GetType() == y.GetType() && x is IComparable comparable ? comparable.CompareTo(y) : 1;
    }

    public bool IsCurrent(ToolbarMenuOption option) => option != null && this.Compare(option.Value, this.CurrentValue) == 0;

    /// <summary>The button, with a small arrow at its bottom-right that points up while the popup is open.</summary>
    public override Rectangle Draw(Graphics gr, Point location, bool isHovered)
    {
        var rect = base.Draw(gr, location, isHovered);
        int x = rect.Right - 7, y = rect.Bottom - 6;
        var arrow = this.IsContextMenuExpanded
            ? new[] { new Point(x, y), new Point(x + 4, y), new Point(x + 2, y - 3) }
            : new[] { new Point(x, y - 3), new Point(x + 4, y - 3), new Point(x + 2, y) };
        gr.FillPolygon(Brushes.Gray, arrow);
        return rect;
    }
}
