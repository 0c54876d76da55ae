/*
 * Provides a window for creating or editing a symbol map. The user picks a tradable symbol and
 * then either one data symbol (simple mode) or separate symbols for quotes, tick, minute and day
 * history, and volume analysis (custom mode). Initialize binds the lookup, radio-switcher and
 * button controllers to template element ids and must run before Populate. Populate fills them
 * from either a passed symbol or an existing map, and it chooses the mode. Apply builds
 * SymbolMappingParameters from the lookups of the current mode, then adds a new map or updates the
 * edited one by id, depending on whether modifiedMap is set.
 */
namespace SymbolsMappingPanel;

using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public sealed class SymbolMappingSettingsScreen : Plugin
{
    /// <summary>
    /// Element ids of the two template zones that the mode switch shows and hides; CLASS_NONE is
    /// passed as the class argument of each update.
    /// </summary>
    private const string SIMPLE_ZONE = "simple_zone";
    private const string CUSTOM_ZONE = "custom_zone";
    private const string CLASS_NONE = "none";

    private SymbolLookupViewController tradableSymbolLookup;
    private SymbolLookupViewController quotesAndHistorySymbolLookup;
    private SymbolLookupViewController quotesAndTradesSymbolLookup;
    private SymbolLookupViewController tickHistorySymbolLookup;
    private SymbolLookupViewController minuteHistorySymbolLookup;
    private SymbolLookupViewController dayHistorySymbolLookup;
    private SymbolLookupViewController volumeAnalysisSymbolLookup;
    private RadioButtonSwitcherViewController mappingTypeController;
    private ButtonViewController applyButton;
    private ButtonViewController cancelButton;

    /// <summary>
    /// The map being edited. While it is null, Apply adds a new map. Only Populate's existing-map
    /// path sets it, and closing the window clears it.
    /// </summary>
    private SymbolMap modifiedMap;

    /// <summary>
    /// The template name is built from the class name, so the HTML file must be named after this
    /// class and sit in the given folder.
    /// </summary>
    public static PluginInfo GetInfo()
    {
        return new()
        {
            Name = nameof(SymbolMappingSettingsScreen),
            Title = "Symbol mapping settings",
            FolderName = "SymbolsMappingPanel",
            TemplateName = $"{nameof(SymbolMappingSettingsScreen)}.html",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                HeaderVisible = true,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen
            }
        };
    }

    public override Size DefaultSize => new(341, 348);

    /// <summary>
    /// The getter casts the selected item's value, so it needs an item to be selected. The setter
    /// selects the first item whose value equals the given mode, or null if none matches.
    /// </summary>
    private MappingType MappingType
    {
        get => (MappingType)mappingTypeController.SelectedItem.Value;
        set => mappingTypeController.SelectedItem =
            mappingTypeController.Items.FirstOrDefault(i => (MappingType)i.Value == value);
    }

    public override void Initialize()
    {
        base.Initialize();

        // Each lookup is tied to the template element with the given id.
        this.tradableSymbolLookup =
            new SymbolLookupViewController(this.Window.Browser, "tradable_lookup");
        this.tradableSymbolLookup.Initialize();

        this.quotesAndHistorySymbolLookup = new SymbolLookupViewController(this.Window.Browser, "quotesAndHistory_lookup");
        this.quotesAndHistorySymbolLookup.Initialize();
        // Only the simple-mode lookup is wired; changing it outside custom mode copies its symbol
        // into every custom-mode lookup, so switching to Custom starts from that one source.
        this.quotesAndHistorySymbolLookup.ValueChanged += QuotesAndHistorySymbolLookup_ValueChanged;

        this.quotesAndTradesSymbolLookup = new SymbolLookupViewController(this.Window.Browser, "quotesAndTrades_lookup");
        this.quotesAndTradesSymbolLookup.Initialize();

        this.tickHistorySymbolLookup = new SymbolLookupViewController(this.Window.Browser, "tickHistory_lookup");
        this.tickHistorySymbolLookup.Initialize();
        this.minuteHistorySymbolLookup = new SymbolLookupViewController(this.Window.Browser, "minuteHistory_lookup");
        this.minuteHistorySymbolLookup.Initialize();

        this.dayHistorySymbolLookup = new SymbolLookupViewController(this.Window.Browser, "dayHistory_lookup");
        this.dayHistorySymbolLookup.Initialize();

        this.volumeAnalysisSymbolLookup = new SymbolLookupViewController(this.Window.Browser, "volumeAnalysis_lookup");
        this.volumeAnalysisSymbolLookup.Initialize();

        this.mappingTypeController = new RadioButtonSwitcherViewController(this.Window.Browser, "mappingType");
        this.mappingTypeController.Initialize();
        // Each item carries its enum value, so the MappingType getter can cast SelectedItem.Value
        // back to MappingType.
        this.mappingTypeController.Items = new()
        {
            new SelectItem(nameof(MappingType.Simple), MappingType.Simple),
            new SelectItem(nameof(MappingType.Custom), MappingType.Custom),
        };
        this.mappingTypeController.ValueChanged += MappingTypeController_ValueChanged;

        this.applyButton = new ButtonViewController(this.Window.Browser, "apply_button");
        this.applyButton.Initialize();
        this.applyButton.Click += ApplyButton_Click;

        this.cancelButton = new ButtonViewController(this.Window.Browser, "cancel_button");
        this.cancelButton.Initialize();
        this.cancelButton.Click += CancelButton_Click;
    }

    public override void Populate(PluginParameters args = null)
    {
        base.Populate(args);

        // Every controller is populated before any symbol or mode is set below.
        this.tradableSymbolLookup.Populate();
        this.quotesAndHistorySymbolLookup.Populate();
        this.quotesAndTradesSymbolLookup.Populate();
        this.tickHistorySymbolLookup.Populate();
        this.minuteHistorySymbolLookup.Populate();
        this.dayHistorySymbolLookup.Populate();
        this.volumeAnalysisSymbolLookup.Populate();
        this.mappingTypeController.Populate();

        // Opening with a symbol fills only the tradable lookup and uses simple mode. modifiedMap
        // stays null, so Apply adds a new map.
        if (args?.GetParam("SYMBOL") is Symbol symbol1)
        {
            this.tradableSymbolLookup.SetSymbolAsync(symbol1);
            this.MappingType = MappingType.Simple;
            return;
        }

        // Without a symbol or an existing map, the lookups stay empty and simple mode is set.
        if (args?.GetParam("PARAMETER") is not SymbolMap symbolMap)
        {
            this.MappingType = MappingType.Simple;
            return;
        }

        // A null quotes symbol makes each test pass, so a map with no quotes symbol opens in
        // simple mode. Otherwise simple mode is chosen only when every history and volume symbol
        // equals the quotes symbol. The type is set before the lookups load, which they do on
        // background tasks.
        if (symbolMap.QuotesSymbol?.Equals(symbolMap.TickHistorySymbol) != false &&
            symbolMap.QuotesSymbol?.Equals(symbolMap.MinuteHistorySymbol) != false &&
            symbolMap.QuotesSymbol?.Equals(symbolMap.DayHistorySymbol) != false &&
            symbolMap.QuotesSymbol?.Equals(symbolMap.VolumeAnalysisSymbol) != false)
            this.MappingType = MappingType.Simple;
        else
            this.MappingType = MappingType.Custom;

        // The lookups are set in order without awaiting, so the seven loads may finish in any
        // order.
        this.tradableSymbolLookup.SetSymbolAsync(symbolMap.TradableSymbol);
        // The quotes symbol also seeds the simple-mode lookup, whose change handler leaves the
        // custom lookups set just below alone in custom mode, selected above.
        this.quotesAndHistorySymbolLookup.SetSymbolAsync(symbolMap.QuotesSymbol);
        this.quotesAndTradesSymbolLookup.SetSymbolAsync(symbolMap.QuotesSymbol);
        this.tickHistorySymbolLookup.SetSymbolAsync(symbolMap.TickHistorySymbol);
        this.minuteHistorySymbolLookup.SetSymbolAsync(symbolMap.MinuteHistorySymbol);
        this.dayHistorySymbolLookup.SetSymbolAsync(symbolMap.DayHistorySymbol);
        this.volumeAnalysisSymbolLookup.SetSymbolAsync(symbolMap.VolumeAnalysisSymbol);

        // From here on, Apply updates this map by its id instead of adding a new one.
        this.modifiedMap = symbolMap;
    }

    protected override void OnWindowClose()
    {
        this.modifiedMap = null;

        base.OnWindowClose();
    }

    /// <summary>
    /// The mode is re-read from the switcher, and exactly one of the two zones is left visible.
    /// </summary>
    private void MappingTypeController_ValueChanged(ViewController viewController)
    {
        if (this.MappingType == MappingType.Simple)
        {
            this.Window.Browser.UpdateHtml(SIMPLE_ZONE, HtmlAction.Show, CLASS_NONE);
            this.Window.Browser.UpdateHtml(CUSTOM_ZONE, HtmlAction.Hide, CLASS_NONE);
        }
        else
        {
            this.Window.Browser.UpdateHtml(SIMPLE_ZONE, HtmlAction.Hide, CLASS_NONE);
            this.Window.Browser.UpdateHtml(CUSTOM_ZONE, HtmlAction.Show, CLASS_NONE);
        }
    }

    private void ApplyButton_Click(object sender, EventArgs e)
    {
        // The active flag is carried over from the edited map; a new map starts active.
        SymbolMappingParameters parameters = new(this.tradableSymbolLookup.SelectedSymbol) { IsActive = this.modifiedMap?.IsActive ?? true };

        // In simple mode the single lookup's symbol fills all five data slots. For example,
        // picking symbol S makes the quotes, tick, minute, day and volume symbols all S.
        if (this.MappingType == MappingType.Simple)
        {
            Symbol symbol = this.quotesAndHistorySymbolLookup.SelectedSymbol;
            parameters.QuotesSymbol = symbol;
            parameters.TickHistorySymbol = symbol;
            parameters.MinuteHistorySymbol = symbol;
            parameters.DayHistorySymbol = symbol;
            parameters.VolumeAnalysisSymbol = symbol;
        }
        else
        {
            // In custom mode the quotes symbol comes from the quotes-and-trades lookup, and the
            // simple-mode lookup is ignored.
            parameters.QuotesSymbol = this.quotesAndTradesSymbolLookup.SelectedSymbol;
            parameters.TickHistorySymbol = this.tickHistorySymbolLookup.SelectedSymbol;
            parameters.MinuteHistorySymbol = this.minuteHistorySymbolLookup.SelectedSymbol;
            parameters.DayHistorySymbol = this.dayHistorySymbolLookup.SelectedSymbol;
            parameters.VolumeAnalysisSymbol = this.volumeAnalysisSymbolLookup.SelectedSymbol;
        }

        // The window closes only after add or update succeeds. Any exception is shown in a message
        // box with its recursive message, and the window stays open with its selections intact.
        try
        {
            if (this.modifiedMap == null)
                Core.Instance.SymbolsMapping.AddSymbolMap(parameters);
            else
                Core.Instance.SymbolsMapping.UpdateSymbolMap(this.modifiedMap.Id, parameters);

            this.Window.Close(PluginClosingContext.ClosedByUserAction);
        }
        catch (Exception ex)
        {
            MessageBoxParameters mbp = new()
            {
                Message = ex.GetMessageRecursive(),
                Buttons = MessageBoxButton.Ok
            };

            Application.Instance.Notifications.ShowMessageBox(mbp, null);
        }
    }

    /// <summary>
    /// Closes without touching the mapping service, so no changes are saved.
    /// </summary>
    private void CancelButton_Click(object sender, EventArgs e)
    {
        this.Window.Close(PluginClosingContext.ClosedByUserAction);
    }

    /// <summary>
    /// The selection is read null-tolerantly, so with no mode selected the symbol is still copied,
    /// as in simple mode.
    /// </summary>
    private void QuotesAndHistorySymbolLookup_ValueChanged(ViewController viewController)
    {
        if (viewController is not SymbolLookupViewController lookupView)
            return;

        if (this.mappingTypeController.SelectedItem?.Value is MappingType.Custom)
            return;

        Symbol symbol = lookupView.SelectedSymbol;

        this.quotesAndTradesSymbolLookup.SelectedSymbol = symbol;
        this.tickHistorySymbolLookup.SelectedSymbol = symbol;
        this.minuteHistorySymbolLookup.SelectedSymbol = symbol;
        this.dayHistorySymbolLookup.SelectedSymbol = symbol;
        this.volumeAnalysisSymbolLookup.SelectedSymbol = symbol;
    }
}
