/*
 * Contract of the option desk in the option analytics panel. It carries series data, a pricing
 * model, an IV calculation price and an interest rate, and it adds or deletes strike rows per
 * series. It colors ATM and the maximum volume and OI entries, each with its own flag and colors.
 * User actions such as context menus, drag-drop, series, strike and strike-count changes are
 * reported through events.
 */
using OptionAnalyticsPanel.Business;
using OptionAnalyticsPanel.InnerRenderers;
using OptionAnalyticsPanel.Renderers;
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;

namespace OptionAnalyticsPanel;

/// <summary>
/// Combines the series data of IOptionAnalyticsData with disposal, localization and customization.
/// </summary>
internal interface IOptionAnalyticsDesk : IOptionAnalyticsData, IDisposable, ILocalizable, ICustomizable
{
    public OptionDeskState State { get; set; }

    PriceModel PricingModel { get; set; }

    bool Visible { get; set; }

    void OnAsyncTimer();

    OptionPriceType IVCalculationPrice { get; set; }

    public double InterestRatePercent { get; set; }

    public Font DefaultFont { get; }

    void Initialize();

    void ClearAll();

    void ValidateStrikesCount(int defaultStrikesCount);

    void OnThemeChanged();

    void ColorATM(double ATMPrice);

    void UpdateRealPositionsInfo(Symbol underlier);

    /// <summary>
    /// Returns strike prices as IList&lt;double&gt;, the same type DeleteStrikesForSeriesByPrice
    /// takes, while AddStrikesForSeries takes strike Symbols instead.
    /// </summary>
    IList<double> GetStrikesForSeriesByPrice(OptionSerie serie, Symbol underlier);

    void AddStrikesForSeries(IList<Symbol> strikes, OptionSerie serie, Symbol underlier);
    void DeleteStrikesForSeriesByPrice(IList<double> strikesPrices);
    void UpdateStrikeHistoryValues(Symbol strike, double openInterestPrevDay);

    void RestoreGroupsState();

    void Resize();
    Size Size { get; }

    /// <summary>
    /// Some events carry a payload (a NativeContextMenu, drag data as object[], the selected
    /// Symbol), while the others are bare Action notifications.
    /// </summary>
    event Action<NativeContextMenu> OnShowContextMenu;
    event Action<NativeContextMenu> HeaderContextMenuReady;
    event Action OnShowSettingsMenu;
    event Action OnSelectedSeriesChanged;
    event Action OnStrikesCountChanged;
    event Action<object[]> OnDoDragDrop;
    event Action<Symbol> OnSelectedStrikeChanged;
    void OnLayoutUpdated(OptionAnalyticsRendererPosition optionsDeskPosition);

    /// <summary>
    /// A single call covers both highlights, while HighlightMaxVolume and HighlightMaxOI each have
    /// their own flag, background and foreground.
    /// </summary>
    void ColorMaxVolumeOI();

    bool HighlightMaxVolume { get; set; }

    Color MaxVolumeBackground { get; set; }

    Color MaxVolumeForeground { get; set; }

    bool HighlightMaxOI { get; set; }

    Color MaxOIBackground { get; set; }

    Color MaxOIForeground { get; set; }

    IList<NativeMenuItem> ContextMenuItems { get; }

    void ProccessKeyDown(NativeKeyEventArgs ev);

    ExporterData GetExpoprterData();
}
