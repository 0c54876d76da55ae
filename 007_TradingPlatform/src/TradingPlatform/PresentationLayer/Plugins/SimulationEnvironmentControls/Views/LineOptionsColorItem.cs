/*
 * Exposes the color inside a line-options setting as a color item. Reading and writing Color go
 * through the LineOptions held in the setting's value. The item shows only when those options use
 * a color.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.SimulationEnvironmentControls.Views;

internal class LineOptionsColorItem : 냣.냣넉
{
    private LineOptions lineOptions;

    protected override string TooltipKey => SettingItem.Text;

    public override Color Color
    {
        get
        {
            return lineOptions.Color;
        }
        protected set
        {
            lineOptions.Color = value;
            // After the color changes, the setting's name and the updated options object are
            // passed to 낿.
            낿(SettingItem.Name, lineOptions);
        }
    }

    public override int GroupButtonSortIndex => 3;

    public override bool IsVisible
    {
        get
        {
            return base.IsVisible && lineOptions.WithColor;
        }
    }

    public LineOptionsColorItem(SettingItemLineOptions setting_item)
        : base()
    {
        낒냡냜 = setting_item;
        // The as cast leaves lineOptions null when the value is not a LineOptions.
        lineOptions = SettingItem.Value as LineOptions;
    }

    public override void Update(IList<SettingItem> settings)
    {
        // The new setting is found by name. If the list has none, the current item and options are
        // kept.
        SettingItem item = settings.GetItemByName(SettingItem.Name);
        if (item != null)
        {
            SettingItem = item;
            lineOptions = SettingItem.Value as LineOptions;
        }
    }
}
