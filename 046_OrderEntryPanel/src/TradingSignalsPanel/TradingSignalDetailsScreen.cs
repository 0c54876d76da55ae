/*
 * Shows a single trading signal in a small screen window and closes that window when the user
 * leaves it or opens order entry from it. Initialize creates the view model with a close callback
 * and binds a view to the window's browser. Populate must come after Initialize, because it reads
 * the signal and an optional callback, sets the title, and wraps the callback so the window closes
 * after it runs. After filling the view model, the window is sized to its HTML content and then
 * centred on the stored active-window bounds.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Misc;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Misc;
using TradingPlatform.PresentationLayer.Plugins.Windows;
using TradingSignalsPanel.ViewModels;
using TradingSignalsPanel.Views;

namespace TradingSignalsPanel;

/// <summary>
/// Provides trading signal details
/// </summary>
public class TradingSignalDetailsScreen : Plugin
{
    private TradingSignalDetailsViewModel viewModel;
    private TradingSignalDetailsView view;

    /// <summary>
    /// The plugin's information
    /// </summary>
    /// <returns>Plugin information <seealso cref="PluginInfo"/></returns>
    public static PluginInfo GetInfo()
    {
        return new PluginInfo
        {
            Name = nameof(TradingSignalDetailsScreen),
            TemplateName = "layout.html",
            FolderName = "TradingSignalsPanel",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                PluginType = PluginType.GUI,
                HeaderVisible = true,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.MainWindowCenter
            }
        };
    }

    public override System.Drawing.Size DefaultSize => new(341, 100);

    public override void Initialize()
    {
        base.Initialize();

        // Passing OnCloseAction lets the view model close this window without holding a reference
        // to it.
        this.viewModel = new TradingSignalDetailsViewModel(this.OnCloseAction);

        this.view = new TradingSignalDetailsView(this.Window.Browser)
        {
            BindingContext = this.viewModel
        };
    }

    public override void Populate(PluginParameters args = null)
    {
        base.Populate(args);

        var signal = args?.GetValue<TradingSignal>("PARAMETER");
        var openOrderEntryAction = args?.GetValue<Action<TradingSignal>>("CALLBACK");

        // The title uses the upper-cased side and the ticker, or the root when there is no ticker.
        this.CustomTitle = $"{loc._("Signal")}: {signal?.Side.ToString().ToUpperInvariant()} - {signal?.Ticker ?? signal?.Root}";
        // The window closes even when no callback was passed, because the missing callback is
        // skipped with "?.".
        this.viewModel.OpenOrderEntryAction = s =>
        {
            openOrderEntryAction?.Invoke(s);
            this.Window.Close(PluginClosingContext.ClosedInternally);
        };

        this.viewModel.Populate(signal);

        // Centring runs as the callback after auto-sizing, so it uses the final window size.
        this.AutoSizeWindowToHTMLContent(this.CorrectScreenPosition);
    }

    public override void Dispose()
    {
        this.view.Dispose();
        base.Dispose();
    }

    private void OnCloseAction(object obj)
    {
        this.Window.Close(PluginClosingContext.ClosedInternally);
    }

    private void CorrectScreenPosition()
    {
        Rectangle scrBounds;
        // If "ActiveWindowBound" is not stored as a Rectangle, the window is not repositioned at
        // all.
        if (Application.Instance.Settings.GetSettingValue("ActiveWindowBound") is Rectangle v)
            scrBounds = v;
        else
            return;

        this.Window.Invoke(() =>
        {
            scrBounds = scrBounds.IsEmpty ? this.Window.Screen.PrimaryScreen.WorkingArea : scrBounds;

            var windowSize = this.Window.Size;

            // Uses integer centring: with bounds X=0 and Width=1920 and a window width of 341, X =
            // 0 + 960 - 170 = 790.
            this.Window.Position = new Point(scrBounds.X + scrBounds.Width / 2 - windowSize.Width / 2, scrBounds.Y + scrBounds.Height / 2 - windowSize.Height / 2);
        });
    }
}
