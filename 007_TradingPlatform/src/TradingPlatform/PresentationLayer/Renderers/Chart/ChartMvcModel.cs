/*
 * Holds the state a chart needs to request and draw history: instrument, account, bar aggregation,
 * drawing style, date range, time zone, tick size and trading-session options. Each property
 * setter stores its value and raises OnModelItemChanged with a ChartModelItem naming what changed,
 * so listeners can react to one kind of change at a time. Changing the aggregation or the drawing
 * style recomputes the allowed styles and may replace the current style. Changing the symbol or
 * aggregation re-checks the history type and can switch the aggregation's history type. The
 * Settings property turns this state into setting items and reads it back, and
 * CreateHistoryRequestParameters packs the result for a history request.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using Constants = TradingPlatform.PresentationLayer.Plugins.Constants;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

#nullable disable
public class ChartMvcModel : MvcModelBase<ModelDataType>, ICustomizable
{
  /// <summary>
  /// Shared table of preset ranges keyed by localization keys, in display order; the first preset
  /// uses the LastDeals range type and every other one uses LastTimeRange with the given period. It
  /// is static and handed out by reference, so a change made through GetAllowedRanges is seen by
  /// every chart model.
  /// </summary>
  private static readonly Dictionary<string, DateTimeRange> g_DateTimeRanges = new Dictionary<string, DateTimeRange>()
  { 
    {
      loc.key(OsLocalization.Ranges.RangeNone),
      new DateTimeRange(Period.NONE, DateTimeRangeType.LastDeals)
    },
    {
      loc.key(OsLocalization.Ranges.Range1Hour),
      new DateTimeRange(Period.HOUR1, DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.Range3Hours),
      new DateTimeRange(Period.HOUR3, DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.Range6Hours),
      new DateTimeRange(Period.HOUR6, DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.Range12Hours),
      new DateTimeRange(Period.HOUR12, DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.Range1Day),
      new DateTimeRange(Period.DAY1, DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast48Hours),
      new DateTimeRange(new Period(BasePeriod.Day, 3), DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast80Hours),
      new DateTimeRange(new Period(BasePeriod.Day, 5), DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast7Days),
      new DateTimeRange(new Period(BasePeriod.Day, 10), DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast2Weeks),
      new DateTimeRange(new Period(BasePeriod.Day, 20), DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.Range1Month),
      new DateTimeRange(Period.MONTH1, DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast2Months),
      new DateTimeRange(new Period(BasePeriod.Month, 3), DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast4Months),
      new DateTimeRange(new Period(BasePeriod.Month, 6), DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.Range1Year),
      new DateTimeRange(Period.YEAR1, DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast2Years),
      new DateTimeRange(new Period(BasePeriod.Year, 3), DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast4Years),
      new DateTimeRange(new Period(BasePeriod.Year, 5), DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast8Years),
      new DateTimeRange(new Period(BasePeriod.Year, 10), DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast16Years),
      new DateTimeRange(new Period(BasePeriod.Year, 20), DateTimeRangeType.LastTimeRange)
    },
    {
      loc.key(OsLocalization.Ranges.RangeLast32Years),
      new DateTimeRange(new Period(BasePeriod.Year, 50), DateTimeRangeType.LastTimeRange)
    }
  };
  /// <summary>
  /// Matches the literal "ShowAllSessions" that the Settings getter and setter use as the item
  /// name.
  /// </summary>
  internal const string ShowAllSessionsSettingName = "ShowAllSessions";
  /// <summary>
  /// A default-constructed TimeZone here means "follow the globally selected time zone" rather than
  /// a fixed zone.
  /// </summary>
  private TimeZone timeZone;
  private double customTickSize = 1.0;
  private int customTickSizePrecision;
  private bool useCustomTickSize;
  public bool RequestChartReloading;
  /// <summary>
  /// The container whose sessions shape bars and the out-of-session filter; null stands for the
  /// default choice in the settings selector.
  /// </summary>
  private ISessionsContainer sessionsContainer;
  private NewBarOnSessionBoundaryType resetOnSessionBoundary = default;
  private Symbol symbol;
  private Symbol prevSymbol;
  private Account account;
  private HistoryAggregation aggregation;
  private ChartDrawingType chartDrawingType = ChartDrawingType.Candle;
  private bool showZeroes;
  private bool showAllSessions = true;
  private ChartHistoryType chartHistoryType = ChartHistoryType.Default;
  private List<ChartDrawingType> allowedStyles = new List<ChartDrawingType>();
  /// <summary>
  /// Remembers the last drawing style picked for each aggregation name, so switching aggregations
  /// back restores it if still allowed.
  /// </summary>
  private readonly Dictionary<string, ChartDrawingType> drawingTypesByAggregation = new Dictionary<string, ChartDrawingType>();
  private DateTimeRange range;
  /// <summary>
  /// True while the session container follows the current symbol; it is cleared when the user picks
  /// an explicit container or the default.
  /// </summary>
  private bool sessionsAssignedByInstrument;

  public ChartMvcModel()
  {
    // Default history window of a 3-day period; SetRange later changes this same object in place.
    this.Range = new DateTimeRange(new Period(BasePeriod.Day, 3));
    this.sessionsAssignedByInstrument = true;
    this.sessionsContainer = DefaultSessionsContainer.Instance;
    // These handlers are attached to the long-lived Core instance, so Dispose must detach them or
    // the model stays referenced.
    Core.Instance.CustomSessions.Updated += new EventHandler<CustomSessionEventArgs>(this.OnSessionsChanged);
    Core.Instance.CustomSessions.Assignments.Updated += new EventHandler<CustomSessionEventArgs>(this.OnAssignmentChanged);
  }

  public TimeZone CurrentTimeZone
  {
    get
    {
      // Returns the global selection while the field holds the "follow global" value, so later
      // changes to the global zone show up here.
      return this.timeZone == new TimeZone() ? Core.Instance.TimeUtils.SelectedTimeZone : this.timeZone;
    }
    set
    {
      // Picking the zone that is already globally selected (same TimeZoneInfo Id) stores the
      // "follow global" value instead of a fixed copy, so the chart keeps tracking the global
      // choice.
      this.timeZone = value.TimeZoneInfo.Id != Core.Instance.TimeUtils.SelectedTimeZone.TimeZoneInfo.Id ? value : new TimeZone();
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.TimeZone));
    }
  }

  public double CurrentSymbolTickSize
  {
    // Custom size when enabled, else the symbol's tick size, and NaN when there is no symbol.
    get => this.UseCustomTickSize ? this.CustomTickSize : this.Symbol?.TickSize ?? double.NaN;
  }

  public double MinimalSymbolTickSize
  {
    get
    {
      // With a custom size enabled it wins; otherwise the first entry of the variable tick list is
      // used, and 0.0 when there is no symbol or the list is empty or null.
      if (this.UseCustomTickSize)
        return this.CustomTickSize;
      double minimalSymbolTickSize = 0.0;
      if (this.Symbol != null && (this.Symbol.VariableTickList?.Count ?? 0) > 0)
        minimalSymbolTickSize = this.Symbol.VariableTickList[0].TickSize;
      return minimalSymbolTickSize;
    }
  }

  public double CustomTickSize
  {
    // Reads as NaN while the custom size is disabled, even though the stored value is kept and
    // returned again once enabled.
    get => this.UseCustomTickSize ? this.customTickSize : double.NaN;
    set
    {
      this.customTickSize = value;
      // Precision is recomputed from the decimal form on every assignment, so it always matches
      // the latest stored size whether or not the custom size is in use.
      this.CustomTickSizePrecision = CoreMath.GetValuePrecision((Decimal) value);
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.CustomTickSize));
    }
  }

  public int CustomTickSizePrecision
  {
    get => this.customTickSizePrecision;
    private set => this.customTickSizePrecision = value;
  }

  public bool UseCustomTickSize
  {
    get => this.useCustomTickSize;
    set
    {
      // Notifies with the same CustomTickSize item as the size setter, since both change the
      // effective tick size.
      this.useCustomTickSize = value;
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.CustomTickSize));
    }
  }

  public ISessionsContainer SessionsContainer
  {
    get => this.sessionsContainer;
    private set
    {
      // Only a change of reference notifies, so reassigning the same container raises no
      // CustomSession event.
      if (this.sessionsContainer == value)
        return;
      this.sessionsContainer = value;
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.CustomSession));
    }
  }

  public NewBarOnSessionBoundaryType IsResetOnSessionBoundaryEnabled
  {
    get => this.resetOnSessionBoundary;
    set
    {
      // Skipping equal values avoids a needless ResetOnSessionBoundary notification.
      if (this.resetOnSessionBoundary == value)
        return;
      this.resetOnSessionBoundary = value;
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.ResetOnSessionBoundary));
    }
  }

  public Symbol Symbol
  {
    get => this.symbol;
    set
    {
      // The outgoing symbol is saved first, even when the same symbol is assigned again, so
      // listeners can compare old and new during the Symbol notification.
      this.PrevSymbol = this.symbol;
      this.symbol = value;
      // The history type is checked against the new symbol before listeners hear of the change.
      this.UpdateHistoryTypeRelation();
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.Symbol));
      // Runs after the Symbol notification, so a session change arrives as a second, separate
      // CustomSession event.
      if (this.sessionsAssignedByInstrument)
        this.SessionsContainer = this.Symbol?.FindSessionsContainer();
    }
  }

  public Symbol PrevSymbol
  {
    get => this.prevSymbol;
    private set => this.prevSymbol = value;
  }

  public Account Account
  {
    get => this.account;
    set
    {
      this.account = value;
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.Account));
    }
  }

  public virtual HistoryAggregation Aggregation
  {
    get => this.aggregation;
    set
    {
      // Must not be null: the style update below reads Aggregation.Name. Notification order is
      // Aggregation, then Style from the style update, then any history-type change.
      this.aggregation = value;
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.Aggregation));
      this.UpdateAllowedStyles();
      this.UpdateHistoryTypeRelation();
    }
  }

  public ChartDrawingType ChartDrawingType
  {
    get => this.chartDrawingType;
    set
    {
      // The picked style is remembered under the current aggregation name before validation, so
      // the style update may still replace it. For example, choosing Kagi under a "Renko"
      // aggregation stores Kagi for "Renko", but Kagi is not allowed there and the style falls
      // back to Candle.
      this.chartDrawingType = value;
      string key = this.GetDrawingTypeKey();
      if (key != null)
        this.drawingTypesByAggregation[key] = this.chartDrawingType;
      this.UpdateAllowedStyles();
    }
  }

  public bool ShowZeroes
  {
    get => this.showZeroes;
    set
    {
      this.showZeroes = value;
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.ShowEmptyBars));
    }
  }

  public virtual bool ShowAllSessions
  {
    get => this.showAllSessions;
    set
    {
      this.showAllSessions = value;
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.ShowAllSession));
    }
  }

  /// <summary>
  /// Both bounds come from the shared Range object, so they move whenever SetRange updates it.
  /// </summary>
  public DateTime HistoryFrom => this.Range.From;

  public DateTime HistoryTo => this.Range.To;

  [Obsolete("Мусор")]
  public ChartHistoryRangeMode RangeMode => ChartHistoryRangeMode.Last;

  public ChartHistoryType ChartHistoryType
  {
    get => this.chartHistoryType;
    set
    {
      this.chartHistoryType = value;
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.HistoryType));
    }
  }

  /// <summary>
  /// The setter is private; callers change the window through SetRange, which edits this object
  /// rather than replacing it.
  /// </summary>
  public DateTimeRange Range
  {
    get => this.range;
    private set => this.range = value;
  }

  /// <summary>
  /// Returns the shared static table itself, not a copy.
  /// </summary>
  public Dictionary<string, DateTimeRange> GetAllowedRanges() => ChartMvcModel.g_DateTimeRanges; 

  public static IReadOnlyDictionary<string, DateTimeRange> GetAllowedRangesCache()
  {
    return (IReadOnlyDictionary<string, DateTimeRange>) ChartMvcModel.g_DateTimeRanges;
  }

  public List<ChartDrawingType> GetAllowedStyles()
  {
    // Builds a new list on each call from the aggregation's Name, so Aggregation must be set
    // before this is called.
    List<ChartDrawingType> allowedStyles = new List<ChartDrawingType>();
    // The branding name is checked case-insensitively; when it contains the marker, the full-style
    // groups get one extra style at the end.
    bool flag = Application.Instance.BrandingInformation.ApplicationName.ToLower().Contains("mitano");
    switch (this.Aggregation.Name)
    {
      case "Range":
      case "Renko":
        allowedStyles.Add(ChartDrawingType.Candle);
        allowedStyles.Add(ChartDrawingType.Bar);
        allowedStyles.Add(ChartDrawingType.HLC);
        allowedStyles.Add(ChartDrawingType.BarHL);
        allowedStyles.Add(ChartDrawingType.HL);
        allowedStyles.Add(ChartDrawingType.Line);
        allowedStyles.Add(ChartDrawingType.DotLine);
        allowedStyles.Add(ChartDrawingType.Area);
        if (flag)
        {
          allowedStyles.Add(ChartDrawingType.Mitano);
          break;
        }
        break;
      case "Tick":
      case "Tick Bars":
      case "TimeFrame":
      case "Volume":
      case "Volume Ticks":
      case "Heikin Ashi":
      case "Sine Wave":
        allowedStyles.Add(ChartDrawingType.Candle);
        allowedStyles.Add(ChartDrawingType.Bar);
        allowedStyles.Add(ChartDrawingType.HLC);
        allowedStyles.Add(ChartDrawingType.BarHL);
        allowedStyles.Add(ChartDrawingType.HL);
        allowedStyles.Add(ChartDrawingType.Line);
        allowedStyles.Add(ChartDrawingType.DotLine);
        allowedStyles.Add(ChartDrawingType.Area);
        if (flag)
        {
          allowedStyles.Add(ChartDrawingType.Mitano);
          break;
        }
        break;
      // Round Lots and Trade Rates allow only Line.
      case "Round Lots":
        allowedStyles.Add(ChartDrawingType.Line);
        break;
      case "Trade Rates":
        allowedStyles.Add(ChartDrawingType.Line);
        break;
      case "Ticks Aggregation":
        allowedStyles.Add(ChartDrawingType.Candle);
        allowedStyles.Add(ChartDrawingType.Bar);
        allowedStyles.Add(ChartDrawingType.HLC);
        allowedStyles.Add(ChartDrawingType.BarHL);
        allowedStyles.Add(ChartDrawingType.HL);
        allowedStyles.Add(ChartDrawingType.Line);
        allowedStyles.Add(ChartDrawingType.DotLine);
        allowedStyles.Add(ChartDrawingType.Area);
        if (flag)
        {
          allowedStyles.Add(ChartDrawingType.Mitano);
          break;
        }
        break;
      // Liquidity gets the same eight styles as the other bar aggregations but never the
      // branding-dependent extra.
      case "Liquidity":
        allowedStyles.Add(ChartDrawingType.Candle);
        allowedStyles.Add(ChartDrawingType.Bar);
        allowedStyles.Add(ChartDrawingType.HLC);
        allowedStyles.Add(ChartDrawingType.BarHL);
        allowedStyles.Add(ChartDrawingType.HL);
        allowedStyles.Add(ChartDrawingType.Line);
        allowedStyles.Add(ChartDrawingType.DotLine);
        allowedStyles.Add(ChartDrawingType.Area);
        break;
      case "Kagi":
        allowedStyles.Add(ChartDrawingType.Kagi);
        break;
      case "Point and Figure":
        allowedStyles.Add(ChartDrawingType.PointsAndFigures);
        break;
      // Unknown aggregation names allow only Candle, so every branch yields at least one style and
      // the list is never empty.
      default:
        allowedStyles.Add(ChartDrawingType.Candle);
        break;
    }
    return allowedStyles;
  }

  public void SetRange(DateTimeRange range)
  {
    // Copies period and type into the existing Range rather than replacing it, so holders of that
    // object, such as the range selector item, see the new values.
    this.Range.SetRange(range.Period, range.RangeType);
    this.OnModelItemChanged(new ChartModelItem(ModelDataType.Range));
  }

  public override void Dispose()
  {
    // Removal works with freshly created delegates because delegate equality compares target and
    // method.
    Core.Instance.CustomSessions.Updated -= new EventHandler<CustomSessionEventArgs>(this.OnSessionsChanged);
    Core.Instance.CustomSessions.Assignments.Updated -= new EventHandler<CustomSessionEventArgs>(this.OnAssignmentChanged);
    // References are cleared so the model does not keep the account and symbols alive after
    // disposal.
    this.account = (Account) null;
    this.symbol = (Symbol) null;
    this.PrevSymbol = (Symbol) null;
  }

  protected virtual void UpdateHistoryTypeRelation()
  {
    // Nothing to reconcile before a symbol is set.
    if (this.symbol == null)
      return;
    // A history type the symbol and aggregation cannot serve is reset to Default, which raises a
    // HistoryType notification.
    if (!this.ChartHistoryType.IsAllowed(this.Symbol, this.Aggregation))
      this.ChartHistoryType = ChartHistoryType.Default;
    IHistoryAggregationHistoryTypeSupport aggregation = this.Aggregation as IHistoryAggregationHistoryTypeSupport;
    // Only aggregations that expose a settable history type, on a symbol that is not a
    // placeholder, are adjusted further.
    if (aggregation == null || this.Symbol == null || this.Symbol.State == BusinessObjectState.Fake)
      return;
    HistoryMetadata historyMetadata = this.Symbol.HistoryMetadata;
    // If the current settings can already be downloaded directly, or there is no metadata, the
    // aggregation is left unchanged.
    if (historyMetadata == null || this.Aggregation.GetAggregationToDirectDownload(historyMetadata, this.SessionsContainer, this.IsResetOnSessionBoundaryEnabled) != null)
      return;
    // First fallback: the first history type allowed for time-based aggregation. If that still
    // cannot be downloaded directly and tick-based types exist, the first tick-based type replaces
    // it.
    if (historyMetadata.AllowedHistoryTypesHistoryAggregationTime.Length != 0)
      aggregation.HistoryType = historyMetadata.AllowedHistoryTypesHistoryAggregationTime[0];
    if (this.Aggregation.GetAggregationToDirectDownload(historyMetadata, this.SessionsContainer, this.IsResetOnSessionBoundaryEnabled) != null || historyMetadata.AllowedHistoryTypesHistoryAggregationTick.Length == 0)
      return;
    aggregation.HistoryType = historyMetadata.AllowedHistoryTypesHistoryAggregationTick[0];
  }

  private void UpdateAllowedStyles()
  {
    // The new list goes into the allowedStyles field because the checks below and later calls use
    // it.
    this.allowedStyles = this.GetAllowedStyles();
    string key = this.GetDrawingTypeKey();
    // Keeps the style last picked for this aggregation if still allowed, otherwise Candle if
    // allowed, otherwise the first allowed style; the list is never empty, so indexing [0] is
    // safe. For example, switching to "Kagi" with nothing remembered picks Kagi, the only allowed
    // style.
    if (key != null && this.drawingTypesByAggregation.ContainsKey(key) && this.allowedStyles.Contains(this.drawingTypesByAggregation[key]))
      this.chartDrawingType = this.drawingTypesByAggregation[key];
    else if (this.allowedStyles.Contains(ChartDrawingType.Candle))
      this.chartDrawingType = ChartDrawingType.Candle;
    else
      this.chartDrawingType = this.allowedStyles[0];
    // Always raises Style, even when the style did not change.
    this.OnModelItemChanged(new ChartModelItem(ModelDataType.Style));
  }

  private string GetDrawingTypeKey()
  {
    // The aggregation name is the key; it throws if no aggregation is set.
    return this.aggregation.Name;
  }

  public virtual void UpdateRangeRelation()
  {
    // Without an aggregation there is no default range, so the current one is kept.
    if (this.Aggregation == null)
      return;
    // Resets the window to the aggregation's own default and notifies Range.
    this.SetRange(new DateTimeRange(this.Aggregation.DefaultRange));
  }

  public IList<SettingItem> Settings
  {
    get
    {
      // Each getter call builds a new list of items reflecting the current state; the setter reads
      // the same item names back.
      SettingItemSeparatorGroup itemSeparatorGroup = new SettingItemSeparatorGroup(loc._(OsLocalization.ChartCustomization.SettingPage.PageInformation), 20);
      List<SettingItem> settingItemList = new List<SettingItem>();
      List<SettingItem> settings = new List<SettingItem>();
      // Any failure is logged, and the items built so far are still returned, so the list can be
      // partial.
      try
      {
        // The hidden items carry drawing style, aggregation and range so they round-trip through
        // saved settings without being shown.
        settings.Add((SettingItem) new SettingItemInteger(OsLocalization.ChartCustomization.SettingItemName.ChartDrawingType, (int) this.ChartDrawingType, 0)
        {
            VisibilityMode = VisibilityMode.Hidden
        });
        // The aggregation's own settings are nested one level deep, under a group named after the
        // aggregation; the setter reads that group's Name to find the aggregation again.
        settings.Add((SettingItem) new SettingItemGroup(OsLocalization.ChartCustomization.SettingItemName.Aggregation, (IList<SettingItem>) new List<SettingItem>()
        {
          (SettingItem) new SettingItemGroup(this.Aggregation.Name, this.Aggregation.Settings, 0)
        }, 0) { VisibilityMode = VisibilityMode.Hidden });
        settings.Add((SettingItem) new SettingItemRangeSelector(OsLocalization.ChartCustomization.SettingItemName.DateTimeRange, this.Range, 0)
        {
            VisibilityMode = VisibilityMode.Hidden
        });
        // The custom tick size editor is tied to the UseCustomTickSize item through this
        // visibility relation and starts visible only when that flag is on.
        SettingItemRelationVisibility itemRelationVisibility = new SettingItemRelationVisibility(OsLocalization.ChartCustomization.SettingItemName.UseCustomTickSize, true);
        settings.Add((SettingItem) new SettingItemBoolean(OsLocalization.ChartCustomization.SettingItemName.UseCustomTickSize, this.UseCustomTickSize, 0)
        {
            Text = loc._(OsLocalization.ChartCustomization.SettingItemText.UseCustomTickSize, (string) null, OsLocalization.ChartCustomization.SettingPage.PageInformation)
        });
        List<SettingItem> intSettings = settings;
        SettingItemDouble settingItemDouble = new SettingItemDouble(OsLocalization.ChartCustomization.SettingItemName.CustomTickSize, this.customTickSize, 0)
        {
            Text = loc._(OsLocalization.ChartCustomization.SettingItemText.CustomTickSize, (string) null, OsLocalization.ChartCustomization.SettingPage.PageInformation),
            DecimalPlaces = 8
        };
        // Smallest step and minimum are both 1E-08, matching the 8 decimal places.
        settingItemDouble.Increment = 1E-08;
        settingItemDouble.Minimum = 1E-08;
        settingItemDouble.Relation = (SettingItemRelation) itemRelationVisibility;
        settingItemDouble.Visible = this.UseCustomTickSize;
        intSettings.Add((SettingItem) settingItemDouble);
        List<SelectItem> selectItemList = new List<SelectItem>();
        // The first entry has an empty value and means "use the global time zone"; the setter
        // turns an empty value back into the global selection.
        selectItemList.Add(new SelectItem(OsLocalization.ChartCustomization.SettingItemText.DefaultTimeZone, string.Empty));
        selectItemList.AddRange(((IEnumerable<System.TimeZoneInfo>) TimeZoneInfo.GetSystemTimeZones()).Select<System.TimeZoneInfo, TimeZone>((Func<System.TimeZoneInfo, TimeZone>) (x => new TimeZone(TimeZoneType.UtcOffset, x))).Select<TimeZone, SelectItem>((Func<TimeZone, SelectItem>) (x => new SelectItem(x.ShortName + TimeZone.Cities(x), x.TimeZoneInfo.ToSerializedString()))).ToList<SelectItem>());
        // The "follow global" state selects the empty-valued entry; otherwise the entry whose
        // serialized TimeZoneInfo matches the stored zone is selected. When nothing matches, no
        // entry is preselected.
        settings.Add((SettingItem) new SettingItemSelectorLocalized(OsLocalization.ChartCustomization.SettingItemName.TimeZone, selectItemList.FirstOrDefault<SelectItem>((Func<SelectItem, bool>) (a => this.timeZone == new TimeZone() && a.Value.ToString() == string.Empty || a.Value.ToString() == this.timeZone.TimeZoneInfo.ToSerializedString())), selectItemList, 0)
        {
            Text = loc._(OsLocalization.ChartCustomization.SettingItemText.TimeZone, (string) null, OsLocalization.ChartCustomization.SettingPage.PageInformation)
        });
        // Both this item and the session selectors apply only on an explicit action, not on every
        // value change.
        settings.Add((SettingItem) new SettingItemBoolean("ShowAllSessions", this.ShowAllSessions, 100)
        {
            Text = loc._(OsLocalization.ChartCustomization.SettingItemText.ShowAllSessions, (string) null, OsLocalization.ChartCustomization.SettingPage.PageInformation),
            ValueChangingBehavior = SettingItemValueChangingBehavior.ApplyOnlyByAction
        });
        SelectItem selectItem = new SelectItem(loc._(OsLocalization.ChartCustomization.SettingItemName.Default, (string) null, OsLocalization.ChartCustomization.SettingPage.PageInformation), Constants.DefaultCustomSessionsContainerId);
        // This entry's value is null, so in the setter it matches no custom container and falls
        // into the "assigned by instrument" branch.
        SelectItem assignedByInstrumentItem = new SelectItem(Constants.AssignedByInstrumentContainerText, (IComparable) null);
        List<SelectItem> selectItemList1 = new List<SelectItem>()
        {
          selectItem,
          assignedByInstrumentItem
        };
        selectItemList1.AddRange(Core.Instance.CustomSessions.OfType<CustomSessionsContainer>().Select<CustomSessionsContainer, SelectItem>((Func<CustomSessionsContainer, SelectItem>) (x => new SelectItem(x.Name, x.Id))));
        ISessionsContainer containerResult = this.SessionsContainer;
          string containerId;
          // Maps the current container to a selector value: a custom container gives its Id, and
          // any other value, including null, gives the default id.
          switch (containerResult)
          {
            case DefaultSessionsContainer _:
              containerId = Constants.AssignedByInstrumentContainerText;
              break;
            case CustomSessionsContainer sessionsContainer:
              containerId = sessionsContainer.Id;
              break;
            default:
              containerId = Constants.DefaultCustomSessionsContainerId;
              break;
          }
        
        string str = containerId;
        SelectItem selectItem1;
        // An explicit choice selects the matching entry or falls back to the first, default,
        // entry; a container that follows the instrument always shows the assigned-by-instrument
        // entry.
        if (!this.sessionsAssignedByInstrument)
          selectItem1 = selectItemList1.FirstOrDefault<SelectItem>((Func<SelectItem, bool>) (a => (object) a.Value == (object) str)) ?? selectItemList1.First<SelectItem>();
        else
          selectItem1 = assignedByInstrumentItem;
        settings.Add((SettingItem) new SettingItemSelectorLocalized(OsLocalization.ChartCustomization.SettingItemName.CustomSessions, selectItem1, selectItemList1, 110)
        {
          Text = loc._(OsLocalization.ChartCustomization.SettingItemText.SessionsFilter, (string) null, OsLocalization.ChartCustomization.SettingPage.PageInformation),
          ValueChangingBehavior = SettingItemValueChangingBehavior.ApplyOnlyByAction
        });
        // The option values 0, 1 and 2 are cast straight to NewBarOnSessionBoundaryType, both when
        // preselecting and in the setter.
        List<SelectItem> selectItemList2 = new List<SelectItem>()
        {
          new SelectItem(loc._(OsLocalization.ChartCustomization.SettingItemText.ResetExplicitly, (string) null, OsLocalization.ChartCustomization.SettingPage.PageInformation), 0),
          new SelectItem(loc._(OsLocalization.ChartCustomization.SettingItemText.OnSessionOpen, (string) null, OsLocalization.ChartCustomization.SettingPage.PageInformation), 1),
          new SelectItem(loc._(OsLocalization.ChartCustomization.SettingItemText.OnSessionClose, (string) null, OsLocalization.ChartCustomization.SettingPage.PageInformation), 2)
        };
        List<SettingItem> tradingHoursSettings = settings;
        // An enum value outside these three options preselects the first option.
        SettingItemSelectorLocalized selectorLocalized = new SettingItemSelectorLocalized(OsLocalization.ChartCustomization.SettingItemName.ResetOnSessionBoundary, selectItemList2.FirstOrDefault<SelectItem>((Func<SelectItem, bool>) (a => (int) a.Value == (int) this.IsResetOnSessionBoundaryEnabled)) ?? selectItemList2.First<SelectItem>(), selectItemList2, 120);
        selectorLocalized.Text = loc._(OsLocalization.ChartCustomization.SettingItemText.ResetOnSessionBoundary, (string) null, OsLocalization.ChartCustomization.SettingPage.PageInformation);
        selectorLocalized.ValueChangingBehavior = SettingItemValueChangingBehavior.ApplyOnlyByAction;
        // An inverse visibility relation on the session selector keyed to the default container
        // id.
        selectorLocalized.Relation = (SettingItemRelation) new SettingItemRelationVisibility(OsLocalization.ChartCustomization.SettingItemName.CustomSessions, new object[1]
        {
          (object) Constants.DefaultCustomSessionsContainerId
        })
        {
            IsInverse = true
        };
        tradingHoursSettings.Add((SettingItem) selectorLocalized);
      }
      catch (Exception ex)
      {
        Core.Instance.Loggers.Log(ex, OsLocalization.Files.FileHistoryRequestManager);
      }
      return (IList<SettingItem>) settings;
    }
    set
    {
      // Items are applied in a set order: aggregation before drawing style, so the restored style
      // is remembered under the new aggregation's name; UseCustomTickSize before CustomTickSize.
      SettingsHolder settingsHolder = new SettingsHolder(value);
        SettingItem zeroBasedItem;
        SettingItem from;
        SettingItem to;
        if (settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemName.Aggregation, out zeroBasedItem))
        {
        // Only a group whose value is a List with at least one entry is used; its first child's
        // Name picks the aggregation.
        List<SettingItem> aggregationSettings = (zeroBasedItem as SettingItemGroup)?.Value as List<SettingItem>;
        if (aggregationSettings != null && aggregationSettings.Count >= 1)
        {
          HistoryAggregation ag = Core.Instance.HistoryAggregations.All.FirstOrDefault<HistoryAggregation>((Func<HistoryAggregation, bool>) (f => f.Name == aggregationSettings[0].Name));
          // A tick aggregation whose bar size setting is above 1 tick is swapped for the
          // registered tick-bars aggregation, whose settings then come from the same saved group.
          if (ag is HistoryAggregationTick)
          {
            SettingItemInteger barSize = aggregationSettings.GetItemByPath(OsLocalization.ChartCustomization.SettingItemName.BarSize, OsLocalization.ChartCustomization.SettingItemName.TicksInOneBar) as SettingItemInteger;
            if (barSize != null && (int) barSize.Value > 1)
              ag = Core.Instance.HistoryAggregations.All.FirstOrDefault<HistoryAggregation>((Func<HistoryAggregation, bool>) (i => i is HistoryAggregationTickBars));
          }
          if (ag != null)
          {
            // The change is made on a clone, not on the instance in the registered list, which is
            // then assigned through the property so styles and history type are updated too.
            HistoryAggregation an = ag.Clone() as HistoryAggregation;
            an.Settings = aggregationSettings[0].Value as IList<SettingItem>;
            this.Aggregation = an;
          }
        }
      }
      if (settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemName.ChartDrawingType, out zeroBasedItem))
        this.ChartDrawingType = (ChartDrawingType) (int) zeroBasedItem.Value;
      if (settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemName.DateTimeRange, out zeroBasedItem) && zeroBasedItem.Value is DateTimeRange range)
        this.SetRange(range);
      // A saved custom From/To pair is mapped to the preset whose span is closest. For example, if
      // one preset's span differs from the requested span by 1 day and another by 5 days, the
      // first is chosen; on a tie, OrderBy keeps table order, so the earlier preset wins.
      if (settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemName.CustomRangeFrom, out from) && settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemName.CustomRangeTo, out to))
      {
        DateTime dateTime1 = (DateTime) (from as SettingItemDateTime).Value;
        DateTime dateTime2 = (DateTime) (to as SettingItemDateTime).Value;
        Dictionary<string, DateTimeRange>.ValueCollection allowedRanges = this.GetAllowedRanges().Values;
        if (((IEnumerable<DateTimeRange>) allowedRanges).Any<DateTimeRange>())
        {
          long requestedTicks = (dateTime2 - dateTime1).Ticks;
          this.SetRange(((IEnumerable<DateTimeRange>) allowedRanges).OrderBy<DateTimeRange, long>((Func<DateTimeRange, long>) (a => Math.Abs((a.To - a.From).Ticks - requestedTicks))).First<DateTimeRange>());
        }
      }
      try
      {
        // A failed parse of the serialized zone is logged, and the current zone is kept.
        if (settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemName.TimeZone, out zeroBasedItem) && zeroBasedItem.Value != null)
        {
          string str = ((SelectItem) zeroBasedItem.Value).Value.ToString();
          // An empty value picks the global zone, which the CurrentTimeZone setter stores as
          // "follow global".
          this.CurrentTimeZone = string.IsNullOrEmpty(str) ? Core.Instance.TimeUtils.SelectedTimeZone : new TimeZone(TimeZoneType.UtcOffset, TimeZoneInfo.FromSerializedString(str));
        }
      }
      catch (Exception ex)
      {
        Core.Instance.Loggers.Log(ex, OsLocalization.Files.FileHistoryRequestManager);
      }
      if (settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemName.CustomSessions, out zeroBasedItem))
      {
        string str = zeroBasedItem.GetValue<string>();
        // The default id means an explicit choice of no container; the getter maps the null
        // container back to that same id.
        if (str == Constants.DefaultCustomSessionsContainerId)
        {
          this.sessionsAssignedByInstrument = false;
          this.SessionsContainer = (ISessionsContainer) null;
        }
        else
        {
          // An id that matches no custom container, such as the assigned-by-instrument entry,
          // switches back to following the symbol's own container.
          ISessionsContainer container = Core.Instance.CustomSessions[str];
          if (container == null)
          {
            this.sessionsAssignedByInstrument = true;
            container = this.Symbol?.FindSessionsContainer();
          }
          else
          {
            this.sessionsAssignedByInstrument = false;
          }
          this.SessionsContainer = container;
        }
      }
      // The boundary selector wins; older settings with only the boolean item map true to
      // OnSessionChange and leave the value unchanged when false.
      if (settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemName.ResetOnSessionBoundary, out zeroBasedItem))
        this.IsResetOnSessionBoundaryEnabled = (NewBarOnSessionBoundaryType) (int) ((SelectItem) zeroBasedItem.Value).Value;
      else if (settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemText.ShowNewCandleWhenSessionChanges, out zeroBasedItem) && (bool) zeroBasedItem.Value)
        this.IsResetOnSessionBoundaryEnabled = NewBarOnSessionBoundaryType.OnSessionChange;
      if (settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemName.UseCustomTickSize, out zeroBasedItem))
        this.UseCustomTickSize = (bool) zeroBasedItem.Value;
      if (settingsHolder.TryGetValue("ShowAllSessions", out zeroBasedItem))
        this.ShowAllSessions = (bool) zeroBasedItem.Value;
      // The tick size is applied last; its setter notifies and recomputes precision even when the
      // custom size is off.
      if (!settingsHolder.TryGetValue(OsLocalization.ChartCustomization.SettingItemName.CustomTickSize, out zeroBasedItem))
        return;
      this.CustomTickSize = (double) zeroBasedItem.Value;
    }
  }

  internal virtual HistoryRequestParameters CreateHistoryRequestParameters()
  {
    // Only the start of the range is passed; ExcludeOutOfSession is the inverse of
    // ShowAllSessions.
    return new HistoryRequestParameters()
    {
      FromTime = this.HistoryFrom,
      Symbol = this.Symbol,
      Aggregation = this.Aggregation,
      SessionsContainer = this.SessionsContainer,
      ExcludeOutOfSession = !this.ShowAllSessions,
      NewBarOnSessionBoundaryType = this.IsResetOnSessionBoundaryEnabled
    };
  }

  private void OnSessionsChanged(object arg1, CustomSessionEventArgs arg2)
  {
    // Events for other containers are ignored.
    if (arg2.Container != this.SessionsContainer)
      return;
    // Edits to the container in use trigger a refresh notice; removing it drops the container to
    // null, which the settings selector shows as the default entry.
    if (arg2.Lifecycle != EntityLifecycle.Removing)
    {
      this.OnModelItemChanged(new ChartModelItem(ModelDataType.CustomSession));
    }
    else
    {
      this.SessionsContainer = (ISessionsContainer) null;
    }
  }

  private void OnAssignmentChanged(object arg1, CustomSessionEventArgs arg2)
  {
    // Re-resolves only while following the instrument and a container is already set, so an
    // instrument that resolved to no container is not looked up again on assignment changes.
    if (!this.sessionsAssignedByInstrument || this.SessionsContainer == null)
      return;
    this.SessionsContainer = this.Symbol?.FindSessionsContainer();
  }
}
