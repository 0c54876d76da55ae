/*
 * Maps ladder hotkey presses onto calls of a panel-side handler and builds the default hotkey
 * definitions for the ladder. Each static factory returns a LadderHotKey whose HotkeyInformation
 * carries a fixed Id, a default key and modifiers, a localized label and a group name. When a
 * hotkey fires, Action receives a sender, switches on the Id and calls the matching handler
 * method. Quantity-button hotkeys are recognized separately, by their Id prefix and the index
 * stored in Tag.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;

namespace LadderViewPanelPlugins.HotKeys
{
    internal class LadderHotKey : ScalperHotKeyBase
    {
        /// <summary>
        /// Group name used by every factory here except ToggleReduceOnly, which is filed under
        /// TRADING.
        /// </summary>
        private const string GENERAL = "General";

        /// <summary>
        /// Hotkey Ids. Action switches on these exact strings, so a factory's id and its case label
        /// must use the same constant. OE_QTY_BUTTON is only a prefix, because the real Ids append
        /// the button index.
        /// </summary>
        private const string CENTER_DOM = "CENTER_DOM";
        private const string RESET_BID_ASK_TRADE_SIZE = "RESET_BID_ASK_TRADE_SIZE";
        private const string OE_QTY_BUTTON = "OE_QTY_BUTTON";
        private const string SHOW_HIDE_OE = "OE_SHOWHIDE";
        private const string TOGGLE_REDUCE_ONLY = "TOGGLE_REDUCE_ONLY";
        private const string FIT_ALL_COLUMNS_WIDTH_TO_CONTENT = "FIT_ALL_COLUMNS_WIDTH_TO_CONTENT";
        private const string TOGGLE_TABLE_ONLY_VIEW = "TOGGLE_TABLE_ONLY_VIEW";
        private const string RESET_VOLUME_ANALYSIS = "RESET_VOLUME_ANALYSIS";
        private const string RESTORE_VOLUME_ANALYSIS = "RESTORE_VOLUME_ANALYSIS";
        private const string RESET_LIQUIDITY_CHANGES = "RESET_LIQUIDITY_CHANGES";
        private const string RESET_NUMBER_OF_CHANGES = "RESET_NUMBER_OF_CHANGES";

        /// <summary>
        /// Extra per-hotkey data. Only OEQtyButtonByIndex sets it, to the zero-based button index
        /// that Action reads back as an int.
        /// </summary>
        public object Tag { get; set; }

        public LadderHotKey(HotkeyInformation hotKeyInfo) : base(hotKeyInfo)
        {}

        public override void Action(object sender)
        {
            // A sender that does not implement ILadderHotKeyHandler is ignored, so the hotkey does
            // nothing there.
            if (!(sender is ILadderHotKeyHandler ladderHotKeyHandler))
                return;

            switch (Information.Id)
            {
                case CENTER_DOM:
                    ladderHotKeyHandler.CenterDOM();
                    break;

                case SET_ORDER_SIZE:
                    ladderHotKeyHandler.SetOrderSize();
                    break;

                case CANCEL_STOP_ORDERS:
                    ladderHotKeyHandler.CancelStopOrder();
                    break;

                case RESET_BID_ASK_TRADE_SIZE:
                    ladderHotKeyHandler.ResetRecentBidAskCumulativeTradeSize();
                    break;

                case SHOW_HIDE_OE:
                    ladderHotKeyHandler.ShowHideOE();
                    break;

                case TOGGLE_REDUCE_ONLY:
                    // This is the only hotkey that is logged, tagged with the handler's plugin
                    // short name. The handler then receives the full HotkeyInformation, not just a
                    // call.
                    Core.Instance.Loggers.Log($"{ladderHotKeyHandler.PluginShortName} processing hotkey: {Information.Id}");
                    ladderHotKeyHandler.ToggleReduceOnlyMode(Information);
                    break;

                case FIT_ALL_COLUMNS_WIDTH_TO_CONTENT:
                    ladderHotKeyHandler.FitAllColumnsWidth();
                    break;

                case TOGGLE_TABLE_ONLY_VIEW:
                    ladderHotKeyHandler.ToggleShowTableOnly();
                    break;

                case RESET_VOLUME_ANALYSIS:
                    ladderHotKeyHandler.ResetVolumeAnalysis();
                    break;

                case RESTORE_VOLUME_ANALYSIS:
                    ladderHotKeyHandler.RestoreVolumeAnalysis();
                    break;

                case RESET_LIQUIDITY_CHANGES:
                    ladderHotKeyHandler.ResetLiquidityChanges();
                    break;

                case RESET_NUMBER_OF_CHANGES:
                    ladderHotKeyHandler.ResetLiquidityNumberOfChanges();
                    break;
            }

            // Runs after the switch for every hotkey. Quantity-button Ids such as "OE_QTY_BUTTON2"
            // match no case above and are handled only here.
            if (Information.Id.Contains(OE_QTY_BUTTON))
            {
                // The index comes from Tag and not from the Id text, so "OE_QTY_BUTTON1" and
                // "OE_QTY_BUTTON12" cannot be confused. A hotkey whose Id contains the prefix but
                // has no int Tag does nothing.
                if (Tag is int qtyButtonIndex)
                    ladderHotKeyHandler.SetPredefinedQnt(qtyButtonIndex);
            }
        }

        /// <summary>
        /// Default binding is Space with no modifier.
        /// </summary>
        public static Hotkey CenterDOM() => new LadderHotKey(new HotkeyInformation(
            key: NativeKey.Space,
            modifiers: NativeModifierKeys.None,
            loc.key("Center DOM"),
            id: CENTER_DOM)
        { GroupName = GENERAL });

        /// <summary>
        /// Built with NativeKey.None and no modifier, so it starts with no default key. The same
        /// holds for the factories below that use None.
        /// </summary>
        public static Hotkey ShowHideOE() => new LadderHotKey(new HotkeyInformation(
            key: NativeKey.None,
            modifiers: NativeModifierKeys.None,
            loc.key("Show/Hide OE"),
            id: SHOW_HIDE_OE)
        { GroupName = GENERAL });

        /// <summary>
        /// Default binding is Shift+Q.
        /// </summary>
        public static Hotkey SetOrderSize() => new LadderHotKey(new HotkeyInformation(NativeKey.Q,
            NativeModifierKeys.Shift,
            loc.key("Set Order size"),
            id: SET_ORDER_SIZE)
        { GroupName = GENERAL });

        /// <summary>
        /// For qtyButtonIndex 0 the Id is "OE_QTY_BUTTON0", the label ends in "#1" (shown
        /// one-based) and Tag is 0. Every quantity button uses Shift with the key the caller
        /// passes.
        /// </summary>
        public static Hotkey OEQtyButtonByIndex(NativeKey nativeKey, int qtyButtonIndex) =>
            new LadderHotKey(new HotkeyInformation(nativeKey,
                NativeModifierKeys.Shift, $"{loc.key("OE qty button ")}#{qtyButtonIndex + 1}",
                id: OE_QTY_BUTTON + qtyButtonIndex)
            { GroupName = GENERAL }) { Tag = qtyButtonIndex };

        public static Hotkey ResetRecentBidAskCumulativeTradeSize() =>
            new LadderHotKey(new HotkeyInformation(
                key: NativeKey.None,
                modifiers: NativeModifierKeys.None,
                loc.key("Reset Bid/Ask Trade Size"),
                id: RESET_BID_ASK_TRADE_SIZE)
            { GroupName = GENERAL });

        public static Hotkey ResetLiquidityChanges() =>
            new LadderHotKey(new HotkeyInformation(
                key: NativeKey.None,
                modifiers: NativeModifierKeys.None,
                loc.key("Reset Liquidity changes"),
                id: RESET_LIQUIDITY_CHANGES)
            { GroupName = GENERAL });

        public static Hotkey ResetLiquidityNumberOfChanges() =>
            new LadderHotKey(new HotkeyInformation(
                key: NativeKey.None,
                modifiers: NativeModifierKeys.None,
                loc.key("Reset Number of changes"),
                id: RESET_NUMBER_OF_CHANGES)
            { GroupName = GENERAL });


        /// <summary>
        /// Default binding is R with no modifier, and it is grouped under TRADING rather than
        /// GENERAL.
        /// </summary>
        public static Hotkey ToggleReduceOnly() => new LadderHotKey(new HotkeyInformation(
            key: NativeKey.R,
            modifiers: NativeModifierKeys.None,
            loc.key("Toggle Reduce-Only"),
            id: TOGGLE_REDUCE_ONLY)
        { GroupName = TRADING });

        public static Hotkey FitAllColumnsWidth() => new LadderHotKey(new HotkeyInformation(
            key: NativeKey.None,
            modifiers: NativeModifierKeys.None,
            loc.key("Fit all columns width to content"),
            id: FIT_ALL_COLUMNS_WIDTH_TO_CONTENT)
        { GroupName = GENERAL });

        public static Hotkey ToggleTableOnlyView() => new LadderHotKey(new HotkeyInformation(
            key: NativeKey.None,
            modifiers: NativeModifierKeys.None,
            loc.key("Toggle 'Table only' view"),
            id: TOGGLE_TABLE_ONLY_VIEW)
        { GroupName = GENERAL });

        public static Hotkey ResetVolumeAnalysis() => new LadderHotKey(new HotkeyInformation(
            key: NativeKey.None,
            modifiers: NativeModifierKeys.None,
            loc.key("Reset profile columns"),
            id: RESET_VOLUME_ANALYSIS)
        { GroupName = GENERAL });

        public static Hotkey RestoreVolumeAnalysis() => new LadderHotKey(new HotkeyInformation(
            key: NativeKey.None,
            modifiers: NativeModifierKeys.None,
            loc.key("Restore profile columns"),
            id: RESTORE_VOLUME_ANALYSIS)
        { GroupName = GENERAL });
    }
}
