/*
 * Edits an apply-aggregation hotkey through a button that shows the stored aggregation and opens a
 * time frame picker. The picker's choice comes back through ApplyTimeFrame, which stores it,
 * raises DataChanged and updates the button text.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors;

#region Usings

using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

#endregion


internal class ApplyAggregationCustomHotkeyViewController : ButtonCustomHotkeyViewController
{
    private readonly ApplyAggregationCustomHotkeyInformation customInfo;

    public ApplyAggregationCustomHotkeyViewController(IHtmlBindable bindedObject, ApplyAggregationCustomHotkeyInformation customInfo, string id = null)
        : base(bindedObject, customInfo, id)
    {
        this.customInfo = customInfo;
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        // Shows the stored values on the button. The DataChanged raised here comes before the
        // parent subscribes, because CreateController populates first.
        ApplyTimeFrame(customInfo.Aggregation, customInfo.Range);
    }

    protected override void Button_Click(object a, EventArgs b)
    {
        var location = button.Bounds;
        // The picker opens at the button's top-left corner, seeded with the current aggregation
        // and range.
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = "TimeFrameSelect",
            Parameters = new PluginParameters(
                "customWindow",
                new TimeFrameParameters
                {
                    Aggregation = customInfo.Aggregation,
                    Range = customInfo.Range,
                    OnSelectedValueCallback = ApplyTimeFrame
                })
                .Add("location", location.Location)
        });
    }

    private void ApplyTimeFrame(HistoryAggregation h, DateTimeRange d)
    {
        customInfo.Aggregation = h;
        customInfo.Range = d;
        RaiseDataChanged();
        // A null aggregation leaves the button text empty.
        button.Text = h?.ToString() ?? string.Empty;
    }
}
