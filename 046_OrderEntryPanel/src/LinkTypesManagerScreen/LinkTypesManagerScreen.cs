#nullable enable
using TradingPlatform.PresentationLayer.Plugins;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace LinkTypesManagerScreen;

/// <summary>
/// Dialog screen to manage link types.
/// </summary>
public class LinkTypesManagerScreen : Plugin
{
    private LinkTypesViewModel? viewModel;
    private LinkTypesView? view;

    /// <summary>
    /// Returns plugin info
    /// </summary>
    public static PluginInfo GetInfo()
    {
        return new PluginInfo
        {
            Name = nameof(LinkTypesManagerScreen),
            Title = loc.key("Link types manager"),
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                AllowsTransparency = true,
                CachingBehavior = CachingBehavior.Cached,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.ScreenCenter,
                ShowInTaskbar = false,
                HeaderVisible = true,
            },
        };
    }

    /// <summary>
    /// Returns default window size
    /// </summary>
    public override Size DefaultSize => new(251, 466);

    /// <summary>
    /// Initializes plugin
    /// </summary>
    public override void Initialize()
    {
        base.Initialize();

        // The view model gets OnCancel so its cancel command and a successful save both close this
        // window.
        this.viewModel = new LinkTypesViewModel(this.OnCancel);
        // The view is bound to the same browser the window hosts, so its element ids must exist in
        // that page.
        this.view = new LinkTypesView(this.Window.Browser) { BindingContext = this.viewModel };
    }

    /// <summary>
    /// Populates window context with given parameters
    /// </summary>
    /// <param name="args">Initial parameters</param>
    public override void Populate(PluginParameters? args = null)
    {
        base.Populate(args);

        // Each population rebuilds the list from the platform's current link types and clears
        // pending changes, so reopening a cached window starts fresh.
        this.viewModel?.Populate();
    }

    /// <summary>
    /// Gives command to change its language
    /// </summary>
    public override void Localize()
    {
        base.Localize();

        this.view?.Localize();
    }

    /// <summary>
    /// Dispose the plugin
    /// </summary>
    public override void Dispose()
    {
        base.Dispose();
        // The view is disposed after the base plugin, releasing its controllers and their HTML
        // elements.
        this.view?.Dispose();
    }

    private void OnCancel(object? obj)
    {
        this.Window.Close();
    }
}
