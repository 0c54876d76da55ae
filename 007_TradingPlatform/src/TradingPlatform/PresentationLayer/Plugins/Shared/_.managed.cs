/*
 * Declares the vocabulary that plugin and renderer code shares: enums for display, coloring,
 * signal and CSV choices, small interfaces that let a host query or drive an object through a
 * contract, two converter delegates and one struct. Nothing here runs; behavior lives in whatever
 * implements the interfaces. The types refer to each other: ICsvDataSource uses CsvSourceType and
 * CsvAccessMode, ISortableContextMenuSource builds on IContextMenuItemsSource, and
 * ITradeAggregator reports changes through its own event. Where members carry no explicit values
 * they are numbered from 0 in declaration order, so the first member is the default and reordering
 * changes the integer behind each name.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Plugins.Shared
{
    /// <summary>
    /// Chooses how a displayed value is colored; each member's Description attribute holds its
    /// readable label, e.g. BySign carries "By sign".
    /// </summary>
    internal enum ValueColoringMode
    {
        [Description("None")]
        None,
        [Description("Compare to previous")]
        CompareToPrevious,
        [Description("By sign")]
        BySign,
        [Description("Selected color")]
        SelectedColor
    }

    /// <summary>
    /// Mixes horizontal members (Left, Center, Right) with vertical ones (Top, Middle, Bottom), so
    /// a single value can describe only one axis.
    /// </summary>
    internal enum ItemAlignment
    {
        Left,
        Center,
        Right,
        Top,
        Middle,
        Bottom
    }

    /// <summary>
    /// Contract for a CSV-backed store of a 너.ScalperCommentCache; Type tells which of the
    /// CsvSourceType sources an implementation is.
    /// </summary>
    internal interface ICsvDataSource : TradingPlatform.BusinessLayer.ICustomizable
    {
        CsvSourceType Type { get; }

        /// <summary>
        /// Returns nothing, so a failed write is reported only through the out error string; mode
        /// says whether the call belongs to an import or an export.
        /// </summary>
        void Write(너.ScalperCommentCache table, CsvAccessMode mode, out string error);

        /// <summary>
        /// Passes any failure back through the out error string alongside the returned table.
        /// </summary>
        너.ScalperCommentCache Read(CsvAccessMode mode, out string error);

        bool IsConfigured();

        IList<TradingPlatform.BusinessLayer.SettingItem> GetSettings(TradingPlatform.BusinessLayer.SettingItemRelation relation, int sortIndex);
    }

    internal enum SignalTriggerMode
    {
        [Description("On bar close")]
        OnBarClose,
        [Description("On bar high/low")]
        OnBarHighLow
    }

    /// <summary>
    /// Up and Down are +1 and -1, so casting to int yields a sign that can be multiplied in; no
    /// member is 0, so default(TrendDirection) matches neither name.
    /// </summary>
    internal enum TrendDirection
    {
        Up = 1,
        Down = -1
    }

    internal enum PriceType
    {
        Bid,
        Ask,
        Last
    }

    /// <summary>
    /// None is 0, so a direction that was never set means unsorted.
    /// </summary>
    internal enum SortDirection
    {
        None,
        Ascending,
        Descending
    }

    internal enum ColoringStyle
    {
        [Description("Standard")]
        Standard,
        [Description("By bar")]
        ByBar
    }

    internal enum OffsetUnit
    {
        Price,
        Ticks,
        Percent
    }

    internal enum DateTimeFormatMode
    {
        [Description("Default")]
        Default,
        [Description("Time only")]
        TimeOnly
    }

    /// <summary>
    /// Bundles separate fonts and colors for a label and its value plus one background color; every
    /// property is settable, so a style can be changed in place.
    /// </summary>
    internal interface ILabelValueStyle
    {
        System.Drawing.Font LabelFont { get; set; }

        System.Drawing.Font ValueFont { get; set; }

        System.Drawing.Color LabelColor { get; set; }

        System.Drawing.Color ValueColor { get; set; }

        System.Drawing.Color BackColor { get; set; }
    }

    /// <summary>
    /// Off is 0, so a default ToggleState is Off.
    /// </summary>
    internal enum ToggleState
    {
        Off,
        On
    }

    /// <summary>
    /// GetSettings hands out setting items for a relation and ApplySettings receives a
    /// SettingsHolder to apply; theme notification comes from IThemeChanged.
    /// </summary>
    internal interface IThemedSettingsProvider : TradingPlatform.PresentationLayer.Plugins.IThemeChanged
    {
        IList<TradingPlatform.BusinessLayer.SettingItem> GetSettings(TradingPlatform.BusinessLayer.SettingItemRelation relation);

        void ApplySettings(TradingPlatform.BusinessLayer.SettingsHolder holder);
    }

    /// <summary>
    /// Unchanged is declared last, so the default value 0 is Up: a direction that was never set
    /// reads as Up, not Unchanged.
    /// </summary>
    internal enum ChangeDirection
    {
        Up,
        Down,
        Unchanged
    }

    /// <summary>
    /// Bounds, Hover and ShortMode are state the host can set on the item; Draw paints it with the
    /// graphics, the chart window and a list of value items.
    /// </summary>
    internal interface IChartInfoItem
    {
        System.Drawing.Rectangle Bounds { get; set; }

        bool Hover { get; set; }

        bool ShortMode { get; set; }

        void Draw(System.Drawing.Graphics graphics, TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow window, List<냣.InfoWindowValueItem> items);
    }

    internal enum SizeLevel
    {
        None,
        Small,
        Medium,
        Large
    }

    internal enum SignalFilterMode
    {
        [Description("All signals")]
        AllSignals,
        [Description("By extremum")]
        ByExtremum
    }

    internal enum CalculationMode
    {
        History,
        Realtime
    }

    /// <summary>
    /// This delegate and ItemConverter below return the same 난.난낶 type, one from a plain double and
    /// one from a 난.난낢.
    /// </summary>
    internal delegate 난.난낶 ValueToItemConverter(double value);

    /// <summary>
    /// Hidden is 0, so an unset value means hidden; VisibilityMode declares the same two names in
    /// the same order.
    /// </summary>
    internal enum PanelVisibility
    {
        Hidden,
        Visible
    }

    internal delegate 난.난낶 ItemConverter(난.난낢 source);

    /// <summary>
    /// Each Description is the member name in lower case, e.g. AskSize carries "asksize" and
    /// PrevClose "prevclose", so every field has a fixed text key.
    /// </summary>
    internal enum Level1FieldKey
    {
        [Description("ask")]
        Ask,
        [Description("bid")]
        Bid,
        [Description("asksize")]
        AskSize,
        [Description("bidsize")]
        BidSize,
        [Description("symbol")]
        Symbol,
        [Description("description")]
        Description,
        [Description("symboltype")]
        SymbolType,
        [Description("expirationdate")]
        ExpirationDate,
        [Description("strikeprice")]
        StrikePrice,
        [Description("exchangename")]
        ExchangeName,
        [Description("last")]
        Last,
        [Description("lastsize")]
        LastSize,
        [Description("lastdatetime")]
        LastDateTime,
        [Description("open")]
        Open,
        [Description("high")]
        High,
        [Description("low")]
        Low,
        [Description("volume")]
        Volume,
        [Description("prevclose")]
        PrevClose,
        [Description("prevsettlement")]
        PrevSettlement,
        [Description("openinterest")]
        OpenInterest,
        [Description("mark")]
        Mark,
        [Description("marksize")]
        MarkSize,
        [Description("averagetradedprice")]
        AverageTradedPrice,
        [Description("change")]
        Change,
        [Description("changepercentage")]
        ChangePercentage,
        [Description("connectionname")]
        ConnectionName,
        [Description("fundingrate")]
        FundingRate,
        [Description("underliername")]
        UnderlierName,
        [Description("quoteassetvolume")]
        QuoteAssetVolume
    }

    internal interface IInfoWindowHost
    {
        System.Drawing.Point CurrentMousePosition { get; set; }

        bool IsMouseIn { get; set; }

        System.Drawing.Point LastMouseMove { get; set; }

        bool IsMouseLeaveChart { get; set; }

        /// <summary>
        /// Passing bounds by ref lets the implementation write back an adjusted rectangle; it
        /// returns the docking type it settles on, given the requested type and the chart and
        /// client areas.
        /// </summary>
        TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowDockingType CalculateDocking(ref System.Drawing.Rectangle bounds, TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowDockingType dockingType, System.Drawing.Rectangle chartBounds, System.Drawing.Rectangle clientBounds);
    }

    internal enum CsvAccessMode
    {
        Import,
        Export
    }

    internal enum ChangeValueMode
    {
        [Description("Absolute")]
        Absolute,
        [Description("Percent")]
        Percent
    }

    /// <summary>
    /// Used as the Type of an ICsvDataSource; LocalCsvFile is 0 and so the default.
    /// </summary>
    internal enum CsvSourceType
    {
        [Description("Local CSV file")]
        LocalCsvFile,
        [Description("FTP CSV file")]
        FtpCsvFile,
        [Description("HTTPS CSV file")]
        HttpsCsvFile,
        [Description("GitHub CSV file")]
        GitHubCsvFile
    }

    internal interface ISortableHeaderItem
    {
        int HeaderSortIndex { get; }

        bool DrawLabel { get; }
    }

    internal enum TextSizeMode
    {
        Small,
        Medium,
        Large
    }

    internal enum AxisSide
    {
        Left,
        Right
    }

    /// <summary>
    /// Combines the level's Value with whether alerting is on, a custom sound path and a sessions
    /// container.
    /// </summary>
    internal interface IAlertLevel
    {
        bool EnabledAlert { get; }

        string CustomAlertSoundPath { get; }

        double Value { get; }

        TradingPlatform.BusinessLayer.CustomSessionsContainer SessionsContainer { get; }
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.Shared.Menus
{
    /// <summary>
    /// IComparer&lt;object&gt; is already inherited through IContextMenuItemsSource, so listing it
    /// again adds no member; CreateContextMenu returns a NativeContextMenu.
    /// </summary>
    internal interface ISortableContextMenuSource : Visuals.IContextMenuItemsSource, IComparer<object>
    {
        TradingPlatform.PresentationLayer.Plugins.NativeContextMenu CreateContextMenu();
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.Shared.Visuals
{
    internal enum HighlightMode
    {
        None,
        Bid,
        Ask,
        Last,
        Spread
    }

    internal enum FillMode
    {
        None,
        Solid,
        Gradient
    }

    internal enum LineStyleMode
    {
        Solid,
        Dashed
    }

    internal interface ISymbolVolumeTypeHolder
    {
        TradingPlatform.BusinessLayer.SymbolVolumeType SymbolVolumeType { get; set; }
    }

    /// <summary>
    /// None is 0 and so the default; the other three members name time, trade count or price change
    /// as what triggers a reset.
    /// </summary>
    internal enum AggregationResetMode
    {
        [Description("None")]
        None,
        [Description("By time")]
        ByTime,
        [Description("By trades count")]
        ByTradesCount,
        [Description("By price change")]
        ByPriceChange
    }

    internal interface IOrderTypeHolder
    {
        TradingPlatform.BusinessLayer.OrderType OrderType { get; }
    }

    internal enum VisibilityMode
    {
        Hidden,
        Visible
    }

    internal enum TextPosition
    {
        Left,
        Center,
        Right
    }

    internal enum VerticalPosition
    {
        Top,
        Middle,
        Bottom
    }

    /// <summary>
    /// Declared from Minimal to Maximum, so the integers 0 through 5 rise with depth and two values
    /// can be compared numerically.
    /// </summary>
    internal enum HistoryDepth
    {
        Minimal,
        Short,
        Medium,
        Long,
        VeryLong,
        Maximum
    }

    internal interface INewOrderPreview
    {
        double MouseOnPrice { get; }

        System.Drawing.Pen NewOrderRectanglePen { get; }
    }

    internal interface IPositionsPricesProvider
    {
        IList<TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.PositionPriceInfo> PositionsPrices { get; }
    }

    internal enum ExtendLineMode
    {
        [Description("None")]
        None,
        [Description("Until Bar")]
        UntilBar,
        [Description("Until Area")]
        UntilArea,
        [Description("Until End")]
        UntilEnd
    }

    internal interface IClosableAtPrice
    {
        void Close(double price);
    }

    /// <summary>
    /// Values run 0 to 3, so All (3) numerically equals Vertical (1) | Horizontal (2), although the
    /// enum has no Flags attribute.
    /// </summary>
    internal enum GridLinesMode
    {
        [Description("None")]
        None,
        [Description("Vertical")]
        Vertical,
        [Description("Horizontal")]
        Horizontal,
        [Description("All")]
        All
    }

    /// <summary>
    /// Adds Merge and Reset to IVolumeAnalysisItem for items that are changed in place.
    /// </summary>
    internal interface IMutableVolumeAnalysisItem : TradingPlatform.BusinessLayer.IVolumeAnalysisItem
    {
        void Merge(TradingPlatform.BusinessLayer.VolumeAnalysisItem item);

        void Reset();
    }

    internal enum VolumeProfilePeriod
    {
        [Description("Full history")]
        FullHistory,
        [Description("Daily")]
        Daily,
        [Description("Weekly")]
        Weekly,
        [Description("Chart session")]
        ChartSession
    }

    internal enum ColorScheme
    {
        Light,
        Dark
    }

    internal interface ICacheClient
    {
        bool IsActiveCacheClient { get; }
    }

    /// <summary>
    /// Same shape as the first two members of IAlertLevel, but here the path property is named
    /// AlertSoundPath rather than CustomAlertSoundPath.
    /// </summary>
    internal interface IAlertSoundSettings
    {
        bool EnabledAlert { get; }

        string AlertSoundPath { get; }
    }

    /// <summary>
    /// Changed passes the aggregator itself, so one handler can tell which of several aggregators
    /// raised it; Process receives each Last trade and Clear resets the aggregator.
    /// </summary>
    internal interface ITradeAggregator : IDisposable, TradingPlatform.BusinessLayer.ICustomizable
    {
        event Action<ITradeAggregator> Changed;

        void Process(TradingPlatform.BusinessLayer.Last last);

        void Clear();
    }

    /// <summary>
    /// Unknown is declared last, so the default value 0 is Buy: a side that was never set reads as
    /// Buy, not Unknown.
    /// </summary>
    internal enum TradeSide
    {
        Buy,
        Sell,
        Unknown
    }

    /// <summary>
    /// A struct with public fields; copying it copies the Text and Brush references, so every copy
    /// shares one Brush object.
    /// </summary>
    internal struct TextWithBrush
    {
        public string Text;
        public System.Drawing.Brush Brush;
    }

    internal enum UpdateMode
    {
        Immediate,
        Throttled
    }

    internal enum TransparencyLevel
    {
        Low,
        Medium,
        High
    }

    internal enum ValueSource
    {
        Volume,
        Trades,
        Delta
    }

    internal enum SelectionMode
    {
        Single,
        Multiple
    }

    /// <summary>
    /// Members carry no explicit values, so inserting one in the middle shifts the integer of every
    /// member after it; Price is 0 and the default.
    /// </summary>
    internal enum ScalperColumnType
    {
        Price,
        BidSize,
        AskSize,
        Volume,
        BuyVolume,
        SellVolume,
        Delta,
        Trades,
        Orders,
        RecentTrades,
        LiquidityChanges,
        PositionInfo,
        BidVolume,
        AskVolume,
        Imbalance,
        Cumulative,
        Spread,
        Time,
        Custom
    }

    /// <summary>
    /// SaveDrawings packs a set of drawings into one SettingItem, and LoadDrawings takes a
    /// SettingsHolder to restore drawings from.
    /// </summary>
    internal interface IDrawingsSerializer
    {
        TradingPlatform.BusinessLayer.SettingItem SaveDrawings(IEnumerable<TradingPlatform.BusinessLayer.Chart.IDrawing> tools);

        void LoadDrawings(TradingPlatform.BusinessLayer.SettingsHolder settingHolder);
    }

    internal enum OrientationMode
    {
        Horizontal,
        Vertical
    }

    internal enum ScaleMode
    {
        Linear,
        Logarithmic
    }

    internal enum AnchorSide
    {
        Left,
        Right
    }

    /// <summary>
    /// Collapsed is 0 and so the default.
    /// </summary>
    internal enum ExpandState
    {
        Collapsed,
        Expanded
    }

    /// <summary>
    /// Load takes a whole HistoricalData and Update a single IHistoryItem; GetValue and
    /// GetCumulativeValue look up a field at a long time key, one plain and one cumulative.
    /// </summary>
    internal interface IVolumeAnalysisCalculator : IDisposable
    {
        double GetValue(TradingPlatform.BusinessLayer.VolumeAnalysisField field, long time);

        double GetCumulativeValue(TradingPlatform.BusinessLayer.VolumeAnalysisField field, long time);

        void Load(TradingPlatform.BusinessLayer.HistoricalData historicalData);

        void Update(TradingPlatform.BusinessLayer.IHistoryItem item);
    }

    internal enum AggregationMode
    {
        Single,
        Cumulative
    }

    internal interface IStateHolder
    {
        bool State { get; }
    }

    /// <summary>
    /// Range and Change each come in points and ticks, plus a percent change; None is 0 and so the
    /// default.
    /// </summary>
    internal enum BarStatisticType
    {
        [Description("None")]
        None,
        [Description("Range (points)")]
        RangePoints,
        [Description("Range (ticks)")]
        RangeTicks,
        [Description("Change (points)")]
        ChangePoints,
        [Description("Change (ticks)")]
        ChangeTicks,
        [Description("Change %")]
        ChangePercent
    }

    internal enum SignMode
    {
        Absolute,
        Signed
    }

    internal interface IColored
    {
        System.Drawing.Color Color { get; }
    }

    internal enum LabelMode
    {
        None,
        Value,
        Percent,
        ValueAndPercent
    }

    internal interface IColumnSizing
    {
        bool AutoSizeColumns { get; }

        void ApplyColumnSizes();

        void FitAllColumnsWidth();
    }

    internal enum ListOrder
    {
        Ascending,
        Descending
    }

    internal enum PlacementSide
    {
        Inside,
        Outside
    }

    /// <summary>
    /// GetItems supplies the entries and Select receives the chosen one as object; the inherited
    /// IComparer&lt;object&gt; lets the entries be ordered, and IsContextMenuExpanded is read-write
    /// state.
    /// </summary>
    internal interface IContextMenuItemsSource : IComparer<object>
    {
        IEnumerable<너.너냺> GetItems();

        void Select(object item);

        bool Contains(너.너냺 item);

        bool IsContextMenuExpanded { get; set; }
    }

    /// <summary>
    /// The first four members take a price from the current bar and NewBarOpen from the new bar's
    /// open; ThisBarClose is 0 and so the default.
    /// </summary>
    internal enum EntryPriceSource
    {
        [Description("This bar Close")]
        ThisBarClose,
        [Description("This bar Open")]
        ThisBarOpen,
        [Description("This bar High")]
        ThisBarHigh,
        [Description("This bar Low")]
        ThisBarLow,
        [Description("New bar Open")]
        NewBarOpen
    }

    internal enum WidthMode
    {
        Fixed,
        Auto,
        Proportional
    }

    internal interface ICursorLocationProvider
    {
        System.Drawing.Point CurCursorLocation { get; }
    }
}
