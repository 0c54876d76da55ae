/*
 * String column filter with checkable items and a text filter; it counts as applied only when some
 * item is checked, whatever FilterString holds.
 */
using System.Collections.Generic;
using System.Linq;

namespace TradingPlatform.PresentationLayer.Plugins;

public class TableStringFilterMenu : TableFilterMenu
{
    public List<TableStringFilterMenuItem> Items { get; set; }

    public string FilterString { get; set; }

    public System.Action<TableStringFilterMenuItem> ItemCheckedChanged { get; set; }

    public System.Action<string> FilterStringChanged { get; set; }

    public override bool IsFilterApplied => this.Items.Any(static a => a.IsChecked);
}
