/*
 * Ties named trading commands to keyboard shortcuts and sends each triggered hotkey to the object
 * that handles it. The static factory methods each build a fresh instance whose HotkeyInformation
 * carries a default key, a modifier, a localized caption, a string Id and the shared Trading
 * group. When Action is invoked, it checks that the sender implements IScalperHotKeyBaseHandler,
 * logs the Id, and switches on it to call the matching handler method. The constants join the two
 * halves: the Id a factory stamps in is the same string Action matches on.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;

/// <summary>
/// Every hotkey in this group is an instance of this one class, and their behaviour differs only by
/// the Id in Information. Adding a command takes a constant, a factory and a switch case that all
/// use the same string.
/// </summary>
class ScalperHotKeyBase : Hotkey
{
    /// <summary>
    /// Group name assigned to every hotkey built below, so all of them share one group.
    /// </summary>
    protected const string TRADING = "Trading";

    /// <summary>
    /// Command Ids. The switch in Action compares them as exact, case-sensitive strings, so
    /// changing a value changes which command that Id triggers.
    /// </summary>
    protected const string SET_ORDER_SIZE = "SET_ORDER_SIZE";
    protected const string SELL_MARKET = "SELL_MARKET";
    protected const string SELL_BID = "SELL_BID";
    protected const string SELL_ASK = "SELL_ASK";

    protected const string BUY_MARKET = "BUY_MARKET";
    protected const string BUY_BID = "BUY_BID";
    protected const string BUY_ASK = "BUY_ASK";

    protected const string CANCEL_ALL_ORDERS = "CANCEL_ALL_ORDERS";

    protected const string CANCEL_BUY_ORDERS = "CANCEL_BUY_ORDERS";
    protected const string CANCEL_NEAR_BUY_ORDER = "CANCEL_NEAR_BUY_ORDER";
    protected const string CANCEL_NEAR_BUY_LIMIT_ORDER = "CANCEL_NEAR_BUY_LIMIT_ORDER";
    protected const string CANCEL_NEAR_BUY_STOP_ORDER = "CANCEL_NEAR_BUY_STOP_ORDER";
    protected const string CANCEL_FAR_BUY_ORDER = "CANCEL_FAR_BUY_ORDER";
    protected const string CANCEL_FAR_BUY_LIMIT_ORDER = "CANCEL_FAR_BUY_LIMIT_ORDER";
    protected const string CANCEL_FAR_BUY_STOP_ORDER = "CANCEL_FAR_BUY_STOP_ORDER";

    protected const string CANCEL_SELL_ORDERS = "CANCEL_SELL_ORDERS";
    protected const string CANCEL_NEAR_SELL_ORDER = "CANCEL_NEAR_SELL_ORDER";
    protected const string CANCEL_NEAR_SELL_LIMIT_ORDER = "CANCEL_NEAR_SELL_LIMIT_ORDER";
    protected const string CANCEL_NEAR_SELL_STOP_ORDER = "CANCEL_NEAR_SELL_STOP_ORDER";
    protected const string CANCEL_FAR_SELL_ORDER = "CANCEL_FAR_SELL_ORDER";
    protected const string CANCEL_FAR_SELL_LIMIT_ORDER = "CANCEL_FAR_SELL_LIMIT_ORDER";
    protected const string CANCEL_FAR_SELL_STOP_ORDER = "CANCEL_FAR_SELL_STOP_ORDER";

    protected const string CLOSE_ALL_POSITIONS = "CLOSE_ALL_POSITIONS";
    protected const string FLATTEN = "FLATTEN";
    protected const string REVERSE_POSITION = "REVERSE_POSITION";
    protected const string BREAKEVEN = "BREAKEVEN";
    /// <summary>
    /// Unlike its neighbours, this value contains a space and a slash. Action still matches it
    /// exactly, because the same constant is used on both sides.
    /// </summary>
    protected const string ADJUST_SL_TP = "ADJUST SL/TP";

    protected const string REVERSE_AND_CANCEL = "REVERSE_AND_CANCEL";
    protected const string CANCEL_LIMIT_ORDERS = "CANCEL_LIMIT_ORDERS";
    protected const string CANCEL_STOP_ORDERS = "CANCEL_STOP_ORDERS";

    protected const string ORDER_SIZE_TO_MATCH_POSITION_SIZE = "ORDER_SIZE_TO_MATCH_POSITION_SIZE";

    protected const string TOGGLE_KEYBOARD_TRADING = "TOGGLE_KEYBOARD_TRADING";
    protected const string TOGGLE_TRADING_TOOLBAR = "TOGGLE_TRADING_TOOLBAR";

    /// <summary>
    /// Only passes the supplied information to the base constructor. The key, modifiers, caption
    /// and Id all come from the factory that calls it.
    /// </summary>
    public ScalperHotKeyBase(HotkeyInformation hotkeyInfo) : base(hotkeyInfo)
    {
    }

    /// <summary>
    /// Chooses the handler from Information.Id alone; the key and modifier values play no part in
    /// dispatch.
    /// </summary>
    public override void Action(object sender)
    {
        // A sender that does not implement IScalperHotKeyBaseHandler, null included, makes the
        // method return before anything is logged.
        if (sender is not IScalperHotKeyBaseHandler scalperHotKeyBase) return;
        // Logged at System level for every accepted sender, even when the Id then matches no case
        // below.
        Core.Instance.Loggers.Log(scalperHotKeyBase.PluginShortName + " processing hotkey: " + Information.Id, LoggingLevel.System);
        // There is no default branch, so an Id without a case is logged and then does nothing. For
        // example, CANCEL_NEAR_SELL_ORDER reaches CancelNearSellOrder, while a string absent from
        // these cases returns without calling anything.
        switch (Information.Id)
        {
            case SELL_MARKET:
                scalperHotKeyBase.SellMarket();
                break;
            case SELL_BID:
                scalperHotKeyBase.SellBid();
                break;
            case SELL_ASK:
                scalperHotKeyBase.SellAsk();
                break;
            case BUY_MARKET:
                scalperHotKeyBase.BuyMarket();
                break;
            case BUY_BID:
                scalperHotKeyBase.BuyBid();
                break;
            case BUY_ASK:
                scalperHotKeyBase.BuyAsk();
                break;
            case CANCEL_ALL_ORDERS:
                scalperHotKeyBase.CancelAllOrders();
                break;
            case CANCEL_BUY_ORDERS:
                scalperHotKeyBase.CancelBuyOrders();
                break;
            case CANCEL_NEAR_BUY_ORDER:
                scalperHotKeyBase.CancelNearBuyOrder();
                break;
            case CANCEL_NEAR_BUY_LIMIT_ORDER:
                scalperHotKeyBase.CancelNearBuyLimitOrder();
                break;
            case CANCEL_NEAR_BUY_STOP_ORDER:
                scalperHotKeyBase.CancelNearBuyStopOrder();
                break;
            case CANCEL_FAR_BUY_ORDER:
                scalperHotKeyBase.CancelFarBuyOrder();
                break;
            case CANCEL_FAR_BUY_LIMIT_ORDER:
                scalperHotKeyBase.CancelFarBuyLimitOrder();
                break;
            case CANCEL_FAR_BUY_STOP_ORDER:
                scalperHotKeyBase.CancelFarBuyStopOrder();
                break;
            case CANCEL_SELL_ORDERS:
                scalperHotKeyBase.CancelSellOrders();
                break;
            case CANCEL_NEAR_SELL_ORDER:
                scalperHotKeyBase.CancelNearSellOrder();
                break;
            case CANCEL_NEAR_SELL_LIMIT_ORDER:
                scalperHotKeyBase.CancelNearSellLimitOrder();
                break;
            case CANCEL_NEAR_SELL_STOP_ORDER:
                scalperHotKeyBase.CancelNearSellStopOrder();
                break;
            case CANCEL_FAR_SELL_ORDER:
                scalperHotKeyBase.CancelFarSellOrder();
                break;
            case CANCEL_FAR_SELL_LIMIT_ORDER:
                scalperHotKeyBase.CancelFarSellLimitOrder();
                break;
            case CANCEL_FAR_SELL_STOP_ORDER:
                scalperHotKeyBase.CancelFarSellStopOrder();
                break;
            case CLOSE_ALL_POSITIONS:
                scalperHotKeyBase.CloseAllPositions();
                break;
            case FLATTEN:
                scalperHotKeyBase.Flatten();
                break;
            case REVERSE_POSITION:
                scalperHotKeyBase.ReversePosition();
                break;
            case REVERSE_AND_CANCEL:
                scalperHotKeyBase.ReverseAndCancel();
                break;
            case BREAKEVEN:
                scalperHotKeyBase.BreakEven();
                break;
            case ADJUST_SL_TP:
                scalperHotKeyBase.AdjustSlTp();
                break;
            case CANCEL_LIMIT_ORDERS:
                scalperHotKeyBase.CancelLimitOrders();
                break;
            // The plural Id CANCEL_STOP_ORDERS goes to the handler's singular CancelStopOrder
            // member.
            case CANCEL_STOP_ORDERS:
                scalperHotKeyBase.CancelStopOrder();
                break;
            case TOGGLE_KEYBOARD_TRADING:
                scalperHotKeyBase.ToggleKeyboardTrading();
                break;
            case TOGGLE_TRADING_TOOLBAR:
                scalperHotKeyBase.ToggleTradingToolbar();
                break;
            // The Id name and the handler name differ here: ORDER_SIZE_TO_MATCH_POSITION_SIZE
            // calls MatchQuantityToPositionSize.
            case ORDER_SIZE_TO_MATCH_POSITION_SIZE:
                scalperHotKeyBase.MatchQuantityToPositionSize();
                break;
        }
    }

    /// <summary>
    /// Each factory returns a new instance on every call. This one binds plain S with no modifier.
    /// </summary>
    public static Hotkey SellMarket()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.S, NativeModifierKeys.None, loc.key("Sell Market"), SELL_MARKET) { GroupName = TRADING });
    }

    /// <summary>
    /// The three sell commands share the S key and differ only by modifier: none for market, Shift
    /// for bid and Alt for ask.
    /// </summary>
    public static Hotkey SellBid()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.S, NativeModifierKeys.Shift, loc.key("Sell Bid"), SELL_BID) { GroupName = TRADING });
    }

    /// <summary>
    /// Alt+S, which completes the S trio. Reusing Alt or Shift with S elsewhere would make two
    /// commands share one combination.
    /// </summary>
    public static Hotkey SellAsk()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.S, NativeModifierKeys.Alt, loc.key("Sell Ask"), SELL_ASK) { GroupName = TRADING });
    }

    /// <summary>
    /// The buy commands mirror the sell commands on B: plain B for market, Shift+B for bid and
    /// Alt+B for ask.
    /// </summary>
    public static Hotkey BuyMarket()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.B, NativeModifierKeys.None, loc.key("Buy Market"), BUY_MARKET) { GroupName = TRADING });
    }

    public static Hotkey BuyBid()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.B, NativeModifierKeys.Shift, loc.key("Buy Bid"), BUY_BID) { GroupName = TRADING });
    }

    public static Hotkey BuyAsk()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.B, NativeModifierKeys.Alt, loc.key("Buy Ask"), BUY_ASK) { GroupName = TRADING });
    }

    /// <summary>
    /// Shift+X. CloseAllPositions uses plain X and Flatten uses Ctrl+Shift+X, so the three X
    /// bindings differ only by their modifiers.
    /// </summary>
    public static Hotkey CancelAllOrders()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.X, NativeModifierKeys.Shift, loc.key("Cancell all orders"), CANCEL_ALL_ORDERS) { GroupName = TRADING });
    }

    /// <summary>
    /// NativeKey.None with no modifiers means this command has no default key. It is still built
    /// with the same group and Id, so Action dispatches it like any other hotkey.
    /// </summary>
    public static Hotkey CancelBuyOrders()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell buy orders"), CANCEL_BUY_ORDERS) { GroupName = TRADING });
    }

    /// <summary>
    /// The near and far, limit and stop cancel variants all follow this unbound pattern. Each
    /// passes its own Id, and Action maps each Id to one handler method.
    /// </summary>
    public static Hotkey CancelNearBuyOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell near buy orders"), CANCEL_NEAR_BUY_ORDER) { GroupName = TRADING });
    }

    public static Hotkey CancelNearBuyLimitOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell near buy limit orders"), CANCEL_NEAR_BUY_LIMIT_ORDER) { GroupName = TRADING });
    }

    public static Hotkey CancelNearBuyStopOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell near buy stop orders"), CANCEL_NEAR_BUY_STOP_ORDER) { GroupName = TRADING });
    }

    public static Hotkey CancelFarBuyOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell far buy order"), CANCEL_FAR_BUY_ORDER) { GroupName = TRADING });
    }

    public static Hotkey CancelFarBuyLimitOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell far buy limit order"), CANCEL_FAR_BUY_LIMIT_ORDER) { GroupName = TRADING });
    }

    public static Hotkey CancelFarBuyStopOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell far buy stop order"), CANCEL_FAR_BUY_STOP_ORDER) { GroupName = TRADING });
    }

    /// <summary>
    /// The sell-side cancel factories repeat the buy-side set with SELL Ids, and they also have no
    /// default keys.
    /// </summary>
    public static Hotkey CancelSellOrders()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell sell orders"), CANCEL_SELL_ORDERS) { GroupName = TRADING });
    }

    public static Hotkey CancelNearSellOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell near sell orders"), CANCEL_NEAR_SELL_ORDER) { GroupName = TRADING });
    }

    public static Hotkey CancelNearSellLimitOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell near sell limit orders"), CANCEL_NEAR_SELL_LIMIT_ORDER) { GroupName = TRADING });
    }

    public static Hotkey CancelNearSellStopOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell near sell stop orders"), CANCEL_NEAR_SELL_STOP_ORDER) { GroupName = TRADING });
    }

    public static Hotkey CancelFarSellOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell far  sell order"), CANCEL_FAR_SELL_ORDER) { GroupName = TRADING });
    }

    public static Hotkey CancelFarSellLimitOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell far sell limit order"), CANCEL_FAR_SELL_LIMIT_ORDER) { GroupName = TRADING });
    }

    public static Hotkey CancelFarSellStopOrder()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancell far sell stop order"), CANCEL_FAR_SELL_STOP_ORDER) { GroupName = TRADING });
    }

    /// <summary>
    /// Plain X. Its Id goes to the handler's CloseAllPositions, which is a different method from
    /// Flatten even though both sit on X.
    /// </summary>
    public static Hotkey CloseAllPositions()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.X, NativeModifierKeys.None, loc.key("Close all positions"), CLOSE_ALL_POSITIONS) { GroupName = TRADING });
    }
    /// <summary>
    /// Control and Shift are combined with a bitwise OR, so both are part of this binding together
    /// with X.
    /// </summary>
    public static Hotkey Flatten()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.X, NativeModifierKeys.Control | NativeModifierKeys.Shift, loc.key("Flatten"), FLATTEN) { GroupName = TRADING });
    }

    /// <summary>
    /// Shift+R, the only default binding that uses the R key.
    /// </summary>
    public static Hotkey ReversePosition()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.R, NativeModifierKeys.Shift, loc.key("Reverse position"), REVERSE_POSITION) { GroupName = TRADING });
    }

    /// <summary>
    /// This and the remaining factories below have no default key, like the cancel variants.
    /// </summary>
    public static Hotkey BreakEven()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Break even"), BREAKEVEN) { GroupName = TRADING });
    }

    public static Hotkey AdjustSlTp()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Adjust SL/TP"), ADJUST_SL_TP) { GroupName = TRADING });
    }

    public static Hotkey ReverseAndCancel()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Reverse and cancel"), REVERSE_AND_CANCEL) { GroupName = TRADING });
    }

    public static Hotkey CancelLimitOrders()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancel Limit orders"), CANCEL_LIMIT_ORDERS) { GroupName = TRADING });
    }

    /// <summary>
    /// The factory name is plural, and its Id reaches the handler's CancelStopOrder through the
    /// CANCEL_STOP_ORDERS case.
    /// </summary>
    public static Hotkey CancelStopOrders()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancel Stop orders"), CANCEL_STOP_ORDERS) { GroupName = TRADING });
    }

    public static Hotkey MatchQuantityToPositionSize()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Set Quantity to match position size"), ORDER_SIZE_TO_MATCH_POSITION_SIZE) { GroupName = TRADING });
    }

    /// <summary>
    /// Has no default key. Action routes its Id to the handler's ToggleKeyboardTrading.
    /// </summary>
    public static Hotkey ToggleKeyboardTrading()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Toggle keyboard trading"), TOGGLE_KEYBOARD_TRADING) { GroupName = TRADING });
    }

    /// <summary>
    /// Has no default key. Action routes its Id to the handler's ToggleTradingToolbar.
    /// </summary>
    public static Hotkey ToggleTradingToolbar()
    {
        return new ScalperHotKeyBase(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Toggle trading toolbar"), TOGGLE_TRADING_TOOLBAR) { GroupName = TRADING });
    }
}
