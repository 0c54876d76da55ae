/*
 * Abstract base for a table column filter menu. It carries display options, with the clear button
 * shown by default and the filter manager off by default, along with a Point position, the column
 * name, a free Tag and a ClearRequested callback. Derived menus override IsFilterApplied, which
 * the base reports as false.
 */
using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins;

public abstract class TableFilterMenu
{
    private bool allowCancelFilteringButton = true;
    private bool allowFiltrerManager;
    private Point position;

    /// <summary>
    /// <see langword="true"/> to show the 'clear' button; <see langword="false"/> to hide the 'clear' button.
    /// </summary>
    public bool AllowCancelFilteringButton
    {
        get => this.allowCancelFilteringButton;
        set => this.allowCancelFilteringButton = value;
    }
    
    public bool AllowFiltrerManager
    {
        get => this.allowFiltrerManager;
        set => this.allowFiltrerManager = value;
    }

    public Point Position
    {
        get => this.position;
        set => this.position = value;
    }

    public Action ClearRequested;

    public TableFilterMenu() => this.AllowFiltrerManager = false;

    public virtual bool IsFilterApplied => false;
    
    public object Tag { get; set; }
    public string ColumnName { get; set; }
}
