/*
 * Defines the chart panel's trading hotkeys as nested Hotkey subclasses. Each one pairs a default
 * key binding and a localized name in the Trading group with one order-entry command word. When
 * the platform invokes a hotkey's Action, the hotkey checks that the sender is a ChartPanel with
 * keyboard trading enabled. It then logs the press at trading level under the panel title and
 * writes its command word into the ExecuteAction shared property of the panel's oePlugin. No
 * hotkey touches orders itself, and when oePlugin is null a press is only logged. Only three
 * hotkeys start with a key: C, Ctrl+Shift+C and Shift+Subtract; the rest start unbound.
 */
namespace ChartPanel
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
    using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
    using TradingPlatform.PresentationLayer.Renderers.LadderView;

    /// <summary>
    /// ChartPanel plug-in
    /// </summary>
    public partial class ChartPanel : Plugin, IIndicatorSupportedPlugin, IAggregationSupportedPlugin, IDrawingToolSupportedPlugin, ISymbolsMappingDependency, ILinkable, ILinkingArgumentProvider, ILinkingArgumentHandler, ISupportGlobalRefreshAndReloadHistory, IGetOrderParameters
    {

        /// <summary>
        /// Sends the command word cancelbuy. Every cancel hotkey below repeats this class's shape
        /// and differs only in the word it sends, which encodes side, near or far, and limit or
        /// stop.
        /// </summary>
        internal class CancelBuyOrdersHotkey : Hotkey
        {
            /// <summary>
            /// NativeKey.None with NativeModifierKeys.None leaves the hotkey unbound until a key is
            /// assigned. loc._ supplies the translated name shown to the user, and GroupName files
            /// the entry under Trading with the other hotkeys here.
            /// </summary>
            public CancelBuyOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel Buy orders"), "Cancel buy orders") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                // The sender is typed as object, so the pattern match both filters and casts. A
                // press from any other sender, or while EnabledKeyBoardTrading is false, ends here
                // with no log entry and no command.
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    // Logging comes before the command, so the trading log records every accepted
                    // press even when no order-entry plug-in is attached.
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    // The null-conditional call turns a missing oePlugin into a silent no-op
                    // instead of a NullReferenceException. The literal is the whole contract with
                    // the order-entry plug-in, so changing its spelling changes or drops the
                    // action performed.
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancelbuy");
                }
            }
        }

        /// <summary>
        /// Sends cancel_near_buy. Which buy order counts as near is decided by the receiver of the
        /// ExecuteAction value, not by this class.
        /// </summary>
        internal class CancelNearBuyOrderHotkey : Hotkey
        {
            public CancelNearBuyOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel near Buy order"), "Cancel near buy order") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                // Same guard as the other hotkeys: both the ChartPanel type and the
                // keyboard-trading flag must hold before anything is logged.
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_near_buy");
                }
            }
        }

        /// <summary>
        /// Narrows the near-buy cancel to limit orders by sending cancel_near_buy_limit instead of
        /// cancel_near_buy.
        /// </summary>
        internal class CancelNearBuyLimitOrderHotkey : Hotkey
        {
            public CancelNearBuyLimitOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel near Buy Limit order"), "Cancel near buy limit order") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    // The word differs from the stop variant below only in its last segment, so
                    // the side, distance and kind parts must stay in this order.
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_near_buy_limit");
                }
            }
        }

        /// <summary>
        /// Sends cancel_near_buy_stop, the stop-order counterpart of the previous class.
        /// </summary>
        internal class CancelNearBuyStopOrderHotkey : Hotkey
        {
            public CancelNearBuyStopOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel near Buy Stop order"), "Cancel near buy stop order") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_near_buy_stop");
                }
            }
        }

        /// <summary>
        /// Sends cancel_far_buy. It pairs with the near variants by replacing near with far in the
        /// command word.
        /// </summary>
        internal class CancelFarBuyOrderHotkey : Hotkey
        {
            /// <summary>
            /// The second text argument is a separate string from the localized display name, so
            /// editing one does not change the other.
            /// </summary>
            public CancelFarBuyOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel far Buy order"), "Cancel near far order") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_far_buy");
                }
            }
        }

        /// <summary>
        /// Sends cancel_far_buy_limit, restricting the far buy cancel to limit orders.
        /// </summary>
        internal class CancelFarBuyLimitOrderHotkey : Hotkey
        {
            public CancelFarBuyLimitOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel far Buy Limit order"), "Cancel near far buy limit order") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_far_buy_limit");
                }
            }
        }

        /// <summary>
        /// Sends cancel_far_buy_stop, restricting the far buy cancel to stop orders.
        /// </summary>
        internal class CancelFarBuyStopOrderHotkey : Hotkey
        {
            public CancelFarBuyStopOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel far Buy Stop order"), "Cancel near far buy stop order") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_far_buy_stop");
                }
            }
        }

        /// <summary>
        /// Sell-side counterpart of the cancel-buy hotkey. It sends cancelsell, which has no
        /// underscore, unlike the near and far words.
        /// </summary>
        internal class CancelSellOrdersHotkey : Hotkey
        {
            public CancelSellOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel Sell orders"), "Cancel sell orders") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    // cancelbuy and cancelsell use a different spelling style from
                    // cancel_near_sell and the like, so a receiver has to match each word exactly
                    // as written.
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancelsell");
                }
            }
        }

        /// <summary>
        /// Sends cancel_near_sell; the near and far sell hotkeys mirror the buy group one for one.
        /// </summary>
        internal class CancelNearSellOrderHotkey : Hotkey
        {
            public CancelNearSellOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel near Sell order"), "Cancel near sell order") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_near_sell");
                }
            }
        }

        /// <summary>
        /// Sends cancel_near_sell_limit, limiting the near sell cancel to limit orders.
        /// </summary>
        internal class CancelNearSellLimitOrderHotkey : Hotkey
        {
            public CancelNearSellLimitOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel near Sell Limit order"), "Cancel near sell limit order") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_near_sell_limit");
                }
            }
        }

        /// <summary>
        /// Sends cancel_near_sell_stop, limiting the near sell cancel to stop orders.
        /// </summary>
        internal class CancelNearSellStopOrderHotkey : Hotkey
        {
            public CancelNearSellStopOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel near Sell Stop order"), "Cancel near sell stop order") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_near_sell_stop");
                }
            }
        }

        /// <summary>
        /// Sends cancel_far_sell for the sell-side far cancel.
        /// </summary>
        internal class CancelFarSellOrderHotkey : Hotkey
        {
            public CancelFarSellOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel far Sell order"), "Cancel far sell orders") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_far_sell");
                }
            }
        }

        /// <summary>
        /// Sends cancel_far_sell_limit, the limit-only far sell cancel.
        /// </summary>
        internal class CancelFarSellLimitOrderHotkey : Hotkey
        {
            public CancelFarSellLimitOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel far Sell Limit order"), "Cancel far sell limit orders") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_far_sell_limit");
                }
            }
        }

        /// <summary>
        /// Sends cancel_far_sell_stop, the stop-only far sell cancel and the last of the
        /// side-specific cancel hotkeys.
        /// </summary>
        internal class CancelFarSellStopOrderHotkey : Hotkey
        {
            public CancelFarSellStopOrderHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel far Sell Stop order"), "Cancel far sell stop orders") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancel_far_sell_stop");
                }
            }
        }

        /// <summary>
        /// Sends closepositions. It is bound by default to plain C, so with keyboard trading
        /// enabled a bare C press in the panel reaches this action.
        /// </summary>
        internal class ClosePositionsHotkey : Hotkey
        {
            /// <summary>
            /// NativeModifierKeys.None here means no modifier may be held. Ctrl+Shift+C is left for
            /// the flatten hotkey, even though both use the same key.
            /// </summary>
            public ClosePositionsHotkey() : base(new HotkeyInformation(NativeKey.C, NativeModifierKeys.None, loc._("Close Positions"), "Close Positions") { GroupName = "Trading" })
            { }
            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"closepositions");
                }
            }
        }

        /// <summary>
        /// Sends flatten, a command word separate from closepositions, so the receiver can treat
        /// the two differently.
        /// </summary>
        internal class FlattenHotkey : Hotkey
        {
            /// <summary>
            /// The modifiers are combined with a bitwise OR, so both Ctrl and Shift must be held
            /// with C; holding one alone does not match this binding.
            /// </summary>
            public FlattenHotkey() : base(new HotkeyInformation(NativeKey.C, NativeModifierKeys.Ctrl | NativeModifierKeys.Shift, loc._("Flatten"), "Flatten") { GroupName = "Trading" })
            { }
            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"flatten");
                }
            }
        }

        /// <summary>
        /// Sends reverseandcancel, one combined command word rather than two separate presses of
        /// reverse and a cancel hotkey.
        /// </summary>
        internal class ReverseAndCancelHotkey : Hotkey
        {
            public ReverseAndCancelHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Reverse and Cancel"), "Reverse and Cancel") { GroupName = "Trading" })
            { }
            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"reverseandcancel");
                }
            }
        }

        /// <summary>
        /// Sends cancellimit. Unlike the side-specific limit hotkeys, its word names no side and no
        /// near or far distance.
        /// </summary>
        internal class CancelLimitOrdersHotkey : Hotkey
        {
            public CancelLimitOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel Limit orders"), "Cancel Limit orders") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancellimit");
                }
            }
        }

        /// <summary>
        /// Sends cancelstop, the stop-order counterpart of cancellimit, also with no side in the
        /// word.
        /// </summary>
        internal class CancelStopOrdersHotkey : Hotkey
        {
            public CancelStopOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancel Stop orders"), "Cancel Stop orders") { GroupName = "Trading" })
            { }

            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"cancelstop");
                }
            }
        }

        /// <summary>
        /// Sends reverse. It is the only hotkey here bound by default to a non-letter key: Subtract
        /// with Shift held.
        /// </summary>
        internal class ReversePositionHotkey : Hotkey
        {
            public ReversePositionHotkey() : base(new HotkeyInformation(NativeKey.Subtract, NativeModifierKeys.Shift, loc._("Reverse position"), "Reverse position") { GroupName = "Trading" })
            { }
            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"reverse");
                }
            }
        }

        /// <summary>
        /// Sends break_even. Any price or quantity it implies is not computed here; the only data
        /// passed is the command word.
        /// </summary>
        internal class BreakEvenHotkey : Hotkey
        {
            public BreakEvenHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Break even"), "Break even") { GroupName = "Trading" })
            { }
            public override void Action(object sender)
            {
                if (sender is ChartPanel chartPanel && chartPanel.EnabledKeyBoardTrading)
                {
                    Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                    chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"break_even");
                }
            }
        }

        /// <summary>
        /// Sends adjust_sl_tp. The constructor body is written inline on the same line as its base
        /// call, with the same metadata pattern as the other hotkeys.
        /// </summary>
        internal class AdjustSlTpHotkey : Hotkey
        {
            public AdjustSlTpHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Adjust SL/TP"), "Adjust SL/TP") { GroupName = "Trading" }) { }
            public override void Action(object sender)
            {
                // The guard is inverted into an early return. It accepts exactly the same cases as
                // the if-blocks above: a ChartPanel sender with keyboard trading enabled.
                if (sender is not ChartPanel chartPanel || !chartPanel.EnabledKeyBoardTrading)
                    return;

                // Reached only after the guard, so, as in the other hotkeys, each log entry
                // matches an accepted press. The id is read from Information rather than repeated
                // as a literal.
                Core.Instance.Loggers.Log($"{chartPanel.Title} processing hotkey: {this.Information.Id}", LoggingLevel.Trading);
                chartPanel.oePlugin?.SetSharedPropertyValue(@"ExecuteAction", @"adjust_sl_tp");
            }
        }

        internal partial class CancellAllSlHotkey : Hotkey
        {
            /// <summary>
            /// Gives CancellAllSlHotkey the same unbound, Trading-group metadata as the other
            /// hotkeys. Its name strings are used as spelled, and the display name still passes
            /// through loc._ for translation.
            /// </summary>
            public CancellAllSlHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc._("Cancell all SL"), "Cancell all SL") { GroupName = "Trading" })
            { }
        }
    }
}
