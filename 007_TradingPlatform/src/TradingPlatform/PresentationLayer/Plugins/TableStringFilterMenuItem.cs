/*
 * One checkable entry in a string filter; Visible starts true and raises VisibleChanged on every
 * set, even when the value is unchanged.
 */
using System;

namespace TradingPlatform.PresentationLayer.Plugins;

public class TableStringFilterMenuItem
{
    public string Key { get; set; }
    public string ToolTipText { get; set; }
    public bool IsChecked { get; set; }
    public object Tag { get; set; }
    public bool Visible {
        get => field;
        set
        {
            field = value;
            VisibleChanged?.Invoke();
        }
    } = true;
    public event Action VisibleChanged;
}
