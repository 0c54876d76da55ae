/*
 * Declares the contracts and enumerations that plugins share: alert monitors with their custom
 * actions and expression trees, hotkeys, linking, view controllers and chart renderers, with no
 * method bodies anywhere. An alert monitor exposes an IExpressionContainer whose ExpressionLists
 * each hold IExpressions; every expression has a LeftOperand, and IBinaryExpression adds a
 * Condition and a RightOperand. IExpressionModelFactory builds those lists and binary expressions,
 * and IAlertMonitorSettingsConverter turns a container into a SettingItem list and back.
 * IAlertsManager enumerates monitors, creates them from AlertMonitorParameters, and edits or
 * deletes them by id string. Many enums add members after the explicitly numbered ones; C# gives
 * each such member the value of the member before it plus one, and several members are aliases
 * that share a value.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions
{
    /// <summary>
    /// Through this interface the only members that act on a monitor are Start, Pause, Restart and
    /// Dispose, and every property is get-only; a monitor's settings are replaced through
    /// IAlertsManager.Edit, which takes new AlertMonitorParameters and the monitor's id.
    /// </summary>
    public interface IAlertMonitor : IBindableEntity, INotifyPropertyChanged, ICustomActionContext, IUniqueID, ICustomizable, IDisposable
    {
        AlertMonitorType Type { get; }

        AlertMonitorStatus Status { get; }

        DateTime CreatedAt { get; }

        DateTime LastFiredAt { get; }

        bool UseCustomDescription { get; }

        string Description { get; }

        AlertMonitorAfterExecutionAction AfterExecutionAction { get; }

        IExpressionContainer ExpressionContainer { get; }

        /// <summary>
        /// Each action in the array keeps its own Enabled flag, and Execute receives an untyped
        /// argument, so what it accepts is up to each ICustomAction implementation.
        /// </summary>
        ICustomAction[] Actions { get; }

        /// <summary>
        /// Besides this event, listeners can subscribe to PropertyChanged, which
        /// INotifyPropertyChanged adds to the monitor.
        /// </summary>
        event EventHandler<AlertMonitorEventArgs> Updated;
        void Start();
        void Pause();
        void Restart();

        object Tag { get; }
    }
    /// <summary>
    /// Enabled is the only settable member; Clone from ICloneable returns object, so a copy must be
    /// cast back to ICustomAction before use.
    /// </summary>
    public interface ICustomAction : ICustomizable, ICloneable, IDisposable
    {
        bool Enabled { get; set; }

        CustomActionType Type { get; }

        void Execute(object arg);
    }
    /// <summary>
    /// IAlertMonitor implements this context, and ITableCustomActionContext extends it with
    /// FilterAlert; both members are get-only.
    /// </summary>
    public interface ICustomActionContext
    {
        string Name { get; }

        bool NeedConfirmTrading { get; }
    }
    public interface ITableCustomActionContext : ICustomActionContext
    {
        bool FilterAlert { get; }
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.AlertMonitors
{
    /// <summary>
    /// Holds an Account, a Parameter name, a Condition and a Value typed object, so a reader must
    /// cast Value to whatever type the parameter holds; unlike the price and symbol monitors it
    /// does not add ICurrentSymbol.
    /// </summary>
    public interface IAccountAlertMonitor : ISimpleAlertMonitor, IAlertMonitor, IBindableEntity, INotifyPropertyChanged, ICustomActionContext, IUniqueID, ICustomizable, IDisposable
    {
        TradingPlatform.BusinessLayer.Account Account { get; }

        string Parameter { get; }

        ExpressionOperandCondition Condition { get; }

        object Value { get; }
    }
    /// <summary>
    /// Same shape as the symbol monitor, except that the compared value is a fixed double Price
    /// rather than a named Parameter with an object Value; the symbol comes from ICurrentSymbol.
    /// </summary>
    public interface IPriceAlertMonitor : ISimpleAlertMonitor, IAlertMonitor, IBindableEntity, INotifyPropertyChanged, ICustomActionContext, IUniqueID, ICustomizable, IDisposable, ICurrentSymbol
    {
        ExpressionOperandCondition Condition { get; }

        double Price { get; }
    }
    /// <summary>
    /// Base of the account, price and symbol monitors in this namespace; its four members pair two
    /// flags with their payloads, the notification text and the sound path.
    /// </summary>
    public interface ISimpleAlertMonitor : IAlertMonitor, IBindableEntity, INotifyPropertyChanged, ICustomActionContext, IUniqueID, ICustomizable, IDisposable
    {
        bool IsSendNotificationEnabled { get; }

        string NotificationText { get; }

        bool IsPlaySoundEnabled { get; }

        string SoundPath { get; }
    }
    public interface ISymbolAlertMonitor : ISimpleAlertMonitor, IAlertMonitor, IBindableEntity, INotifyPropertyChanged, ICustomActionContext, IUniqueID, ICustomizable, IDisposable, ICurrentSymbol
    {
        string Parameter { get; }

        ExpressionOperandCondition Condition { get; }

        object Value { get; }
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models
{
    /// <summary>
    /// BALANCE is a compile-time constant, so its text is copied into callers in other assemblies,
    /// and changing it requires rebuilding them.
    /// </summary>
    public static class AccountField
    {
        public const string BALANCE = "Balance";
    }
    /// <summary>
    /// Only the first three members carry a Description. None and Restart take 3 and 4, and Delete
    /// is an alias of Remove, so both equal 2 and ToString on the value 2 may print either name.
    /// </summary>
    public enum AlertMonitorAfterExecutionAction
    {
        [Description("Disable")]
        Disable = 0,
        [Description("Repeat")]
        Repeat = 1,
        [Description("Remove")]
        Remove = 2,
        None,
        Restart,
        Delete = Remove,
    }
    /// <summary>
    /// Block through Undefined follow Paused and take 3 to 9. Executed is an alias of Fired, so
    /// both equal 1, and a switch cannot have case labels for both.
    /// </summary>
    public enum AlertMonitorStatus
    {
        Active = 0,
        Fired = 1,
        Paused = 2,
        Block,
        Detached,
        DisableToEnable,
        Running,
        Stopped,
        Unblock,
        Undefined,
        Executed = Fired,
    }
    /// <summary>
    /// Only the first four members carry a Description. ACCOUNT, ADVANCED and PRICE are values
    /// separate from Account, Advanced and Price (ACCOUNT is 4, Account is 3), so they never
    /// compare equal across the two spellings. Unknown ends the list at 12.
    /// </summary>
    public enum AlertMonitorType
    {
        [Description("Advanced alert")]
        Advanced = 0,
        [Description("Price alert")]
        Price = 1,
        [Description("Symbol alert")]
        Symbol = 2,
        [Description("Account alert")]
        Account = 3,
        ACCOUNT,
        ADVANCED,
        PRICE,
        Panorama,
        Permanent,
        SYMBOL,
        Simple,
        Touch,
        Unknown,
    }
    /// <summary>
    /// Every key is a constant whose text, including spaces and punctuation such as "Spread, %", is
    /// inlined into the code that uses it. Editing one means rebuilding its users.
    /// </summary>
    public static class SymbolField
    {
        public const string BID_PRICE = "Bid";

        public const string BID_SIZE = "Bid Size";

        public const string ASK_PRICE = "Ask";

        public const string ASK_SIZE = "Ask Size";

        public const string LAST_PRICE = "Last";

        public const string LAST_SIZE = "Last Size";

        public const string MARK_PRICE = "Mark Price";

        public const string MARK_SIZE = "Mark Size";

        public const string SPREAD = "Spread";

        public const string SPREAD_PERCENTAGE = "Spread, %";

        public const string CHANGE = "Change";

        public const string CHANGE_PERCENTAGE = "Change, %";

        public const string OPEN_PRICE = "Open";

        public const string HIGH_PRICE = "High";

        public const string LOW_PRICE = "Low";

        public const string PREVIOUS_CLOSE_PRICE = "Prev. Close";

        public const string PREVIOUS_SETTLEMENT_PRICE = "Prev. settlement";

        public const string VOLUME = "Volume";

        public const string QUOTE_ASSET_VOLUME = "Quote Asset Volume";

        public const string OPEN_INTEREST = "Open Interest";

        public const string FUNDING_RATE = "Funding Rate";

        public const string TRADES = "Trades";

        public const string TICKS = "Ticks";

        public const string AVERAGE_TRADED_PRICE = "Avg. Traded Price";

        public const string RANGE_VALUE = "Range Value";

        public const string TICK_RANGE = "Tick Range";

        public const string RANGE = "Range";

        public const string CHANGE_VALUE = "Change Value";

        public const string TICK_CHANGE = "Tick Change";
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions
{
    /// <summary>
    /// The first eleven members have Descriptions that hold either a symbol ("&gt;", "&gt;=") or
    /// words. GreaterThan, Higher, IsFalse and IsTrue have none and take 11 to 14, so GreaterThan
    /// (11) is not Greater (0).
    /// </summary>
    public enum ExpressionOperandCondition
    {
        [Description(">")]
        Greater = 0,
        [Description(">=")]
        GreaterOrEqual = 1,
        [Description("<")]
        Less = 2,
        [Description("<=")]
        LessOrEqual = 3,
        [Description("Equal")]
        Equal = 4,
        [Description("Not equal")]
        NotEqual = 5,
        [Description("Contains")]
        Contains = 6,
        [Description("Not contains")]
        NotContains = 7,
        [Description("Cross")]
        Cross = 8,
        [Description("Cross above")]
        CrossAbove = 9,
        [Description("Cross below")]
        CrossBelow = 10,
        GreaterThan,
        Higher,
        IsFalse,
        IsTrue,
    }
    /// <summary>
    /// Boolean, Indicator and Number follow Long and take 5, 6 and 7. Number is a value of its own
    /// and is not a grouping of Double, Integer and Long.
    /// </summary>
    public enum ExpressionOperandDataType
    {
        Double = 0,
        String = 1,
        DateTime = 2,
        Integer = 3,
        Long = 4,
        Boolean,
        Indicator,
        Number,
    }
    /// <summary>
    /// Both is 0, so a default-initialised field of this type reads as Both.
    /// </summary>
    public enum ExpressionOperandSide
    {
        Both = 0,
        Left = 1,
        Right = 2,
    }
    /// <summary>
    /// Condition through Parameter follow Unary and take 2 to 6.
    /// </summary>
    public enum ExpressionOperandType
    {
        Binary = 0,
        Unary = 1,
        Condition,
        Custom,
        Indicator,
        Operand,
        Parameter,
        // 046's screener: a value operand (one compared with a right operand), which its service sends as Parameter
        Value = Parameter,
    }
    /// <summary>
    /// Adds a settable RightOperand and Condition to the LeftOperand of IExpression;
    /// IExpressionModelFactory.CreateBinaryExpression returns this type.
    /// </summary>
    public interface IBinaryExpression : IExpression, ICustomizable
    {
        IExpressionOperand RightOperand { get; set; }

        ExpressionOperandCondition Condition { get; set; }
    }
    public interface IExpression : ICustomizable
    {
        IExpressionOperand LeftOperand { get; set; }
    }
    /// <summary>
    /// Expressions nest two levels: ExpressionLists holds IExpressionList items, and each of those
    /// holds its own Expressions. Both lists are get-only properties, so callers add and remove
    /// items on the returned IList instead of assigning a new one.
    /// </summary>
    public interface IExpressionContainer
    {
        string Name { get; set; }

        bool Enabled { get; set; }

        bool Collapsed { get; set; }

        IList<IExpressionList> ExpressionLists { get; }
    }
    public interface IExpressionList
    {
        IList<IExpression> Expressions { get; }
    }
    /// <summary>
    /// CreateExpressionList and CreateBinaryExpression build the two node kinds. GetMainSettings
    /// returns the SettingItem list for one operand, and GetAvailableOperandConditions returns the
    /// conditions on offer.
    /// </summary>
    public interface IExpressionModelFactory
    {
        IExpressionList CreateExpressionList();

        IBinaryExpression CreateBinaryExpression();

        IList<SettingItem> GetMainSettings(IExpressionOperand operand);

        IEnumerable<ExpressionOperandCondition> GetAvailableOperandConditions();
    }
    /// <summary>
    /// Every member is get-only; Clone returns object and needs a cast back to IExpressionOperand.
    /// </summary>
    public interface IExpressionOperand : ICustomizable, ICloneable
    {
        string Group { get; }

        string Name { get; }

        string Title { get; }

        string Description { get; }

        ExpressionOperandType OperandType { get; }

        ExpressionOperandDataType DataType { get; }

        ExpressionOperandSide OperandSide { get; }
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions
{
    /// <summary>
    /// Numbering starts at 1 and skips 3, 7 and 8, so default(CustomActionType), which is 0, has no
    /// name. The seven members after Webhook (25) carry no Description and take 26 to 32.
    /// </summary>
    public enum CustomActionType
    {
        [Description("Message")]
        Message = 1,
        [Description("Sound")]
        Sound = 2,
        [Description("Coloring cell")]
        ColoringCell = 4,
        [Description("Hiding")]
        HidingRow = 5,
        [Description("Place order")]
        PlaceOrder = 6,
        [Description("Coloring row")]
        ColoringRow = 9,
        [Description("Telegram message")]
        TelegramMessage = 10,
        [Description("Cancel orders")]
        CancelAllOrders = 11,
        [Description("Cancel buy orders")]
        CancelBuyOrders = 12,
        [Description("Cancel sell orders")]
        CancelSellOrders = 13,
        [Description("Cancel limits")]
        CancelLimitOrders = 14,
        [Description("Cancel stops")]
        CancelStopOrders = 15,
        [Description("Close all positions")]
        CloseAllPositions = 16,
        [Description("Flatten")]
        Flatten = 17,
        [Description("Close negative positions")]
        CloseNegativePositions = 18,
        [Description("Close positive positions")]
        ClosePositivePositions = 19,
        [Description("Close long positions")]
        CloseLongPositions = 20,
        [Description("Close short positions")]
        CloseShortPositions = 21,
        [Description("Place Buy Market order")]
        PlaceBuyMarkerOrder = 22,
        [Description("Place Sell Market order")]
        PlaceSellMarkerOrder = 23,
        [Description("Close position by symbol")]
        ClosePositionBySymbol = 24,
        [Description("Webhook")]
        Webhook = 25,
        AddAlert,
        AddHandler,
        AlertRepeat,
        DeactivateAlert,
        DisableHandler,
        ModifyHandler,
        RemoveHandler,
    }
    /// <summary>
    /// Enumerating the manager yields its IAlertMonitor items. Create returns the new monitor,
    /// while Edit and Delete take a monitor id string rather than the monitor itself.
    /// </summary>
    public interface IAlertsManager : IEnumerable<IAlertMonitor>, IEnumerable, ICustomizable, IDisposable
    {
        bool AutoOpenAlertsLog { get; set; }

        event EventHandler<AlertsManagerEventArgs> Updated;
        void Initialize();
        IAlertMonitor Create(AlertMonitorParameters parameters);
        void Edit(string alertMonitorId, AlertMonitorParameters parameters);
        void Delete(string alertMonitorId);
    }
    /// <summary>
    /// Takes a single untyped argument, like ICustomAction.Execute.
    /// </summary>
    public delegate void RunActionHandler(object obj);
}
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc.AlertMonitorSettingsConverters
{
    /// <summary>
    /// GetSettings and GetExpressionContainer convert in opposite directions between an expression
    /// container and a SettingItem list; IsRepopulateRequired is asked about a single item.
    /// </summary>
    public interface IAlertMonitorSettingsConverter
    {
        IList<SettingItem> GetSettings(IExpressionContainer expressionContainer);

        IExpressionContainer GetExpressionContainer(IList<SettingItem> settings);

        bool IsRepopulateRequired(SettingItem item);
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands
{
    /// <summary>
    /// Each operand name is a const string, so its value is fixed at compile time in every assembly
    /// that references it.
    /// </summary>
    public static class AlertMonitorOperands
    {
        public const string CUSTOM_DOUBLE = "Custom double";

        public const string CUSTOM_INTEGER = "Custom integer";

        public const string CUSTOM_STRING = "Custom string";

        public const string CUSTOM_DATETIME = "Custom datetime";

        public const string SYMBOL = "Symbol";

        public const string ACCOUNT = "Account";
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys
{
    public interface IHotkeyListener
    {
        bool ProcessHotkey(NativeKeyEventArgs args, object sender);
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom
{
    /// <summary>
    /// OpenBuyOEPlugin and OpenSellOEPlugin (11 and 12) carry no Description. The four members
    /// after SwitchWorkspace (13) take 14 to 17.
    /// </summary>
    public enum CustomHotkeysType
    {
        [Description("Place order")]
        PlaceCustomOrder = 0,
        [Description("Close all positions")]
        CloseAllPositions = 1,
        [Description("Run order placement strategy")]
        RunOrderPlacementStrategy = 2,
        [Description("Run strategy")]
        RunStrategy = 3,
        [Description("Change symbol")]
        ChangeSymbol = 4,
        [Description("Open template")]
        OpenTemplate = 5,
        [Description("Add indicator")]
        AddIndicator = 6,
        [Description("Apply symbol list")]
        ApplySymbolList = 7,
        [Description("Open panel")]
        OpenPlugin = 8,
        [Description("Apply aggregation")]
        ApplyAggregation = 9,
        [Description("Add drawing")]
        ApplyDrawingTool = 10,
        OpenBuyOEPlugin = 11,
        OpenSellOEPlugin = 12,
        [Description("Switch workspace")]
        SwitchWorkspace = 13,
        Category_WatchList,
        InstrumentLookupPanel,
        InstrumentLookupPanelWithFilter,
        OpenSelectedSymbol,
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Notification
{
    public interface INotificationDealTicketsCache
    {
        DealTicket[] DealTickers { get; }

        void Clear();

        void MarkAllAsRead();
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.OrderEntry
{
    public enum BracketsMode
    {
        Single = 0,
        Multiple = 1,
        Multi = Multiple, // the order entry's name for the same mode (its switcher's second radio)
        Group = Single, // the single bracket popup: shown while one bracket of each kind is edited
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters
{
    /// <summary>
    /// An implicit value follows the member just before it, aliases included. DATETIME follows DATE
    /// (2) and is 3. Range follows PlatformSelectorUsing24HrsTime (3) and is 4, and dateTimePickers
    /// is 5. Classic, DATE and Short all equal 2.
    /// </summary>
    public enum DatePickerPluginFormat
    {
        Date = 0,
        DateTime = 1,
        Classic,
        DATE = Classic, // the picker builds the date-only page under this name and matches it as Classic
        DATETIME,
        PlatformSelectorUsing24HrsTime = DATETIME, // the date-time page of the builder
        Range,
        dateTimePickers,
        Short = Classic, // the panels' date-only range picker
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve
{
    public enum ForwardCurveEvnorixStyledLineRendererCircleType
    {
        Circle = 0,
        Square = 1,
        Triangle = 2,
        Cross = 3,
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Controller
{
    /// <summary>
    /// The command carries the model item it targets, and ExecuteCommand receives that command
    /// together with a separate untyped value.
    /// </summary>
    public interface IMvcCommand<T>
    {
        IMvcModelItem<T> ModelItem { get; }
    }
    public interface IMvcController<T>
    {
        void ExecuteCommand(IMvcCommand<T> command, object value);
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model
{
    /// <summary>
    /// The event hands listeners an MvcModelItemBase&lt;T&gt;, whereas IMvcView.ModelItemChanged
    /// takes the IMvcModelItem&lt;T&gt; interface.
    /// </summary>
    public interface IMvcModel<T> : IDisposable
    {
        event MvcModelItemChangedHandler<T> ModelItemChanged;
    }
    public interface IMvcModelItem<T>
    {
        T ItemType { get; }
    }
    public delegate void MvcModelItemChangedHandler<T>(MvcModelItemBase<T> item);
}
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View
{
    public interface IMvcView<T>
    {
        void ModelItemChanged(IMvcModelItem<T> item);
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model
{
    public interface IShowInSpread
    {
        ICollection<double> GetTradeObjectsPrices();
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.OptionsAnalyserChart
{
    public enum ChartTypeModel
    {
        PL = 0,
        Delta = 1,
        Gamma = 2,
        Vega = 3,
        Theta = 4,
        Rho = 5,
    }
    public enum SimpleInfoWindowRendererMode
    {
        Horizontal = 0,
        Vertical = 1,
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    /// <summary>
    /// Default is 2, and BidAsk and IntraDay follow it as 3 and 4.
    /// </summary>
    public enum DeltaCalculationTypeWithDefault
    {
        AggressorFlag = 0,
        TickDirection = 1,
        Default = 2,
        BidAsk,
        IntraDay,
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils
{
    public enum HistogramPosition
    {
        [Description("Right")]
        Right = 0,
        [Description("Left")]
        Left = 1,
    }
    public enum IntersectionLineTypeState
    {
        POC = 0,
        VAH = 1,
        VAL = 2,
    }
    public enum LabelPosition
    {
        [Description("None")]
        None = 0,
        [Description("Right")]
        Right = 1,
        [Description("Left")]
        Left = 2,
    }
    public enum LabelToBarPosition
    {
        [Description("Outside")]
        Outside = 0,
        [Description("Inside")]
        Inside = 1,
    }
    /// <summary>
    /// Enabled follows OutOfView and is 3.
    /// </summary>
    public enum POCIntersectionState
    {
        Started = 0,
        Closed = 1,
        OutOfView = 2,
        Enabled,
    }
    /// <summary>
    /// The named values step by 10 from None. Abbreviate follows Custom (50) and is 51, not 60.
    /// </summary>
    public enum VolumeProfileColoringMode
    {
        [Description("None")]
        None = 0,
        [Description("By data type")]
        ByDataType = 10,
        [Description("By volume")]
        ByVolume = 20,
        [Description("By trades")]
        ByTrades = 30,
        [Description("By delta")]
        ByDelta = 40,
        [Description("Custom")]
        Custom = 50,
        Abbreviate,
    }
    /// <summary>
    /// Custom (3) and Original (4) follow CustomColor (2); Custom is a value apart from
    /// CustomColor.
    /// </summary>
    public enum VolumeProfileOutOfValueAreaColoringMode
    {
        [Description("None")]
        None = 0,
        [Description("Shadow")]
        Shadow = 1,
        [Description("Custom color")]
        CustomColor = 2,
        Custom,
        Original,
    }
    /// <summary>
    /// StyledBackground follows FullView and is 3.
    /// </summary>
    public enum VolumeProfileValueAreaView
    {
        [Description("Borders")]
        BordersOnly = 0,
        [Description("Area")]
        AreaOnly = 1,
        [Description("Full view")]
        FullView = 2,
        StyledBackground,
    }
    /// <summary>
    /// Intensity follows Solid and is 2.
    /// </summary>
    public enum VolumeProfileVisualizationFillType
    {
        [Description("Gradient")]
        Gradient = 0,
        [Description("Solid")]
        Solid = 1,
        Intensity,
    }
    public enum VolumeProfileVisualizationMode
    {
        [Description("None")]
        None = 0,
        [Description("Cluster")]
        Cluster = 1,
        [Description("Histogram")]
        Histogram = 2,
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Services
{
    public interface IPluginService : IDisposable
    {
        void Initialize(IPlugin plugin);
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking
{
    public interface ILinkable
    {
        LinkingState LinkingState { get; }

        event EventHandler<LinkingEntityEventArgs> LinkingStateChanged;
    }
    public interface ILinkingArgumentHandler
    {
        bool HandleLinkingArgument(LinkingScope scope, object argument);
    }
    /// <summary>
    /// Follows the Try pattern: the bool result says whether the out argument was produced for the
    /// given scope.
    /// </summary>
    public interface ILinkingArgumentProvider
    {
        bool TryGetLinkingArgument(LinkingScope scope, out object argument);
    }
    public interface IUpdatableLinkingArgument
    {
        void Update(object newValue);
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping
{
    /// <summary>
    /// With params, callers can pass symbols one by one or as an array, and a call with no
    /// arguments passes an empty array.
    /// </summary>
    public interface ISymbolsMappingDependency
    {
        IEnumerable<Symbol> GetUsedSymbols();

        void UpdateSymbols(params Symbol[] symbols);
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.VerticalTable
{
    /// <summary>
    /// GetValue returns both the raw value and its text. The optional flags default to true, and
    /// those defaults are compiled into each caller.
    /// </summary>
    public interface ITableItemDataProvider
    {
        (object value, string formattedText) GetValue(string key, bool RequireFormattedValue = true, bool showUnit = true);
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>
    /// Filter and Ignore follow Include and take 2 and 3.
    /// </summary>
    public enum AccountLookupViewControllerFiltrationType
    {
        Exclude = 0,
        Include = 1,
        Filter,
        Ignore,
    }
    /// <summary>
    /// Checkbox (1) and CheckBox (3) are separate values and do not compare equal. Switcher and
    /// Toggle take 4 and 5.
    /// </summary>
    public enum ButtonViewControllerBehavior
    {
        Standard = 0,
        Checkbox = 1,
        RadioButton = 2,
        CheckBox,
        Switcher,
        Toggle,
    }
    /// <summary>
    /// Single (8) is not SingleSelect (0). Multi (3) and Multiple (4) are not MultiSelect (1).
    /// </summary>
    public enum SelectionMode
    {
        SingleSelect = 0,
        MultiSelect = 1,
        AvailableSelect,
        Multi,
        Multiple,
        MultipleWithButtonSelectAll,
        Normal,
        SYMBOLS,
        Single,
    }
    /// <summary>
    /// The ten members after Include take 2 to 11, so Whitelist is 11.
    /// </summary>
    public enum SymbolLookupViewControllerFiltrationType
    {
        Exclude = 0,
        Include = 1,
        AllSymbolTypesExceptExplicitlyListed,
        Blacklist,
        ByAccounts,
        ByTypes,
        Contains,
        Exclusion,
        Narrow,
        SymbolType,
        SymbolTypes,
        Whitelist,
    }
    public delegate void ViewControllerDependencyDelegate(ViewController parentController, ViewController dependentController);
    public delegate void ViewControllerEventHandler(ViewController viewController, EventArgs e);
    /// <summary>
    /// The delegate declares a default for parentId, so an invocation that leaves it out passes
    /// null.
    /// </summary>
    public delegate SettingItemViewController ViewControllerFactory(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null);
    // ViewControllerValueChangedHandler is declared with ViewController (ViewController.cs).
}
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Condition
{
    /// <summary>
    /// This enum shares its name with the one in TableFilterControllers, but here Entry equals IF
    /// (0).
    /// </summary>
    public enum ConditionControllerType
    {
        IF = 0,
        OR = 1,
        Entry = IF, // the condition group's name for the first (IF) group
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models
{
    public delegate void ExpressionOperandSettingChangeHandler(IExpressionOperand sender, IList<SettingItem> settingItem);
    public delegate void ExpressionSettingsHandler(ExpressionTemplateViewController controller, IList<SettingItem> settings);
}
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions
{
    public interface ITableCellDataProvider
    {
        object GetCellData(ITableDataObject rowDataObject, ITableDataObject columnDataObject);
    }
}
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Models
{
    public delegate ViewController CreateViewControllerFunc(IHtmlBindable htmlBindable, string parentId);
}
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers
{
    /// <summary>
    /// Here Entry is 2, and If (3) is a value apart from IF (0). A bare ConditionControllerType
    /// binds to whichever of the two namespaces is imported, and their Entry values differ.
    /// </summary>
    public enum ConditionControllerType
    {
        IF = 0,
        OR = 1,
        Entry,
        If,
    }
}
namespace TradingPlatform.PresentationLayer.Renderers
{
    /// <summary>
    /// MainThread follows LowPriority and is 3.
    /// </summary>
    public enum BufferedGraphicRequiredThreadType
    {
        ChartsThread = 0,
        SeparateThreadIfAvailable = 1,
        LowPriority = 2,
        MainThread,
    }
    public interface IDrawable
    {
        bool SuspendDrawing { get; set; }

        void RedrawBuffer();
    }
    public interface IRenderer : TradingPlatform.PresentationLayer.Plugins.IThemeChanged
    {
        event Action Resize;
    }
    /// <summary>
    /// All is 15, the OR of the four corner bits, so a bitwise AND of All with any single corner is
    /// non-zero, while None (0) shares no bit with any corner.
    /// </summary>
    [Flags]
    public enum RectangleEdgeFilter
    {
        None = 0,
        TopLeft = 1,
        TopRight = 2,
        BottomLeft = 4,
        BottomRight = 8,
        All = 15,
    }
    /// <summary>
    /// Themed is 0, so an unset value of this type reads as Themed.
    /// </summary>
    public enum TextShadowDirection
    {
        Themed = 0,
        Down = 1,
        Up = 2,
    }
}
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Numbering starts at 1, so the default value 0 has no name here; AlertVerticalLineCrossType
    /// and AlertPostExecutionType both name 0 None.
    /// </summary>
    public enum AlertHorizontalLineCrossType
    {
        Cross = 1,
        CrossAbove = 2,
        CrossBelow = 3,
    }
    public enum AlertHorizontalLineLabelPositionSide
    {
        Left = 0,
        Right = 1,
    }
    /// <summary>
    /// Disable is 1 here but 0 in AlertMonitorAfterExecutionAction, so casting Disable across gives
    /// Repeat there. Remove is 2 in both enums.
    /// </summary>
    public enum AlertPostExecutionType
    {
        None = 0,
        Disable = 1,
        Remove = 2,
    }
    public enum AlertVerticalLineCrossType
    {
        None = 0,
        TriggeredValue = 1,
        OnBarClose = 2,
    }
    public enum ArcBilletlocation
    {
        [Description("Fixed top")]
        fixedTop = 0,
        [Description("Fixed bottom")]
        fixedBot = 1,
        [Description("Floating top")]
        floatingTop = 2,
        [Description("Floating bottom")]
        floationgBot = 3,
    }
    /// <summary>
    /// AllAxis is 7, the OR of AxisX (1), AxisY (2) and AxisOverlayY (4). The members after it take
    /// the implicit values 8 through 13.
    /// </summary>
    [Flags]
    public enum AxisTypes
    {
        AxisX = 1,
        AxisY = 2,
        AxisOverlayY = 4,
        AllAxis = 7,
        Left,
        None,
        OverlayY,
        Top,
        X,
        Y,
    }
    public enum ButtonGroupLocation
    {
        None = 0,
        First = 1,
        Last = 2,
        Middle = 3,
    }
    public enum CancelReason
    {
        Unknown = 0,
        MouseRightButtonClick = 1,
        EscapePressed = 2,
    }
    public enum ChartBaseScaleRendererOrientation
    {
        Horizontal = 0,
        Vertical = 1,
    }
    /// <summary>
    /// Log carries the "Logarithmic" Description, but Logarithmic is a separate member. Default,
    /// Logarithmic, Regular and SeperateAttributesDataTypeLog take 3 to 6.
    /// </summary>
    public enum ChartCashItemSeriesDataType
    {
        [Description("Absolute")]
        Absolute = 0,
        [Description("Relative")]
        Relative = 1,
        [Description("Logarithmic")]
        Log = 2,
        Default,
        Logarithmic,
        Regular,
        SeperateAttributesDataTypeLog,
    }
    public enum ChartCashItemSeriesDataTypeBasisType
    {
        BeginOfScreen = 0,
        BeginOfData = 1,
        BeginOfDay = 2,
    }
    public enum ChartCashItemSeriesGetIndexType
    {
        Exactly = 0,
        ExactlyOrNearestNonEmpty = 1,
    }
    /// <summary>
    /// The five members after AllChartsScroll (4) take 5 to 9.
    /// </summary>
    public enum ChartCrossHairRendererSynhronizationType
    {
        CurrentChart = 0,
        AllChartWithSameSymbol = 1,
        AllCharts = 2,
        AllChartWithSameSymbolScroll = 3,
        AllChartsScroll = 4,
        AllOpenedCharts,
        ChartWindows,
        None,
        SameSymbolCharts,
        СhartDescendants, // (with a Cyrillic С, as the cross-hair renderer spells it) the chart's descendant charts
    }
    [System.Reflection.Obfuscation(ApplyToMembers=true, Exclude=true)]
    public enum ChartDrawingType
    {
        /// <summary>
        /// No member has the value 7, so None, the last member, follows HL (17) as 18. Forest is
        /// shown as "Histogram".
        /// </summary>
        [Description("Line")]
        Line = 0,
        [Description("Bar")]
        Bar = 1,
        [Description("Candle")]
        Candle = 2,
        [Description("Dotes")]
        Dot = 3,
        [Description("Dotted line")]
        DotLine = 4,
        [Description("Histogram")]
        Forest = 5,
        [Description("Area")]
        Area = 6,
        [Description("Mitano")]
        Mitano = 8,
        [Description("P&F")]
        PointsAndFigures = 9,
        [Description("Kagi line")]
        Kagi = 10,
        [Description("Lines break")]
        LinesBreak = 11,
        [Description("Renko")]
        Renko = 12,
        [Description("Cluster")]
        Cluster = 13,
        [Description("Profile")]
        Profile = 14,
        [Description("Bar High Low Close")]
        HLC = 15,
        [Description("Bar High Low")]
        BarHL = 16,
        [Description("High Low")]
        HL = 17,
        None,
    }
    /// <summary>
    /// Availale, Unavailable and Waiting follow NotAvailable and take 3 to 5.
    /// </summary>
    public enum ChartEventTradingRendererStrikesAvailabilityState
    {
        Loading = 0,
        Available = 1,
        NotAvailable = 2,
        Availale,
        Unavailable,
        Waiting,
    }
    public enum ChartHistoryRangeMode
    {
        Last = 0,
        Custom = 1,
        LastFromLeftBorder = 2,
    }
    /// <summary>
    /// Members are declared out of value order, and Default is 99. Enum.GetValues returns them
    /// sorted by value: ByBid, ByAsk, ByBidAskAverage, ByTrades, ByBidAsk, ByMark, Default.
    /// ByTrades is shown as "Last".
    /// </summary>
    public enum ChartHistoryType
    {
        [Description("Default")]
        Default = 99,
        [Description("Bid")]
        ByBid = 0,
        [Description("Last")]
        ByTrades = 3,
        [Description("Ask")]
        ByAsk = 1,
        [Description("Bid/Ask average")]
        ByBidAskAverage = 2,
        [Description("Bid/Ask")]
        ByBidAsk = 4,
        [Description("Mark")]
        ByMark = 5,
    }
    /// <summary>
    /// Percents follows Bars and is 2, a value apart from Percentage (0).
    /// </summary>
    public enum ChartMarginMeasurement
    {
        Percentage = 0,
        Bars = 1,
        Percents,
    }
    public enum ChartMouseScrollActionType
    {
        [Description("Percent")]
        Percent = 0,
        [Description("Bar")]
        Bar = 1,
    }
    public enum ChartMouseState
    {
        None = 0,
        Moving = 1,
    }
}
