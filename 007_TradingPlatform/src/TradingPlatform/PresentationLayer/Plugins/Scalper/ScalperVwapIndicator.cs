/*
 * Tracks the latest VWAP value for the ladder's symbol and exposes it rounded to the ladder's tick
 * size. Changes to the aggregation, symbol, visibility, session or VWAP settings do not reload at
 * once. Instead they mark an update as pending with a timestamp, and OnCycle issues the history
 * request once the delay has passed without a further change. Results arrive through provider
 * events, which store the raw value and re-round it. InitSettings must run after construction to
 * hook the events, set the delay and clear the pending flag; Dispose unhooks them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;
using TradingPlatform.BusinessLayer.History.Aggregations;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper;

internal class ScalperVwapIndicator : ICurrentSymbol, IDisposable, ICustomizable
{
    private readonly DOMDataModelBase _ladderModel;
    private readonly DesktopVwapHistoryProvider _vwapHistoryProvider;
    private readonly VwapRendererSettings _vwapRendererSettings;

    /// <summary>
    /// Together with _lastAggregationChangedTime this forms the debounce state. long.MaxValue is
    /// the idle sentinel: the current time minus MaxValue is negative and so never exceeds the
    /// delay.
    /// </summary>
    private bool _updateRequired;
    private long _lastAggregationChangedTime;
    private TimeSpan _vwapCalculationDelay;

    private HistoryAggregation _historyAggregation;
    internal HistoryAggregation HistoryAggregation
    {
        get => _historyAggregation;
        set
        {
            if (_historyAggregation == value)
            {
                return;
            }
            _historyAggregation = value;

            ScheduleVwapLoaderUpdate();
        }
    }
    private Symbol _currentSymbol;
    public Symbol CurrentSymbol
    {
        get => _currentSymbol;
        set
        {
            if (_currentSymbol == value)
            {
                return;
            }
            _currentSymbol = value;

            ScheduleVwapLoaderUpdate();
        }
    }

    private bool _showVwap;
    internal bool ShowVwap
    {
        get => _showVwap;
        set
        {
            if (_showVwap == value)
            {
                return;
            }
            _showVwap = value;

            if (value)
            {
                ScheduleVwapLoaderUpdate();
            }
            else
            {
                HideVwap();
            }
        }
    }

    /// <summary>
    /// Null means rounding uses the symbol's own tick size.
    /// </summary>
    private double? _customTickSize;
    internal double? CustomTickSize
    {
        get => _customTickSize;
        set
        {
            // There is no equality check, so every assignment re-rounds the stored raw value.
            _customTickSize = value;
            UpdateCurrentVwap();
        }
    }

    private double _currentVwap;
    internal double CurrentVwap
    {
        get => _currentVwap;
        private set => _currentVwap = value;
    }

    /// <summary>
    /// Unrounded value from the last provider item. It is kept so that a tick size change can
    /// re-round it without a new request.
    /// </summary>
    private double _currentVwapValue;

    public bool IsLoading => _vwapHistoryProvider.IsLoading;


    public ScalperVwapIndicator(DOMDataModelBase ladderModel)
    {
        _ladderModel = ladderModel;
        _vwapHistoryProvider = new DesktopVwapHistoryProvider();
        // This assignment schedules an update, but InitSettings later clears the pending flag.
        HistoryAggregation = new HistoryAggregationTime(Period.MIN1, HistoryType.Last);
        _vwapRendererSettings = new VwapRendererSettings();
    }

    internal void InitSettings()
    {
        if (_vwapRendererSettings != null)
        {
            _vwapRendererSettings.ShowStandardDeviation = false;
            _vwapRendererSettings.OnRequiredSettingsChanged += VwapRendererSettings_OnRequiredSettingsChanged;
        }
        if (_ladderModel != null)
        {
            _ladderModel.SessionChanged += SessionsContainer_OnConfigurationChanged;
            _ladderModel.CustomTickSizeChanged += CustomModel_CustomTickSizeChanged;
        }
        if (_vwapHistoryProvider != null)
        {
            _vwapHistoryProvider.OnItemAdded += VwapHistoryProvider_OnItemAdded;
            _vwapHistoryProvider.OnRequestError += VwapHistoryProvider_OnRequestError;
            _vwapHistoryProvider.OnHistoryLoaded += VwapHistoryProvider_OnHistoryLoaded;
        }

        // Cancels the update the constructor scheduled and returns to the idle sentinel.
        _updateRequired = false;
        _lastAggregationChangedTime = long.MaxValue;

        // Changes must settle for this long before OnCycle reloads.
        _vwapCalculationDelay = TimeSpan.FromMilliseconds(500);

        // Assigns the field directly, so no rounding happens until a value arrives.
        _customTickSize = _ladderModel.UseCustomTickSize ? _ladderModel.CustomTickSize : default(double?);
    }

    internal void OnCycle()
    {
        if (_updateRequired)
        {
            // Example: a change at tick T is acted on by the first OnCycle after T + 5,000,000
            // ticks (500 ms at 100 ns per tick). Any further change in between moves T forward.
            if (Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - _lastAggregationChangedTime > _vwapCalculationDelay.Ticks)
            {
                _updateRequired = false;
                _lastAggregationChangedTime = long.MaxValue;

                UpdateVwapLoader();
            }
        }
    }

    internal void UpdateVwapLoader(bool forceReload = false)
    {
        // Clears the value first, so a hidden indicator, a missing or Fake symbol, or a null
        // aggregation all leave CurrentVwap at 0.
        ResetCurrentVwap();

        if (!ShowVwap)
        {
            return;
        }
        if (CurrentSymbol == null || CurrentSymbol.State == BusinessObjectState.Fake)
        {
            return;
        }
        if (HistoryAggregation == null)
        {
            return;
        }

        var aggregationParameters = new HistoryAggregationVwapParameters
        {
            PriceType = _vwapRendererSettings.PriceType,
            Period = _vwapRendererSettings.Period,
            DataType = _vwapRendererSettings.DataType,
            Aggregation = HistoryAggregation,
            StdCalculationType = _vwapRendererSettings.StandardDeviationCalcualtionType,
            TimeZone = _ladderModel.CurrentTimeZone
        };
        // Requests history covering one VWAP period back from now. ToTime is left at default, and
        // forceReload is passed through.
        _vwapHistoryProvider.ProcessRequest(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationVwap(aggregationParameters),
            FromTime = Core.Instance.TimeUtils.DateTimeUtcNow.AddTicks(-_vwapRendererSettings.Period.Ticks),
            ToTime = default,
            CancellationToken = default,
            ForceReload = forceReload,
            Symbol = CurrentSymbol,
            SessionsContainer = _ladderModel.SessionsContainer
        });
        // Zeroes the value again after the request is issued, which discards any value a provider
        // event set during ProcessRequest.
        ResetCurrentVwap();
    }

    internal void HideVwap()
    {
        // Hiding drops the provider's current request immediately, without going through the
        // debounce.
        _vwapHistoryProvider.ClearRequest();
        ResetCurrentVwap();
    }

    private void VwapRendererSettings_OnRequiredSettingsChanged()
    {
        ScheduleVwapLoaderUpdate();
    }

    private void VwapHistoryProvider_OnHistoryLoaded()
    {
        // A load that has no last item leaves the current value unchanged.
        if (_vwapHistoryProvider.LastVwapItem != null)
        {
            SetCurrentVwap(_vwapHistoryProvider.LastVwapItem);
        }
    }

    private void VwapHistoryProvider_OnItemAdded(IVwapHistoryItem item)
    {
        SetCurrentVwap(item);
    }

    private void VwapHistoryProvider_OnRequestError(IVwapHistoryItem item)
    {
        // An error item is applied like any other item, so its Value becomes the current VWAP.
        SetCurrentVwap(item);
    }

    private void SessionsContainer_OnConfigurationChanged()
    {
        ScheduleVwapLoaderUpdate();
    }

    private void CustomModel_CustomTickSizeChanged()
    {
        // Follows the model: a custom tick size applies only while UseCustomTickSize is on;
        // otherwise the value is null, meaning the symbol's tick.
        if (_ladderModel.UseCustomTickSize)
        {
            CustomTickSize = _ladderModel.CustomTickSize;
        }
        else
        {
            CustomTickSize = null;
        }
    }

    public IList<SettingItem> Settings
    {
        get
        {
            // Builds three entries: the on/off switch, the criteria group (the aggregation
            // settings plus the read-only aggregation name) and the appearance group.
            var settings = new List<SettingItem>
            {
                new SettingItemBooleanSwitcher(Strings.ScalperShowVWAP, ShowVwap, 10)
                {
                    Text = loc._(Strings.Status)!,
                    SeparatorGroup = new SettingItemSeparatorGroup(string.Empty, -20)
                }
            };

            var criteriaSettings = HistoryAggregation.Settings.ToList();
            criteriaSettings.Add(new SettingItemString(Strings.Aggregation, HistoryAggregation.Name, 0)
            {
                VisibilityMode = VisibilityMode.ReadOnly
            });
            criteriaSettings.ForEach(i =>
            {
                i.ValueChangingBehavior = SettingItemValueChangingBehavior.Default;
                i.SeparatorGroup = new SettingItemSeparatorGroup(Strings.ChartVwapDimension, -10);
            });
            settings.Add(new SettingItemGroup(Strings.VWAPCriteria, criteriaSettings, 0));

            var appearanceSettings = _vwapRendererSettings.ShowSettingsDialog().ToList();
            // Removes four renderer options from the appearance group, including the
            // standard-deviation line that InitSettings switches off.
            appearanceSettings.RemoveAll(w => w.Name == VwapRendererSettings.LINE_STANDARD_DEVIATION || w.Name == VwapRendererSettings.COLOR_SMB || w.Name == VwapRendererSettings.COLOR_WORKING_TIME || w.Name == VwapRendererSettings.TAG_LINE_COLOR_COMMON);
            appearanceSettings.ForEach(s => s.SeparatorGroup = new SettingItemSeparatorGroup(loc._(Strings.VWAPAppearence), 0));
            settings.Add(new SettingItemGroup(Strings.VwapChartSettings, appearanceSettings, 0));

            return settings;
        }
        set
        {
            // Items are read by name, and any absent item leaves the current state unchanged.
            var settings = new SettingsHolder(value);
            if (settings.TryGetValue(Strings.ScalperShowVWAP, out var item))
            {
                ShowVwap = (bool)item.Value;
            }
            if (settings.TryGetValue(Strings.VWAPCriteria, out var subGroup))
            {
                if (subGroup.Value is IList<SettingItem> settingItems)
                {
                    var subSettings = new SettingsHolder(settingItems);
                    if (subSettings.TryGetValue(Strings.Aggregation, out var aggrItem))
                    {
                        // If the name is unknown the lookup yields null, and the current aggregation is kept.
                        HistoryAggregation = (Core.Instance.HistoryAggregations[aggrItem.Value as string]?.Clone() as HistoryAggregation) ?? HistoryAggregation;
                    }
                    // Applies the whole criteria list, including the read-only name item, to the
                    // chosen aggregation. The explicit schedule also covers parameter changes when
                    // the aggregation is unchanged, because the setter schedules only when the
                    // value differs.
                    HistoryAggregation.Settings = settingItems;
                    ScheduleVwapLoaderUpdate();
                }
            }
            if (settings.TryGetValue(Strings.VwapChartSettings, out item))
            {
                // A value that is not a setting list is passed on as null.
                _vwapRendererSettings.Settings = item.Value as IList<SettingItem>;
            }
        }
    }

    public void Dispose()
    {
        if (_vwapRendererSettings != null)
        {
            _vwapRendererSettings.OnRequiredSettingsChanged -= VwapRendererSettings_OnRequiredSettingsChanged;
        }
        if (_vwapHistoryProvider != null)
        {
            _vwapHistoryProvider.OnItemAdded -= VwapHistoryProvider_OnItemAdded;
            _vwapHistoryProvider.OnRequestError -= VwapHistoryProvider_OnRequestError;
            _vwapHistoryProvider.OnHistoryLoaded -= VwapHistoryProvider_OnHistoryLoaded;
            _vwapHistoryProvider.Dispose();
        }
        if (_ladderModel != null)
        {
            _ladderModel.SessionChanged -= SessionsContainer_OnConfigurationChanged;
            _ladderModel.CustomTickSizeChanged -= CustomModel_CustomTickSizeChanged;
        }
        // Clears state through the setters. CurrentSymbol is nulled before CustomTickSize, so the
        // UpdateCurrentVwap call in the CustomTickSize setter returns at its null-symbol check.
        HistoryAggregation = default;
        CurrentSymbol = default;
        CustomTickSize = default(double?);
    }

    private void SetCurrentVwap(IVwapHistoryItem item)
    {
        // Stores the raw value and then publishes it rounded. Nothing is published while
        // CurrentSymbol is null.
        _currentVwapValue = item.Value;
        UpdateCurrentVwap();
    }

    private double RoundTickSizeVwap(double vwapValue)
    {
        // Passes the custom tick size to RoundPriceToTickSize when one is set, otherwise the
        // symbol's TickSize.
        return CustomTickSize.HasValue ? CurrentSymbol.RoundPriceToTickSize(vwapValue, CustomTickSize.Value) : CurrentSymbol.RoundPriceToTickSize(vwapValue, CurrentSymbol.TickSize);
    }

    private void ScheduleVwapLoaderUpdate()
    {
        _updateRequired = true;
        // Every call restarts the wait, so a burst of changes yields a single reload once the
        // delay has passed after the last change.
        _lastAggregationChangedTime = Core.Instance.TimeUtils.DateTimeUtcNow.Ticks;
    }

    private void UpdateCurrentVwap()
    {
        if (CurrentSymbol == null)
        {
            return;
        }

        CurrentVwap = RoundTickSizeVwap(_currentVwapValue);
    }

    private void ResetCurrentVwap()
    {
        CurrentVwap = 0;
        _currentVwapValue = 0;
    }
}
