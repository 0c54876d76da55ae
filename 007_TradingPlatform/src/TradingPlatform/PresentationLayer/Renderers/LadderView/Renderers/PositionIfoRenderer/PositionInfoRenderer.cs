/*
 * Draws a one-row strip of position cells for one account and symbol: average price, quantities,
 * break-even, liquidation price and two P/L cells, optionally flanked by buy and sell order
 * blocks. Every cell reads from one shared PositionInfoDataObject, which Recalculate refreshes;
 * Draw then lays out the visible, enabled cells left to right and paints them. updateVisibility
 * derives visibility from the account, instrument, trading rules, display mode, user setting and
 * position count, and raises VisabilityChanged only when the result flips. Setting Account or
 * Instrument re-runs ChangeMode, which picks quantity cells by netting type. The Settings property
 * reads and applies fonts, colors, modes and the unit shown in each P/L slot; right-click menus
 * also switch those units.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer
{
    /// <summary>
    /// Implements ICustomizable through the Settings property, ILocalizable through Localize, and
    /// IDisposable through Dispose, which detaches the account, quote and data object handlers
    /// attached elsewhere in this class.
    /// </summary>
    public class PositionInfoRenderer : ICustomizable,ILocalizable, IDisposable
    {
        /// <summary>
        /// Serves as the divisor that sizes each order block to about a tenth of the strip width in
        /// CalculateAdaptiveLayout. The same constant is also passed as a numeric argument to two
        /// PositionInfoItem constructors and to the buy color setting.
        /// </summary>
        const int isOrderInfoBlocksWidth = 10;
        private Account account;
        private Symbol instrument;
        /// <summary>
        /// Controls both visibility and recalculation: Hide suppresses Recalculate and forces
        /// visibility off, and DisplayWhenPosition additionally requires an open position.
        /// </summary>
        private PositionInfoDisplayMode _displayMode;
        /// <summary>
        /// Stored and exposed through Settings, but this class does not use it for layout; callers
        /// read PlacementMode to position the strip.
        /// </summary>
        private PositionInfoPlacementMode _placementMode;

        /// <summary>
        /// Starts false, but the LiquidationPrice cell is only updated when the
        /// ShowLiquidationPrice setter runs, so its initial visibility comes from its own
        /// constructor.
        /// </summary>
        private bool showLiquidationPrice = false;

        /// <summary>
        /// Holds every cell, sorted by SortIndex in the constructor, so list order is drawing
        /// order. It includes both P/L slot lists, which makes layout, theming, fonts and colors
        /// reach the P/L cells too.
        /// </summary>
        private readonly List<PositionInfoItem> items;
        /// <summary>
        /// First P/L slot, holding nine cells of distinct P/L types. ChangeType keeps just the
        /// chosen type visible, so the slot shows one unit at a time.
        /// </summary>
        private readonly List<PositionInfoItem> pnlCurrencyItems;
        /// <summary>
        /// Second P/L slot with the same nine types as the first slot but its own cells and sort
        /// indexes, so both slots can show different units side by side.
        /// </summary>
        private readonly List<PositionInfoItem> pnlTicksItems;
        /// <summary>
        /// Lists None plus the nine P/L types. ChangeType only touches cells whose type is listed
        /// here, and the settings build both unit selectors from it. Choosing None hides every cell
        /// in a slot, because no cell has type None.
        /// </summary>
        private readonly PositionInfoTypeEnum[] pnlTypes;
        /// <summary>
        /// Shared by every cell and both order blocks, so one Recalculate call updates all of them.
        /// Its PositionsCountChanged event drives updateVisibility for the DisplayWhenPosition
        /// mode.
        /// </summary>
        private readonly PositionInfoDataObject dataObject;
        /// <summary>
        /// This cell, quantityItem and quantityAndAverageOpenPriceItem are kept as fields so the
        /// PriceAndQuantityDisplayMode setter and the netting helpers can toggle them directly
        /// without searching items.
        /// </summary>
        private readonly PositionInfoItem averageOpenPriceItem;
        private readonly PositionInfoItem quantityItem;
        private readonly PositionInfoItem quantityAndAverageOpenPriceItem;
        /// <summary>
        /// The buy and sell order blocks sit outside items. Draw and CalculateAdaptiveLayout handle
        /// them separately, placing buy before the cells and sell after them.
        /// </summary>
        private readonly PositionInfoItem_orders ordersBuyInfo;
        private readonly PositionInfoItem_orders ordersSellInfo;
        private PositionInfoPriceAndQuantityDisplayMode priceAndQuantityDisplayMode;
        private bool showOrdersInfo;
        /// <summary>
        /// Set by the owner to the strip's area. CalculateAdaptiveLayout overwrites its Height with
        /// the cell height on every draw.
        /// </summary>
        public Rectangle ControlBounds;
        /// <summary>
        /// Recreated by ThemeChanged, which the constructor calls, so Draw always has a brush to
        /// fill the background with.
        /// </summary>
        private SolidBrush _backBrush;
        /// <summary>
        /// Backing delegate for the VisabilityChanged event, which updateVisibility invokes when
        /// the computed visibility changes.
        /// </summary>
        private Action visabilityChanged;
        /// <summary>
        /// Holds the computed visibility that the Visible getter returns. It is written only by
        /// updateVisibility.
        /// </summary>
        private bool visibility = true;
        /// <summary>
        /// Holds the visibility the owner requested through the Visible setter, which is one input
        /// to updateVisibility.
        /// </summary>
        private bool visibilitySettings = true;
        /// <summary>
        /// Instrument's current account.
        /// </summary>
        public Account Account
        {
            get
            {
                return account;
            }
            set
            {
                // Detaches from the previous account first, so its updates stop reaching onUpdate
                // once it is replaced.
                if (account != null)
                {
                    account.Updated -= onUpdate;
                }
                account = value;
                if (account != null)
                {
                    account.Updated += onUpdate;
                    // Re-picks quantity cells for the new netting type. updateVisibility runs even
                    // when the value is null, so clearing the account hides the strip.
                    ChangeMode();
                }
                updateVisibility();
            }
        }


        /// <summary>
        /// Instrument for that information will be calculated
        /// </summary>
        public Symbol Instrument
        {
            get
            {
                return instrument;
            }
            set
            {
                // Subscribes to the trading symbol when GetTradingSymbol returns one, otherwise to
                // the instrument itself. The same expression is used here, after assignment and in
                // Dispose, so the handler is always detached from the object it was attached to.
                if (instrument != null)
                {
                    (instrument.GetTradingSymbol() ?? instrument).NewQuote -= OnNewQuote;
                }
                instrument = value;
                if (instrument != null)
                {
                    ChangeMode();
                    (instrument.GetTradingSymbol() ?? instrument).NewQuote += OnNewQuote;
                }
                updateVisibility();
            }
        }

        /// <summary>
        /// The instrument's netting type wins unless it is None; otherwise the account's applies,
        /// and with neither it is None. For example, an instrument with None on a Hedging account
        /// gives Hedging, and ChangeMode then shows the net quantity layout.
        /// </summary>
        private NettingType CurrentNettingType =>
         instrument != null && instrument.NettingType != NettingType.None ? instrument.NettingType : account?.NettingType ?? NettingType.None;

        public PositionInfoDisplayMode DisplayMode
        {
            get
            {
                return _displayMode;
            }
            private set
            {
                _displayMode = value;
            }
        }

        public PositionInfoPlacementMode PlacementMode
        {
            get
            {
                return _placementMode;
            }
            private set
            {
                _placementMode = value;
            }
        }



        /// <summary>
        /// Setting it shows or hides the LiquidationPrice cell when one exists in items.
        /// </summary>
        private bool ShowLiquidationPrice
        {
            get
            {
                return showLiquidationPrice;
            }
            set
            {
                showLiquidationPrice = value;

                var liquidationPriceItem = items.FirstOrDefault(item => item.Type == PositionInfoTypeEnum.LiquidationPrice);

                if (liquidationPriceItem != null)
                    liquidationPriceItem.Visible = value;
            }
        }

        /// <summary>
        /// Set this property to false/true to show/hide position info.
        /// </summary>
        public bool Visible
        {
            get
            {
                return visibility;
            }
            set
            {
                // Stores the request, forced to false in Hide mode. The Visible getter still
                // reflects updateVisibility, so setting true while DisplayWhenPosition is active
                // and there are zero positions leaves Visible false.
                var newValue = value;
                if (DisplayMode == PositionInfoDisplayMode.Hide) newValue = false;
                visibilitySettings = newValue;
                updateVisibility();
            }
        }

        private PositionInfoPriceAndQuantityDisplayMode PriceAndQuantityDisplayMode
        {
            get
            {
                return priceAndQuantityDisplayMode;
            }
            set
            {
                // Keeps at most one of the three price/quantity cells visible. The netting helpers
                // in ChangeMode can later toggle the average price or net quantity cell again, so
                // the final state depends on which ran last.
                priceAndQuantityDisplayMode = value;
                switch (value)
                {
                    case PositionInfoPriceAndQuantityDisplayMode.None:
                        averageOpenPriceItem.Visible = false;
                        quantityItem.Visible = false;
                        quantityAndAverageOpenPriceItem.Visible = false;
                        break;

                    case PositionInfoPriceAndQuantityDisplayMode.AverageOpenPrice:
                        averageOpenPriceItem.Visible = true;
                        quantityItem.Visible = false;
                        quantityAndAverageOpenPriceItem.Visible = false;
                        break;

                    case PositionInfoPriceAndQuantityDisplayMode.Quantity:
                        averageOpenPriceItem.Visible = false;
                        quantityItem.Visible = true;
                        quantityAndAverageOpenPriceItem.Visible = false;
                        break;

                    case PositionInfoPriceAndQuantityDisplayMode.QuantityAndAverageOpenPrice:
                        averageOpenPriceItem.Visible = false;
                        quantityItem.Visible = false;
                        quantityAndAverageOpenPriceItem.Visible = true;
                        break;

                    default:
                        break;

                }
            }
        }

        private bool ShowOrdersInfo
        {
            get
            {
                return showOrdersInfo;
            }
            set
            {
                // Draw and CalculateAdaptiveLayout read this flag, so turning it off both hides
                // the blocks and gives their width back to the cells.
                showOrdersInfo = value;
                ordersBuyInfo.Visible = value;
                ordersSellInfo.Visible = value;
            }
        }

        /// <summary>
        /// Returns height of container which renders itself
        /// </summary>
        public int Height
        {
            get
            {
                // Uses the first cell in items whether or not it is visible. The fallback only
                // applies when the list has no cells.
                var height = items.FirstOrDefault()?.Height;
                return height ?? ControlBounds.Height - 4; // -4 is borders
            }
        }

  

        /// <summary>
        /// Adds and removes handlers without a lock. Each pass reads the delegate, builds the
        /// combined or reduced one, and swaps it in only if no other thread changed it in between;
        /// otherwise it retries with the newer value, so concurrent subscriptions are not lost.
        /// </summary>
        public event Action VisabilityChanged
        {
            add
            {
                var prevValue = visabilityChanged;
                Action expectedValue;
                do
                {
                    expectedValue = prevValue;
                    var newValue = (Action)Delegate.Combine(expectedValue, value);
                    prevValue = System.Threading.Interlocked.CompareExchange(ref visabilityChanged, newValue, expectedValue);
                }
                while (prevValue != expectedValue);
            }
            remove
            {
                var prevValue = visabilityChanged;
                Action expectedValue;
                do
                {
                    expectedValue = prevValue;
                    var newValue = (Action)Delegate.Remove(expectedValue, value);
                    prevValue = System.Threading.Interlocked.CompareExchange(ref visabilityChanged, newValue, expectedValue);
                }
                while (prevValue != expectedValue);
            }
        }

        /// <summary>
        /// Step order matters here. The three price/quantity cells must exist before the
        /// PriceAndQuantityDisplayMode setter runs, the order blocks before ShowOrdersInfo, and
        /// everything before ThemeChanged, which iterates them.
        /// </summary>
        public PositionInfoRenderer()
        {
            dataObject = new PositionInfoDataObject();
            averageOpenPriceItem = new PositionInfoItem(PositionInfoTypeEnum.AverageOpenPrice, dataObject, isOrderInfoBlocksWidth, false);
            quantityItem = new PositionInfoItem(PositionInfoTypeEnum.NetQTY, dataObject, 20, false);
            quantityAndAverageOpenPriceItem = new PositionInfoItem(PositionInfoTypeEnum.QuantityAndAverageOpenPrice, dataObject, isOrderInfoBlocksWidth, false);
            pnlCurrencyItems = new List<PositionInfoItem>
                {
                  new PositionInfoItem(PositionInfoTypeEnum.PLByCurrency, dataObject,70, true),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByTicks, dataObject,80, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByTicksQty, dataObject,90, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByCurrencyGross, dataObject,100, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByCurrencyGrossPercent, dataObject,110, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByCurrencyNet, dataObject,120, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByCurrencyNetPercent, dataObject,130, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByPoints, dataObject,140, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByPointsQty, dataObject,150, false)
                };

            pnlTicksItems = new List<PositionInfoItem>
                {
                  new PositionInfoItem(PositionInfoTypeEnum.PLByCurrency, dataObject,160, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByTicks, dataObject,170, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByTicksQty, dataObject,180, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByCurrencyGross, dataObject,190, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByCurrencyGrossPercent, dataObject,200, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByCurrencyNet, dataObject,210, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByCurrencyNetPercent, dataObject,220, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByPoints, dataObject,230, false),
                  new PositionInfoItem(PositionInfoTypeEnum.PLByPointsQty, dataObject,240, false)

                };

            items = new List<PositionInfoItem>
                {
                    averageOpenPriceItem,
                    quantityItem,
                    quantityAndAverageOpenPriceItem,
                    new PositionInfoItem(PositionInfoTypeEnum.BreakEven, dataObject, 30, false),
                    new PositionInfoItem(PositionInfoTypeEnum.LongShortQty, dataObject, 40, false),
                    new PositionInfoItem(PositionInfoTypeEnum.LongQTY, dataObject, 50, false),
                    new PositionInfoItem(PositionInfoTypeEnum.ShortQTY, dataObject, 60, false),
                    new PositionInfoItem(PositionInfoTypeEnum.LiquidationPrice, dataObject, 250, false),

                };
            // Both P/L slot lists join items here, so the later sort interleaves all cells by
            // SortIndex into one drawing order.
            items.AddRange(pnlCurrencyItems);
            items.AddRange(pnlTicksItems);
            // Starts with only the combined quantity-and-price cell visible among the three.
            PriceAndQuantityDisplayMode = PositionInfoPriceAndQuantityDisplayMode.QuantityAndAverageOpenPrice;
            pnlTypes = new[]
            {
                PositionInfoTypeEnum.None,PositionInfoTypeEnum.PLByCurrency,PositionInfoTypeEnum.PLByCurrencyGross,PositionInfoTypeEnum.PLByCurrencyGrossPercent,PositionInfoTypeEnum.PLByCurrencyNet,PositionInfoTypeEnum.PLByCurrencyNetPercent,
                PositionInfoTypeEnum.PLByTicks,PositionInfoTypeEnum.PLByTicksQty,PositionInfoTypeEnum.PLByPoints,PositionInfoTypeEnum.PLByPointsQty
            };
            ordersBuyInfo = new PositionInfoItem_orders(dataObject, Side.Buy);
            ordersSellInfo = new PositionInfoItem_orders(dataObject, Side.Sell);
            // Order blocks start hidden until the order toggle setting turns them on.
            ShowOrdersInfo = false;
            // Sorting fixes left-to-right order for Draw and layout, because both walk items in
            // list order.
            items.Sort((a, b) => a.SortIndex.CompareTo(b.SortIndex));
            // Assigned through the private setter, so updateVisibility does not run here.
            // Visibility stays at its initial true until something triggers a recompute.
            DisplayMode = PositionInfoDisplayMode.DisplayWhenPosition;
            PlacementMode = PositionInfoPlacementMode.Bottom;

            // Position count changes recompute visibility, which matters in DisplayWhenPosition
            // mode.
            dataObject.PositionsCountChanged += updateVisibility; ;
            ThemeChanged(true);
        }

        /// <summary>
        /// Layout is recomputed from the current ControlBounds on every call, so a resize needs no
        /// separate notification. Painting order (buy block, cells, sell block) matches the
        /// left-to-right positions set by the layout.
        /// </summary>
        public void Draw(Graphics gr)
        {
            if (!Visible)
            {
                return;
            }
            CalculateAdaptiveLayout();
            gr.FillRectangle(_backBrush, ControlBounds);
            if (ShowOrdersInfo)
            {
                ordersBuyInfo.Draw(gr);
            }
            // ToList takes a snapshot of the visible, enabled cells, so visibility changes made
            // while drawing do not disturb the loop.
            foreach (var item in items.Where(a => a.Visible && a.Enabled).ToList())
            {
                item.Draw(gr);
            }
            if (ShowOrdersInfo)
            {
                ordersSellInfo.Draw(gr);
            }
        }

        private void updateVisibility()
        {
            // Requires both an account and an instrument on the same connection, and the market
            // data rule must allow them; a null on either side gives false.
            var visibility = account != null && instrument != null && account.ConnectionId == instrument.ConnectionId &&
                Core.Instance.RulesManager.IsAllowed(MarketDataRule.General, account, instrument).Status == TradingOperationStatus.Allow;

            visibility = visibility && DisplayMode != PositionInfoDisplayMode.Hide;
            if (visibility)
            {
                // DisplayAlways follows the user request. DisplayWhenPosition also needs at least
                // one position in the data object. For any other non-Hide mode the switch leaves
                // the value unchanged.
                switch (DisplayMode)
                {
                    case PositionInfoDisplayMode.DisplayAlways:
                        visibility = visibility && visibilitySettings;
                        break;

                    case PositionInfoDisplayMode.DisplayWhenPosition:
                        visibility = visibility && visibilitySettings && dataObject.PositionsCount > 0;
                        break;
                }
            }
            // Listeners are notified only on an actual change, so repeated recomputes with the
            // same result stay silent.
            if (visibility == this.visibility)
                return;

            this.visibility = visibility;
            visabilityChanged?.Invoke();
        }

        /// <summary>
        /// For OneWay or Hedging netting, BreakEven and the separate long/short quantity cells are
        /// hidden, and the average price or net quantity cell is shown when that display mode is
        /// active. Otherwise the reverse happens. Example: Hedging with display mode Quantity
        /// leaves NetQTY visible and hides LongQTY, ShortQTY and BreakEven.
        /// </summary>
        private void ChangeMode()
        {
            if (CurrentNettingType == NettingType.OneWay || CurrentNettingType == NettingType.Hedging)
            {
                ShowItemsNetting();
                SwitchPLByCurrencyNetting();
            }
            else
            {
                HideItemsNetting();
                SwitchPLByCurrency();
            }
        }

        /// <summary>
        /// Only builds the menu. ProcessMouseDown opens it. The entry matching typeToHighlight is
        /// checked, and each entry's action calls ChangeType on itemsToChange, so the same builder
        /// serves both P/L slots.
        /// </summary>
        private NativeContextMenu ShowItemContextMenu(PositionInfoTypeEnum typeToHighlight, List<PositionInfoItem> itemsToChange)
        {
            return new NativeContextMenu()
            {
                Items = new List<NativeMenuItem>
                {
                    new NativeMenuItem
                    {
                        Text = loc._("Currency", null, Language.T),
                        IsCheckable = true,
                        Checked = typeToHighlight == PositionInfoTypeEnum.PLByCurrency,
                        Action = (e) => ChangeType(PositionInfoTypeEnum.PLByCurrency, itemsToChange)
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Currency Net", null, Language.T),
                        IsCheckable = true,
                        Checked = typeToHighlight == PositionInfoTypeEnum.PLByCurrencyNet,
                        Action = (e) => ChangeType(PositionInfoTypeEnum.PLByCurrencyNet, itemsToChange)
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Currency Net %", null, Language.T),
                        IsCheckable = true,
                        Checked = typeToHighlight == PositionInfoTypeEnum.PLByCurrencyNetPercent,
                        Action = (e) => ChangeType(PositionInfoTypeEnum.PLByCurrencyNetPercent, itemsToChange)
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Currency Gross", null, Language.T),
                        IsCheckable = true,
                        Checked = typeToHighlight == PositionInfoTypeEnum.PLByCurrencyGross,
                        Action = (e) =>  ChangeType(PositionInfoTypeEnum.PLByCurrencyGross, itemsToChange)
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Currency Gross %", null, Language.T),
                        IsCheckable = true,
                        Checked = typeToHighlight == PositionInfoTypeEnum.PLByCurrencyGrossPercent,
                        Action = (e) => ChangeType(PositionInfoTypeEnum.PLByCurrencyGrossPercent, itemsToChange)
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Ticks", null, Language.T),
                        IsCheckable = true,
                        Checked =  typeToHighlight == PositionInfoTypeEnum.PLByTicks,
                        Action = (e) =>  ChangeType(PositionInfoTypeEnum.PLByTicks, itemsToChange)
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Ticks x Qty", null, Language.T),
                        IsCheckable = true,
                        Checked = typeToHighlight == PositionInfoTypeEnum.PLByTicksQty,
                        Action = (e) =>  ChangeType(PositionInfoTypeEnum.PLByTicksQty, itemsToChange)
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Points", null, Language.T),
                        IsCheckable = true,
                        Checked = typeToHighlight == PositionInfoTypeEnum.PLByPoints,
                        Action = (e) =>  ChangeType(PositionInfoTypeEnum.PLByPoints, itemsToChange)
                    },
                    new NativeMenuItem
                    {
                        Text = loc._("Points x Qty", null, Language.T),
                        IsCheckable = true,
                        Checked = typeToHighlight == PositionInfoTypeEnum.PLByPointsQty,
                        Action = (e) =>  ChangeType(PositionInfoTypeEnum.PLByPointsQty, itemsToChange)
                    }
                }
            };
        }

        /// <summary>
        /// Reports the first visible P/L cell in the first slot, or None when the slot shows
        /// nothing. It drives the menu check mark and the current value of the unit selector.
        /// </summary>
        private PositionInfoTypeEnum CurrentPnlDisplayType => pnlCurrencyItems.FirstOrDefault(IsVisibleTypeFilter)?.Type ?? PositionInfoTypeEnum.None;

        /// <summary>
        /// Same lookup for the second slot, used by its menu and its unit selector.
        /// </summary>
        private PositionInfoTypeEnum SecondCurrentPnlDisplayType => pnlTicksItems.FirstOrDefault(IsVisibleTypeFilterForSecond)?.Type ?? PositionInfoTypeEnum.None;

        /// <summary>
        /// The parameter shadows the items field, so only the given slot changes. Example: passing
        /// PLByTicks with pnlTicksItems makes that slot's PLByTicks cell visible and hides its
        /// other eight P/L cells.
        /// </summary>
        private void ChangeType(PositionInfoTypeEnum type, List<PositionInfoItem> items)
        {
            foreach (var item in items)
            {
                if (pnlTypes.Contains(item.Type))
                {
                    item.Visible = item.Type == type;
                }
            }
        }
        public void ProcessMouseDown(NativeMouseEventArgs e)
        {
            // Only right clicks open a menu. Other buttons and clicks outside both P/L slots do
            // nothing.
            if (e.Button != MouseButtons.Right) return;

            // Hit testing uses the DrawingRect assigned by the last layout pass. When both slots
            // could match, the first slot is checked first.
            var pnlCurrencyUnit = pnlCurrencyItems.FirstOrDefault(item => item.DrawingRect.Contains(e.Location));
            var pnlSecondUnit = pnlTicksItems.FirstOrDefault(item => item.DrawingRect.Contains(e.Location));

            NativeContextMenu menu = null;

            if (pnlCurrencyUnit != null)
            {
                menu = ShowItemContextMenu(CurrentPnlDisplayType, pnlCurrencyItems);
            }
            else if (pnlSecondUnit != null)
            {
                menu = ShowItemContextMenu(SecondCurrentPnlDisplayType, pnlTicksItems);
            }
            else
            {
                return;
            }

            // Asks the application to open the native context menu plugin, passing the built menu
            // and its position as parameters.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = Names.NativeContextMenu,
                Parameters = new PluginParameters(Names.KeyNativeContextMenu, menu)
                   .Add(Names.KeyPosition, menu.Position)
            });
        }

        /// <summary>
        /// Updates the hover flag of every cell and returns the type of the last hovered cell in
        /// list order, or None when the pointer is over no cell.
        /// </summary>
        public PositionInfoTypeEnum ProcessMouseMove(NativeMouseEventArgs e)
        {
            var type = PositionInfoTypeEnum.None;

            foreach (var item in items)
            {
                if (item.ProcessMouseMove(e))
                {
                    item.isHovered = true;
                    type = item.Type;
                }
                else
                {
                    item.isHovered = false;
                }
            }
            return type;
        }

        /// <summary>
        /// Clears hover on every cell so no highlight remains after the pointer leaves the strip.
        /// </summary>
        public void ProcessMouseLeave(EventArgs e)
        {
            foreach (var item in items)
            {
                item.isHovered = false;
            }
        }

        /// <summary>
        /// Splits the strip width evenly among visible, enabled cells, with a 1-pixel gap between
        /// cells. Example: width 500, four cells, order blocks on: the block width is 499/10 = 49
        /// and the cell width is (500 - 3 - 98)/4 = 99. The buy block sits at 0, cells at 50, 150,
        /// 250 and 350, and the sell block at 450.
        /// </summary>
        private void CalculateAdaptiveLayout()
        {
            var itemsCount = items.Count(a => a.Visible && a.Enabled);
            // With no visible cells, earlier rectangles and bounds stay as they were, and Draw
            // still fills the background.
            if (itemsCount == 0)
                return;

            var orderBlockWidth = 0;
            var height = items.First(a => a.Visible && a.Enabled).Height;
            if (ShowOrdersInfo)
            {
                orderBlockWidth = (ControlBounds.Width - 1) / isOrderInfoBlocksWidth;
            }

            var width = (ControlBounds.Width - (itemsCount - 1) - orderBlockWidth * 2) / itemsCount;

            // The 2-pixel offset leaves room for the top border.
            var y = ControlBounds.Y + 2;
            var x = ControlBounds.X;

            if (ShowOrdersInfo)
            {
                ordersBuyInfo.DrawingRect = new Rectangle(x, y, orderBlockWidth, height);
                x += ordersBuyInfo.DrawingRect.Width + 1;
            }

            ControlBounds.Height = height;
            foreach (var item in items.Where(a => a.Visible && a.Enabled))
            {
                item.DrawingRect = new Rectangle(x, y, width, height);
                x += width + 1;
            }

            if (ShowOrdersInfo)
            {
                ordersSellInfo.DrawingRect = new Rectangle(x, y, orderBlockWidth, height);
                x += ordersSellInfo.DrawingRect.Width + 1;
            }
        }


        /// <summary>
        /// Skipped in Hide mode. Otherwise the shared data object is refreshed for the current
        /// instrument and account, so every cell and order block sees the new values at the next
        /// Draw.
        /// </summary>
        public void Recalculate()
        {
            if (DisplayMode == PositionInfoDisplayMode.Hide) return;
            dataObject.Recalculate(Instrument,Account);
        }

        /// <summary>
        /// Rebuilds the background brush from the selected theme and forwards the change to every
        /// cell, passing applyToTable on, and to both order blocks.
        /// </summary>
        public void ThemeChanged(bool applyToTable)
        {
            _backBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
            foreach (var item in items)
                item.ThemeChanged(applyToTable);
            ordersBuyInfo.OnThemeChanged(); ;
            ordersSellInfo.OnThemeChanged();
        }

        /// <summary>
        /// Non-netting half of ChangeMode: hides the average price cell when that display mode is
        /// active and shows BreakEven.
        /// </summary>
        private void SwitchPLByCurrency()
        {
            var itemToShow = PriceAndQuantityDisplayMode == PositionInfoPriceAndQuantityDisplayMode.AverageOpenPrice ? averageOpenPriceItem : null;

            var plByQuantityItem = items.First(item => item.Type == PositionInfoTypeEnum.BreakEven);

            if (itemToShow != null)
                itemToShow.Visible = false;

            if (plByQuantityItem != null)
                plByQuantityItem.Visible = true;
        }

        /// <summary>
        /// Netting half of ChangeMode: hides BreakEven and shows the average price cell when that
        /// display mode is active.
        /// </summary>
        private void ShowItemsNetting()
        {
            var plByNetQuantityItem = items.First(item => item.Type == PositionInfoTypeEnum.BreakEven);
            var itemToShow = PriceAndQuantityDisplayMode == PositionInfoPriceAndQuantityDisplayMode.AverageOpenPrice ? averageOpenPriceItem : null;

            if (plByNetQuantityItem != null)
                plByNetQuantityItem.Visible = false;

            if (itemToShow != null)
                itemToShow.Visible = true;
        }
        /// <summary>
        /// Netting case: shows the net quantity cell when the Quantity mode is active and hides the
        /// separate long and short quantity cells.
        /// </summary>
        private void SwitchPLByCurrencyNetting()
        {
            var itemToShow = PriceAndQuantityDisplayMode == PositionInfoPriceAndQuantityDisplayMode.Quantity ? quantityItem : null;

            var plByQuantityItem = items.First(item => item.Type == PositionInfoTypeEnum.LongQTY);
            var plByNetQuantityItem = items.First(item => item.Type == PositionInfoTypeEnum.ShortQTY);

            if (itemToShow != null)
                itemToShow.Visible = true;
            if (plByQuantityItem != null)
                plByQuantityItem.Visible = false;
            if (plByNetQuantityItem != null)
                plByNetQuantityItem.Visible = false;
        }

        /// <summary>
        /// Non-netting case: hides the net quantity cell when the Quantity mode is active and shows
        /// the long and short quantity cells.
        /// </summary>
        private void HideItemsNetting()
        {
            var itemToShow = PriceAndQuantityDisplayMode == PositionInfoPriceAndQuantityDisplayMode.Quantity ? quantityItem : null;

            var plByQuantityItem = items.First(item => item.Type == PositionInfoTypeEnum.LongQTY);
            var plByNetQuantityItem = items.First(item => item.Type == PositionInfoTypeEnum.ShortQTY);

            if (itemToShow != null)
                itemToShow.Visible = false;
            if (plByQuantityItem != null)
                plByQuantityItem.Visible = true;
            if (plByNetQuantityItem != null)
                plByNetQuantityItem.Visible = true;
        }

        /// <summary>
        /// Copies text color (Color1) and background color (Color2) to every cell for each key that
        /// is present. Missing keys leave existing colors untouched, and a null or empty dictionary
        /// changes nothing.
        /// </summary>
        private void ChangePairColors(Dictionary<string, PairColor> pairColors)
        {
            if (pairColors == null || pairColors.Count <= 0)
            {
                return;
            }
            var buyColorExists = pairColors.TryGetValue(Strings.SettingBuyColor, out PairColor buyColor);
            var sellColorExists = pairColors.TryGetValue(Strings.SettingSellColor, out PairColor sellColor);
            var profitColorExists = pairColors.TryGetValue(Strings.SettingProfitColor, out PairColor profitColor);
            var lossColorExists = pairColors.TryGetValue(Strings.SettingLossColor, out PairColor lossColor);
            
            foreach (var item in items)
            {
                if (buyColorExists)
                {
                    item.BuyTextColor = buyColor.Color1;
                    item.BuyBackgroundColor = buyColor.Color2;
                }
                if (sellColorExists)
                {
                    item.SellTextColor = sellColor.Color1;
                    item.SellBackgroundColor = sellColor.Color2;
                }
                if (profitColorExists)
                {
                    item.ProfitTextColor = profitColor.Color1;
                    item.ProfitBackgroundColor = profitColor.Color2;
                }
                if (lossColorExists)
                {
                    item.LossTextColor = lossColor.Color1;
                    item.LossBackgroundColor = lossColor.Color2;
                }
            }
        }

        /// <summary>
        /// Forwards localization to every cell. Order blocks and menu texts are not covered here.
        /// </summary>
        public void Localize()
        {
            if (items != null && items.Count > 0)
            {
                // Localize each item.
                foreach (var item in items)
                {
                    item.Localize();
                }
            }
        }

        /// <summary>
        /// Detaches the quote, position count and account handlers so this renderer no longer
        /// receives events once disposed.
        /// </summary>
        public void Dispose()
        {
            if (instrument != null)
            {
                (instrument.GetTradingSymbol() ?? instrument).NewQuote -= OnNewQuote;
            }

            if (dataObject != null)
            {
                dataObject.PositionsCountChanged -= updateVisibility;
            }

            if (account != null)
            {
                account.Updated -= onUpdate;
            }
        }

        #region Interface Implementation - ICustomizable

        public IList<SettingItem> Settings
        {
            get
            {
                // Enables dependent settings only while the display mode is DisplayAlways or
                // DisplayWhenPosition. Mode values are compared as ints because the selectors
                // store int values.
                var isOrderToggleConditions = new SettingItemRelationEnability(Strings.SettingDisplayMode, new object[] { (int)PositionInfoDisplayMode.DisplayAlways, (int)PositionInfoDisplayMode.DisplayWhenPosition })
                {
                    MultipleRelationCondition = MultipleRelationCondition.And
                };
                // Selector values 0, 1 and 2 are cast back to PositionInfoDisplayMode by the
                // setter, so they must keep matching the enum values.
                var options = new List<SelectItem> { new SelectItem(PositionInfoDisplayMode.DisplayAlways.GetDescription(), 0),
                    new SelectItem(PositionInfoDisplayMode.DisplayWhenPosition.GetDescription(), 1),
                    new SelectItem(PositionInfoDisplayMode.Hide.GetDescription(), 2)};

                var settings = new List<SettingItem>
                        {
                            new SettingItemSelectorLocalized(Strings.SettingDisplayMode, (int)DisplayMode, options) {Text = loc._("Show", null, Language.T)},
                        };
                var placementOptions = new List<SelectItem> { new SelectItem(PositionInfoPlacementMode.Top.GetDescription(), 0),
                    new SelectItem(PositionInfoPlacementMode.Bottom.GetDescription(), 1)};
                settings.Add(new SettingItemSelectorLocalized(Strings.SettingPlacementMode, (int)PlacementMode, placementOptions) { Text = loc._("Placement", null, Language.T) });

                // The first cell's fonts, colors and label flags stand for all cells, because the
                // setter applies each of these to every cell alike.
                var item = items.FirstOrDefault();
                if (item != null)
                {
                    settings.AddRange(new List<SettingItem>
                    {
                        new SettingItemFont(Strings.SettingsLabelFont, item.LabelFont) {Text = loc._("Label Font", null, Language.T), Relation = isOrderToggleConditions},
                        new SettingItemFont(Strings.SettingsValueFont, item.ValueFont) {Text = loc._("Value Font", null, Language.T), Relation = isOrderToggleConditions},

                        new SettingItemPairColor(Strings.SettingBuyColor, new PairColor(item.BuyTextColor, item.BuyBackgroundColor, loc._("Text", null, Language.T), loc._("Background", null, Language.T)), isOrderInfoBlocksWidth) { Text = loc._("Buy Color", null, Language.T), Relation = isOrderToggleConditions },
                        new SettingItemPairColor(Strings.SettingSellColor, new PairColor(item.SellTextColor, item.SellBackgroundColor, loc._("Text", null, Language.T), loc._("Background", null, Language.T)), 20) { Text = loc._("Sell Color", null, Language.T), Relation = isOrderToggleConditions },
                        new SettingItemPairColor(Strings.SettingProfitColor, new PairColor(item.ProfitTextColor, item.ProfitBackgroundColor, loc._("Text", null, Language.T), loc._("Background", null, Language.T)), 30) { Text = loc._("Profit Color", null, Language.T), Relation = isOrderToggleConditions },
                        new SettingItemPairColor(Strings.SettingLossColor, new PairColor(item.LossTextColor, item.LossBackgroundColor, loc._("Text", null, Language.T), loc._("Background", null, Language.T)), 40) { Text = loc._("Loss Color", null, Language.T), Relation = isOrderToggleConditions },

                        new SettingItemBoolean(Strings.SettingShowLabel, item.ShowLabel) {Text = loc._("Show Labels", null, Language.T), Relation = isOrderToggleConditions},
                        new SettingItemBoolean(Strings.SettingShowUnit, item.ShowUnit) {Text = loc._("Show Units", null, Language.T), Relation = isOrderToggleConditions},
                    });

                    // The liquidation price option is offered only when the LiquidationPrice cell
                    // is enabled.
                    if (items.Any(a => a.Type == PositionInfoTypeEnum.LiquidationPrice && a.Enabled))
                    {
                        settings.Add(new SettingItemBoolean(Strings.SettingShowOrderLiquidationPrice, ShowLiquidationPrice) { Text = loc._("Show Liquidation Price", null, Language.T), Relation = isOrderToggleConditions });
                    }
                }

                // Each cell adds its own settings to the same list.
                foreach (PositionInfoItem itemInfo in items)
                {
                    settings.AddRange(itemInfo.Settings);
                }


                settings.Add(new SettingItemBoolean(Strings.SettingOrderToggle, ShowOrdersInfo) { Text = loc._("Show order toggles", null, Language.T), Relation = isOrderToggleConditions });
                // Unlike the earlier relation, this one uses Or across the display mode and order
                // toggle conditions to enable the order block settings.
                var isOrderInfoCondition = new SettingItemRelationEnability(new Dictionary<string, IEnumerable<object>>
                {
                     { Strings.SettingDisplayMode, new List<object> {  (int) PositionInfoDisplayMode.DisplayAlways, (int) PositionInfoDisplayMode.DisplayWhenPosition } },
                    { Strings.SettingOrderToggle, new object[] { true } }
                })
                { MultipleRelationCondition = MultipleRelationCondition.Or };
                settings.AddRange(ordersBuyInfo.GetSettings(isOrderInfoCondition));
                settings.AddRange(ordersSellInfo.GetSettings(isOrderInfoCondition));

                var typesOptions = new List<SelectItem>();
                foreach (PositionInfoTypeEnum o in pnlTypes)
                {
                    typesOptions.Add(new SelectItem(loc._(o.GetDescription(), null, Language.T), (int)o));
                }

                // Both unit selectors share one option list built from pnlTypes. Each preselects
                // the type its slot currently shows, or None when the slot is empty.
                settings.Add(new SettingItemSelectorLocalized(Strings.SettingUnitType, typesOptions.GetItemByValue((int)CurrentPnlDisplayType), typesOptions) { Text = loc._("Currency Display Unit", null, Language.T) });
                settings.Add(new SettingItemSelectorLocalized(Strings.SettingSecondUnitType, typesOptions.GetItemByValue((int)SecondCurrentPnlDisplayType), typesOptions) { Text = loc._("Ticks Display Unit", null, Language.T) });


                var priceAndQuantityDisplayModeOptions = new List<SelectItem>
                {
                    new SelectItem(PositionInfoPriceAndQuantityDisplayMode.Quantity.GetDescription(), (int)PositionInfoPriceAndQuantityDisplayMode.Quantity),
                    new SelectItem(PositionInfoPriceAndQuantityDisplayMode.AverageOpenPrice.GetDescription(), (int)PositionInfoPriceAndQuantityDisplayMode.AverageOpenPrice),
                    new SelectItem(PositionInfoPriceAndQuantityDisplayMode.QuantityAndAverageOpenPrice.GetDescription(), (int)PositionInfoPriceAndQuantityDisplayMode.QuantityAndAverageOpenPrice),
                    new SelectItem(PositionInfoPriceAndQuantityDisplayMode.None.GetDescription(), (int)PositionInfoPriceAndQuantityDisplayMode.None),
                };

                // Offers all four price/quantity modes with their enum ints as values, matching
                // the cast in the setter.
                settings.Add(new SettingItemSelectorLocalized(Strings.SettingQuantityPriceDisplayMode, priceAndQuantityDisplayModeOptions.GetItemByValue((int)PriceAndQuantityDisplayMode), priceAndQuantityDisplayModeOptions) { Text = loc._("Quantity / Price display", null, Language.T), Relation = isOrderToggleConditions });

                return settings;
            }
            set
            {
                // Every key is optional, and a missing key leaves the current value. Colors are
                // only collected here and applied at the end by ChangePairColors.
                var pairColors = new Dictionary<string, PairColor>();
                var sh = new SettingsHolder(value);

                if (sh.TryGetValue(Strings.SettingDisplayMode, out SettingItem si))
                {
                    // Assigning through the private setter does not recompute visibility by
                    // itself, so updateVisibility is called explicitly.
                    DisplayMode = (PositionInfoDisplayMode)((SelectItem)si.Value).Value;
                    updateVisibility();
                }
                if (sh.TryGetValue(Strings.SettingPlacementMode, out si))
                {
                    PlacementMode = (PositionInfoPlacementMode)((SelectItem)si.Value).Value;
                }

                if (sh.TryGetValue(Strings.SettingsLabelFont, out si))
                {
                    if (si.Value is Font font)
                    {
                        items.ForEach(a => a.LabelFont = font);
                    }
                }
                if (sh.TryGetValue(Strings.SettingsValueFont, out si))
                {
                    if (si.Value is Font font)
                    {
                        items.ForEach(a => a.ValueFont = font);
                        // The value font also goes to both order blocks. The label font goes only
                        // to cells.
                        ordersBuyInfo.Font = font;
                        ordersSellInfo.Font = font;
                    }
                }

                if (sh.TryGetValue(Strings.SettingBuyColor, out si))
                    pairColors.Add(Strings.SettingBuyColor, (PairColor)si.Value);
                if (sh.TryGetValue(Strings.SettingSellColor, out si))
                    pairColors.Add(Strings.SettingSellColor, (PairColor)si.Value);
                if (sh.TryGetValue(Strings.SettingProfitColor, out si))
                    pairColors.Add(Strings.SettingProfitColor, (PairColor)si.Value);
                if (sh.TryGetValue(Strings.SettingLossColor, out si))
                    pairColors.Add(Strings.SettingLossColor, (PairColor)si.Value);
               
                if (sh.TryGetValue(Strings.SettingOrderToggle, out si))
                {
                    ShowOrdersInfo = (bool)si.Value;
                }

                // The whole settings list is passed on, so order blocks and cells each pick out
                // their own keys.
                ordersBuyInfo.Settings = value;
                ordersSellInfo.Settings = value;
                foreach (PositionInfoItem itemInfo in items)
                {
                    itemInfo.Settings = value;
                }

                // Within this setter the unit selectors run after the per-cell settings, so they
                // are the last steps to set which P/L cell each slot shows.
                if (sh.TryGetValue(Strings.SettingUnitType, out si) && si.Value is SelectItem mode)
                {
                    ChangeType((PositionInfoTypeEnum)mode.Value, pnlCurrencyItems);
                }
                if (sh.TryGetValue(Strings.SettingSecondUnitType, out si) && si.Value is SelectItem mode1)
                {
                    ChangeType((PositionInfoTypeEnum)mode1.Value, pnlTicksItems);
                }
                if (sh.TryGetValue(Strings.SettingShowLabel, out si))
                {
                    var value1 = si.Value;
                    if (value1 is bool)
                    {
                        var showLabel = (bool)value1;
                        items.ForEach(a => a.ShowLabel = showLabel);
                    }
                }
                if (sh.TryGetValue(Strings.SettingShowUnit, out si))
                {
                    var value1 = si.Value;
                    if (value1 is bool)
                    {
                        var showUnit = (bool)value1;
                        items.ForEach(a => a.ShowUnit = showUnit);
                    }
                }
                if (sh.TryGetValue(Strings.SettingShowOrderLiquidationPrice, out si))
                {
                    var value1 = si.Value;
                    if (value1 is bool)
                    {
                        var liquidationPriceVisible = (bool)value1;
                        ShowLiquidationPrice = liquidationPriceVisible;
                    }
                }
                // Applied after ChangeMode has run on account or instrument changes. This setter
                // does not re-run the netting adjustments.
                if (sh.TryGetValue(Strings.SettingQuantityPriceDisplayMode, out si))
                {
                    var displayMode = si.Value as SelectItem;
                    if (displayMode != null)
                        PriceAndQuantityDisplayMode = (PositionInfoPriceAndQuantityDisplayMode)displayMode.Value;
                }
                ChangePairColors(pairColors);
            }
        }

        /// <summary>
        /// Re-runs ChangeMode whenever the subscribed account reports an update, because its
        /// netting type may have changed.
        /// </summary>
        private void onUpdate(Account accoun)
        {
            if (account != null)
            {
                ChangeMode();
            }
        }

        private void OnNewQuote(Symbol symbol, Quote quote)
        {

        }


        /// <summary>
        /// Matches a visible cell of a P/L type. It is used to find the first slot's current unit.
        /// </summary>
        private bool IsVisibleTypeFilter(PositionInfoItem item)
        {
            return pnlTypes.Contains(item.Type) && item.Visible;
        }

        /// <summary>
        /// Same test as IsVisibleTypeFilter, used to find the second slot's current unit.
        /// </summary>
        private bool IsVisibleTypeFilterForSecond(PositionInfoItem item)
        {
            return pnlTypes.Contains(item.Type) && item.Visible;
        }

        #endregion

    }
}
