/*
 * Hosts a table of trading signals whose rows come from TradingSignalsViewModel through a
 * TradingSignalsView bound to the plugin's Table. Initialize must run first, because it creates
 * the view model and view that Populate and Dispose use. Populate runs the inherited population
 * before the view model loads its data. Dispose releases the view model, then the view, then the
 * base plugin.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.EqualityComparers;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingSignalsPanel.Misc;
using TradingSignalsPanel.ViewModels;
using TradingSignalsPanel.Views;

namespace TradingSignalsPanel;

public class TradingSignalsPanel : TablePlugin
{
    /// <summary>
    /// Shared comparer for lists of TradingSignal, built on UniqueIdEqualityComparer. Because it is
    /// static, one instance serves every panel.
    /// </summary>
    internal static readonly ListEqualityComparer<TradingSignal> ItemsEqualityComparer =
        new(new UniqueIdEqualityComparer());

    private TradingSignalsViewModel viewModel;
    private TradingSignalsView view;

    public static PluginInfo GetInfo()
    {
        return new PluginInfo
        {
            Name = nameof(TradingSignalsPanel),
            Group = PluginGroup.Monitoring,
            Title = loc.key("Trading signals"),
            ShortName = "Sig",
            SortIndex = 100,
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
            {
                BrowserUsageType = BrowserUsageType.OnDemand,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.MainWindowCenter
            },
            CustomProperties = new Dictionary<string, object>()
            {
                {"ALLOW_MANUAL_CREATION", true}
            }
        };
    }

    /// <summary>
    /// The default size is three units wide and two units tall.
    /// </summary>
    public override System.Drawing.Size DefaultSize => new(this.UnitSize.Width * 3, this.UnitSize.Height * 2);

    /// <summary>
    /// Gives the inherited table code a TradingSignalTableItem as the row type for its columns.
    /// </summary>
    protected override TableItem AssociatedTableItem => new TradingSignalTableItem();

    public override void Initialize()
    {
        base.Initialize();

        this.AlertsAllowed = true;

        this.viewModel = new TradingSignalsViewModel();
        this.view = new TradingSignalsView(this.Table)
        {
            BindingContext = this.viewModel
        };
    }

    public override void Populate(PluginParameters args = null)
    {
        base.Populate(args);
        this.viewModel.Populate();
    }

    public override void Dispose()
    {
        this.viewModel.Dispose();
        this.view.Dispose();
        base.Dispose();
    }
}
