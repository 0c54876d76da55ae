/*
 * Keeps the orders, positions and stop-loss/take-profit levels of one account and symbol as
 * VisibleObject instances keyed by tick-rounded price, paints them row by row on the ladder, and
 * lets the user drag them with the mouse. Core order, order-history, local-order and position
 * events feed AddOrder, RemoveOrder, Add and Remove. Those keep three maps consistent with each
 * other: objects by price, objects by id, and prices by id, and most changes run under a lock on
 * the by-price map. The mouse handlers share hover, pending-press and drag state: a left press
 * records a price, a move to another row starts a drag through StartDrag, and later moves and
 * scroll events shift the dragged group. The drag ends on mouse up, Escape, leave or CancelDrag.
 * When OwnerRenderer is set, SL/TP levels are stored in it and dragged-child shifting is mirrored
 * there, while TickAsync periodically recomputes the total remaining volume shown for the column.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    /// <summary>
    /// Represents an abstract base class for scalper columns that display trading objects
    /// (orders with their stop loss and take profit levels) at their prices.
    /// </summary>
    /// <remarks>Derived classes must implement <see cref="IsSupportedObject"/> to define which trading objects
    /// are shown by the column.</remarks>
    internal abstract partial class TradingObjectsRendererBase : ScalperColumnRenderer, IShowInSpread, ITradingObjectsRenderer
    {
        #region Constants

        private const int DragScrollMargin = 2;

        #endregion

        #region Fields

        // Владелец визуального блока.
        public TradingObjectsRendererBase OwnerRenderer;

        /// <summary>
        /// Price row where the left button went down, or NaN when no press is pending.
        /// ProcessMouseDown and StartDrag set it. Mouse up, mouse leave, CancelDrag and a click
        /// that opens the settings block reset it to NaN. While it is set, moving onto another row
        /// over a hovered object starts a drag.
        /// </summary>
        private double _mouseDownPrice;
        /// <summary>
        /// Last cursor position inside the column; OnScrolled uses its Y to find the row under the
        /// cursor while the ladder scrolls during a drag.
        /// </summary>
        private Point _mouseLocation;
        /// <summary>
        /// Object (possibly a combined slot value) under the cursor. Draw paints it after
        /// everything else, and ProcessMouseMove asks it for the object to drag.
        /// </summary>
        private VisibleObject _hoveredObject;
        /// <summary>
        /// Rounded price of the row that holds _hoveredObject; StartDrag takes it as the drag start
        /// price.
        /// </summary>
        private double _hoveredPrice;
        /// <summary>
        /// Price of the row under the cursor, or NaN outside the column. Add and Remove compare it
        /// with the changed slot to move the hover onto the slot's new value.
        /// </summary>
        private double _mousePrice;
        /// <summary>
        /// Object being dragged. StartDrag takes it out of _visibleObjectsByPrice unless it is Fake
        /// and ungrouped, and Draw paints it at CurrentDraggedPrice.
        /// </summary>
        private VisibleObject _draggedObject;

        /// <summary>
        /// Only read by SourceTitle.
        /// </summary>
        private readonly IGetOrderParameters _getOrderParameters;
        /// <summary>
        /// While this block is Visible, the mouse handlers return false without acting and
        /// ResizeTempDisabled reports true; ProcessMouseClick opens it for a clicked sub-object.
        /// </summary>
        private readonly Level2VisualizationSettingsBlock _level2VisualizationSettingsBlock;

        /// <summary>
        /// One entry per rounded price. When a second object arrives at an occupied price, the
        /// stored value becomes the existing entry's 낿 result, and the key is dropped if that
        /// result is null.
        /// </summary>
        protected readonly ConcurrentDictionary<double, VisibleObject> _visibleObjectsByPrice;

        /// <summary>
        /// Id to object, filled only for objects with a non-empty Id; paired with _pricesById so an
        /// object can be found and removed without scanning every price.
        /// </summary>
        private readonly ConcurrentDictionary<string, VisibleObject> _visibleObjectsById;
        /// <summary>
        /// Id to the rounded price under which the object sits in _visibleObjectsByPrice; Remove
        /// falls back to it when the caller's price no longer matches.
        /// </summary>
        private readonly ConcurrentDictionary<string, double> _pricesById;

        /// <summary>
        /// Optional callback run after order and position changes; calls go through ?. so a null
        /// callback is allowed.
        /// </summary>
        private readonly Action _clearCache;

        /// <summary>
        /// Children of the dragged object, keyed by their current drag price. ShiftDraggedObjects
        /// replaces the whole map, and a drop or CancelDrag clears it here and in OwnerRenderer.
        /// </summary>
        private ConcurrentDictionary<double, VisibleObject> _draggedObjectsByPrice;

        /// <summary>
        /// Set when a right or middle click on a hovered object was handled; the next
        /// ProcessMouseUp returns true once and resets it.
        /// </summary>
        private bool _clickHandled;

        /// <summary>
        /// Recoloured in OnThemeChanged only when set; buy and sell get a tinted background from
        /// the theme.
        /// </summary>
        internal HighlightArea BuyHighlight;
        internal HighlightArea SellHighlight;
        internal HighlightArea SpreadHighlight;

        /// <summary>
        /// Refreshed by TickAsync from the remaining quantity of matching orders; TotalValue and
        /// TotalText expose it.
        /// </summary>
        public double TotalVolume;
        public string TotalVolumeText;

        /// <summary>
        /// Counts TickAsync calls so the volume is recomputed only on every 11th call.
        /// </summary>
        private int _tickCounter;

        internal readonly ITradingObjectsRendererParent ParentRenderer;

        #endregion

        #region Properties

        /// <summary>
        /// Filter applied by AddOrder, OnPositionAdded and IsMatchingOrder; it decides which orders
        /// and positions this column keeps.
        /// </summary>
        protected abstract bool IsSupportedObject(ITradingObject tradingObject);

        public Symbol Symbol => Level2Model.Symbol;

        // Разрешаем выставлять SL/TP в View (чекбокс в настройках)
        public bool AllowNewSLTP => GeneralSettings.AllowNewSLTP;

        /// <inheritdoc />
        public override bool ResizeTempDisabled => _level2VisualizationSettingsBlock.Visible;

        /// <summary>
        /// Get a value indicating whether mouse trading is enabled.
        /// </summary>
        /// <value>
        /// <c>true</c> if mouse trading is on; otherwise, <c>false</c>.
        /// </value>
        public bool IsMouseTraidingOn
        {
            // Gives false for dark-pool symbols, when DomModel locks mouse trading, when sending
            // an order is not allowed, or when any step throws.
            get
            {
                try
                {
                    // Dark-pool symbols never allow mouse trading here, whatever the account
                    // permissions.
                    if (Level2Model?.Symbol?.SymbolType == SymbolType.DarkPool)
                        return false;
                    // Asks whether an order may be sent for the ladder's current account and
                    // symbol; only the Allowed status counts as on.
                    var status = TradingOperations.IsAllowed(TradingOperation.SendOrder, new TradingOperationParameters
                    {
                        Account = Level2Model.Account,
                        Symbol = Level2Model.Symbol
                    });
                    return !DomModel.IsMouseTradingLocked && status.Status == TradingOperationStatus.Allowed;
                }
                catch (Exception ex)
                {
                    // A failure, for example a missing Level2Model, is logged and treated as
                    // trading off so that no drag cursor or drag is offered.
                    Core.Instance.Loggers.Log(ex);
                    return false;
                }
            } 
        }

        public string SourceTitle => _getOrderParameters.SendingSource;

        public override double TotalValue => TotalVolume;

        public override string TotalText => TotalVolumeText;

        /// <summary>
        /// The as-cast gives null when DomModel holds a calculator of another type.
        /// </summary>
        public PositionInQueueCalculator PositionInQueueCalculator => DomModel.PositionInQueueCalculator as PositionInQueueCalculator;

        internal PositionInQueueDisplayingType PositionInQueueDisplayingType => DomModel.PositionInQueueDisplayingType;
    
        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the renderer.
        /// </summary>
        public TradingObjectsRendererBase(ScalperGeneralSettings settings, DOMDataModelBase dataModel, IGetOrderParameters getOrderParameters, Level2VisualizationSettingsBlock level2VisualizationSettingsBlock, IModifierKeys modifier, Action clearCache, ITradingObjectsRendererParent parent) : base(settings, dataModel, modifier)
        {
            // Запрещаем изменять цвет и выравнивание шрифта.
            AllowCustomizeForeColor = false;
            // Foreground colour and alignment stay fixed for this column; only the font may be
            // changed by the user.
            AllowCustomizeContentAligment = false;

            AllowCustomizeFont = true;
		
            _clearCache = clearCache;

            _getOrderParameters = getOrderParameters;
            _level2VisualizationSettingsBlock = level2VisualizationSettingsBlock;
        
            ParentRenderer = parent;

            // The base column's best bid/ask, spread, last-trade and value highlighting is
            // switched off for this column.
            IsSupportedHighlightingBestAsk = false;
            IsSupportedHighlightingBestBid = false;
            IsSupportedHighlightingSpread = false;
            IsSupportedHighlightingLastTrade = false;
            IsSupportedValueVisualisationSettings = false;

            // NaN marks no row under the cursor and no pending press; the mouse code tests these
            // with double.IsNaN.
            _mousePrice = double.NaN;
            _mouseDownPrice = double.NaN;

            // Объекты торговли, например PL/SL/TP/TS
            _visibleObjectsByPrice = new ConcurrentDictionary<double, VisibleObject>();

            // Only objects with a non-empty Id are entered in this map and in _pricesById.
            _visibleObjectsById = new ConcurrentDictionary<string, VisibleObject>();
            _pricesById = new ConcurrentDictionary<string, double>();

            // Перетаскиваемые объекты.
            _draggedObjectsByPrice = new ConcurrentDictionary<double, VisibleObject>();

            // События добавления и удаления трейдинг объекта.
            Core.Instance.OrderAdded += OnOrderAdded;
            // These subscriptions are removed in Dispose; a handler added here and not removed
            // there would keep this renderer alive on Core.Instance.
            Core.Instance.OrderRemoved += OnOrderRemoved;
            Core.Instance.OrdersHistoryAdded += OnOrderHistoryAdded;
            Core.Instance.LocalOrders.Updated += OnLocalOrderUpdated;
            Core.Instance.PositionAdded += OnPositionAdded;
            Core.Instance.PositionRemoved += OnPositionRemoved;
            // Прокрутка шкалы.
            DomModel.Scrolled += OnScrolled;
        }

        #endregion

        #region Event

        /// <summary>
        /// Core order additions and updates go through AddOrder, which filters by account, symbol
        /// and IsSupportedObject.
        /// </summary>
        private void OnOrderAdded(Order order)
        {
            AddOrder(order);
        }

        /// <summary>
        /// No filter is needed here: RemoveOrder only looks ids up, so an order this column never
        /// stored is simply not found.
        /// </summary>
        private void OnOrderRemoved(Order order)
        {
            RemoveOrder(order);
        }

        // A position stands at its open price (a changed position is announced again and its tool made anew).
        private void OnPositionAdded(Position position)
        {
            // Ignores positions of another account or symbol and those the derived column does not
            // support.
            if (Level2Model.Account != position.Account || !Level2Model.Symbol.IsSameAs(position.Symbol) || !IsSupportedObject(position))
                return;

            Add(position);
            _clearCache?.Invoke();
        }

        /// <summary>
        /// Not filtered: Remove looks the position up by Id and returns when this column never
        /// stored it.
        /// </summary>
        private void OnPositionRemoved(Position position)
        {
            Remove(position);
            _clearCache?.Invoke();
        }

        /// <summary>
        /// A Removed lifecycle drops the local order; any other lifecycle goes through AddOrder,
        /// which rebuilds its object at the current price.
        /// </summary>
        private void OnLocalOrderUpdated(object sender, LocalOrders.LocalOrderEventArgs args)
        {
            if (args.Lifecycle == EntityLifecycle.Removed)
            {
                RemoveOrder(args.LocalOrder);
                return;
            }

            AddOrder(args.LocalOrder);
        }

        /// <summary>
        /// Removes SL or TP entries whose level number is index or higher, so levels that vanished
        /// from the order disappear. With index 0 the unnumbered level-0 entry goes too. Example:
        /// index 1 keeps the unnumbered entry, then removes the entries numbered 1, 2 and onward
        /// until one is missing.
        /// </summary>
        private void RemoveOutdatedSlTp(IOrder order, VisibleObject visibleObject, bool isStopLoss, int index = 0)
        {
            // Index 0 means the order has no levels of this kind left, so the unnumbered level-0
            // key is removed as well.
            if (index == 0)
            {
                (OwnerRenderer ?? this).RemoveSlTp($"{order.Id}{ScalperStrings.Separator()}{(isStopLoss ? ScalperStrings.StopLossKey() : ScalperStrings.TakeProfitKey())}", visibleObject);
            }
            // Увеличиваем индекс на 1, предотвращая использование начального индекса 0.
            int newIndex = Math.Max(index, 1);
            // Stops at the first number with no entry, so an entry after a gap in the numbering
            // stays.
            while ((OwnerRenderer ?? this).RemoveSlTp($"{order.Id}{ScalperStrings.Separator()}{(isStopLoss ? ScalperStrings.StopLossKey() : ScalperStrings.TakeProfitKey())}{newIndex}", visibleObject))
                newIndex++;
        }

        /// <summary>
        /// Only history of this ladder's account and symbol is used, and only a Filled status of a
        /// tracked id acts.
        /// </summary>
        private void OnOrderHistoryAdded(OrderHistory orderHistory)
        {
            if (Level2Model.Account != orderHistory.Account)
                return;

            if (!Level2Model.Symbol.IsSameAs(orderHistory.Symbol))
                return;

            if (_visibleObjectsById.TryGetValue(orderHistory.Id, out var visibleObject) &&
                orderHistory.Status == OrderStatus.Filled)
            {
                // The filled object's pending drag price is cleared before 낒 is called on it as a
                // draggable object.
                visibleObject.CurrentDraggedPrice = double.NaN;

                ((IDraggableObject)visibleObject).낒();
            }
        }

        /// <summary>
        /// Puts one SL or TP level of an order into this renderer and links it to the order's
        /// object. The id is order.Id plus the stop-loss or take-profit suffix, plus the level
        /// number for levels above 0. Example: level 2 gives order.Id + suffix + "2", and level 0
        /// has no number.
        /// </summary>
        private void AddSlTp(IOrder order, VisibleObject visibleObject, double price, bool isStopLoss, int level)
        {
            string levelText = level == 0 ? string.Empty : level.ToString();
            string sltpOrderId = isStopLoss ? order.Id + ScalperStrings.StopLossSuffix() + levelText : order.Id + ScalperStrings.TakeProfitSuffix() + levelText;
            // When an object with that id already sits at a stored price, it is taken out of that
            // slot, its drag price is cleared, and it is linked to the order's object as both a
            // linked object and a child.
            if (_visibleObjectsById.TryGetValue(sltpOrderId, out var curVisibleObject) && !string.IsNullOrEmpty(curVisibleObject.Id)
                && _pricesById.TryGetValue(curVisibleObject.Id, out var oldPrice))
            {
                Remove(oldPrice, curVisibleObject);
                curVisibleObject.CurrentDraggedPrice = double.NaN;
                ((IDraggableObject)curVisibleObject).낒();
                visibleObject.LinkedObjects.Add(curVisibleObject);
                visibleObject.ChildObjects.Add(curVisibleObject);
                curVisibleObject.LinkedObjects.Add(visibleObject);
            }
            else
            {
                // Otherwise a new TP or SL object is built with a null parent and the level,
                // stored at price, and linked both ways to the order's object.
                VisibleObject newVisibleObject = !isStopLoss ? new TakeProfitVisibleObject(null, order, this, level) : new StopLossVisibleObject(null, order, this, level);
                Add(price, newVisibleObject);
                visibleObject.LinkedObjects.Add(newVisibleObject);
                visibleObject.ChildObjects.Add(newVisibleObject);
                newVisibleObject.LinkedObjects.Add(visibleObject);
            }
        }

        /// <summary>
        /// Removes the entry for one SL/TP id and unlinks it from visibleObject. It returns true
        /// only when the entry had a stored price, so RemoveOutdatedSlTp can loop on it.
        /// </summary>
        private bool RemoveSlTp(string sltpOrderId, VisibleObject visibleObject)
        {
            if (_visibleObjectsById.TryGetValue(sltpOrderId, out var curVisibleObject) && !string.IsNullOrEmpty(curVisibleObject.Id)
                && _pricesById.TryGetValue(curVisibleObject.Id, out var oldPrice))
            {
                Remove(oldPrice, curVisibleObject);
                visibleObject.LinkedObjects.Remove(curVisibleObject);
                visibleObject.ChildObjects.Remove(curVisibleObject);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Builds or rebuilds the objects of one order. An order with a PositionId is stored as a
        /// child of its position. Any other order is stored on its own, and its stop-loss and
        /// take-profit levels are placed around a reference price. An order is skipped when it
        /// belongs to another account or symbol, is unsupported, or names a position that Core
        /// cannot find.
        /// </summary>
        private void AddOrder(IOrder order)
        {
            if (Level2Model.Account != order.Account)
                return;

            if (!Level2Model.Symbol.IsSameAs(order.Symbol))
                return;
        
            if (!IsSupportedObject(order))
                return;

            if (!string.IsNullOrEmpty(order.PositionId))
            {
                // The position is looked up on the order's connection; when it is not found, the
                // order is not shown and the cache is not cleared.
                var position = Core.Instance.GetPositionById(order.PositionId, order.ConnectionId);
                if (position == null)
                    return;

                Add(order, position);
            }
            else
            {
                // Добавляем TradingObject для каждой цены
                var visibleObject = Add(order);
                if (visibleObject == null)
                    return;

                // The reference price used for relative SL/TP offsets is the order price, or the
                // trigger price for stop and stop-limit types.
                double price = order.Price;
                var orderType = Core.Instance.GetOrderType(order.OrderTypeId, order.ConnectionId);
                var isStopPriceOrder = orderType != null && (orderType.Behavior == OrderTypeBehavior.Stop || orderType.Behavior == OrderTypeBehavior.StopLimit);
                if (isStopPriceOrder)
                {
                    price = order.TriggerPrice;
                }

                // With no usable price, the symbol's Last is used; when Last is also NaN, a buy
                // uses Bid and a sell uses Ask.
                if (double.IsNaN(price))
                {
                    price = order.Symbol.Last;

                    // Последней цены сделки не было, берем Bid/Ask
                    if (double.IsNaN(price))
                    {
                        price = order.Side == Side.Buy ? order.Symbol.Bid : order.Symbol.Ask;
                    }
                }

                // StopLoss only tells whether levels exist; the loop reads every entry of
                // StopLossItems, whose index becomes the level number.
                var stopLoss = order.StopLoss;
                if (stopLoss != null)
                {
                    for (int i = 0; i < order.StopLossItems.Length; i++)
                    {
                        stopLoss = order.StopLossItems[i];
                        double stopLossPrice;
                        if (stopLoss.PriceMeasurement == PriceMeasurement.Absolute)
                        {
                            stopLossPrice = stopLoss.Price;
                        }
                        else
                        {
                            // A relative stop is placed against the trade: for a buy the offset is
                            // negated, so a stop of 5 asks CalculatePrice(price, -5), and for a
                            // sell it asks CalculatePrice(price, 5).
                            int direction = order.Side == Side.Buy ? -1 : 1;
                            stopLossPrice = order.Symbol.CalculatePrice(price, direction * stopLoss.Price);
                        }
                        (OwnerRenderer ?? this).AddSlTp(order, visibleObject, stopLossPrice, true, i);
                    }
                    // After levels 0..N-1 are placed, numbered entries from N upward are removed;
                    // for example, going from three levels to one removes levels 1 and 2.
                    RemoveOutdatedSlTp(order, visibleObject, true, order.StopLossItems.Length);
                }
                else
                {
                    // No stop loss at all, so every stop-loss level, including the unnumbered one,
                    // is removed.
                    RemoveOutdatedSlTp(order, visibleObject, true, 0);
                }

                var takeProfit = order.TakeProfit;
                if (takeProfit != null)
                {
                    for (int i = 0; i < order.TakeProfitItems.Length; i++)
                    {
                        takeProfit = order.TakeProfitItems[i];
                        double takeProfitPrice;
                        if (takeProfit.PriceMeasurement == PriceMeasurement.Absolute)
                        {
                            takeProfitPrice = takeProfit.Price;
                        }
                        else
                        {
                            // Take profit uses the opposite sign to stop loss: a buy with offset 5
                            // asks CalculatePrice(price, 5), and a sell asks for -5.
                            int direction = order.Side == Side.Buy ? 1 : -1;
                            takeProfitPrice = order.Symbol.CalculatePrice(price, direction * takeProfit.Price);
                        }
                        (OwnerRenderer ?? this).AddSlTp(order, visibleObject, takeProfitPrice, false, i);
                    }
                    RemoveOutdatedSlTp(order, visibleObject, false, order.TakeProfitItems.Length);
                }
                else
                {
                    RemoveOutdatedSlTp(order, visibleObject, false, 0);
                }
            }
        
            // Reached after both the position branch and the standalone-order branch.
            _clearCache?.Invoke();
        }

        /// <summary>
        /// Removes everything tied to one order. It first drops the unnumbered TP, SL and caller
        /// entries. It then cancels a drag or drops the hover that refers to any of those ids,
        /// removes numbered SL and TP levels from 1 upward, and finally removes the order object
        /// with its children.
        /// </summary>
        private void RemoveOrder(IOrder order)
        {
            string tpKey = order.Id + ScalperStrings.TakeProfitSuffix();
            string slKey = order.Id + ScalperStrings.StopLossSuffix();
            string callerKey = order.Id + ScalperStrings.CallerSuffix();

            int index;
            if (_visibleObjectsById.TryGetValue(tpKey, out var visibleObject) &&
                !string.IsNullOrEmpty(visibleObject.Id) &&
                _pricesById.TryGetValue(visibleObject.Id, out var price))
            {
                Remove(price, visibleObject);
            }
            if (_visibleObjectsById.TryGetValue(slKey, out visibleObject) &&
                !string.IsNullOrEmpty(visibleObject.Id) &&
                _pricesById.TryGetValue(visibleObject.Id, out price))
            {
                Remove(price, visibleObject);
            }
            if (_visibleObjectsById.TryGetValue(callerKey, out visibleObject) &&
                !string.IsNullOrEmpty(visibleObject.Id) &&
                _pricesById.TryGetValue(visibleObject.Id, out price))
            {
                Remove(price, visibleObject);
            }

            // The drag is cancelled before the object is removed, so the drop cannot act on an
            // order that is gone.
            if (_draggedObject != null)
            {
                if (_draggedObject.Id == order.Id || _draggedObject.Id == tpKey || _draggedObject.Id == slKey || _draggedObject.Id == callerKey)
                    CancelDrag();
            }

            // The hover is cleared without calling the hover-off hook, since the object is being
            // removed.
            if (_hoveredObject != null)
            {
                if (_hoveredObject.Id == order.Id || _hoveredObject.Id == tpKey || _hoveredObject.Id == slKey || _hoveredObject.Id == callerKey)
                    _hoveredObject = null;
            }

            // Numbered keys start at 1 because level 0 uses the unnumbered key handled above; each
            // loop ends at the first missing number.
            index = 1;
            while (_visibleObjectsById.TryGetValue(slKey + index, out visibleObject) && !string.IsNullOrEmpty(visibleObject.Id) &&
                   _pricesById.TryGetValue(visibleObject.Id, out price))
            {
                Remove(price, visibleObject);
                index++;
            }
            index = 1;
            while (_visibleObjectsById.TryGetValue(tpKey + index, out visibleObject) && !string.IsNullOrEmpty(visibleObject.Id) &&
                   _pricesById.TryGetValue(visibleObject.Id, out price))
            {
                Remove(price, visibleObject);
                index++;
            }

            // Remove(ITradingObject) also disposes the children it finds, here or in
            // OwnerRenderer.
            Remove(order);
            _clearCache?.Invoke();
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Paints each visible row. For row i it builds the row rectangle and looks up the price
        /// IndexToPrice(i). It paints the stored object unless that object is hovered, then any
        /// dragged child at that price, then the dragged object when its drag price is this row.
        /// The hovered object is painted last so that it sits on top.
        /// </summary>
        public override void Draw(Graphics gr)
        {
            if (!Visible)
                return;

            // Clipping keeps objects that are wider than the column inside it; ResetClip at the
            // end restores the graphics state.
            gr.SetClip(Rectangle);

            base.Draw(gr);

            // Initialize the font to use for rendering text.
            var font = ContentFont ?? GeneralSettings.MainTextFont;

            // One set of painting variables in Default mode is shared by every object painted in
            // this pass.
            var paintingVariables = new VisibleObjectPaintingVariables
            {
                낒냶냧 = VisibleObjectPaintingMode.Default
            };

            // Visual object on which the mouse is hovering. Drawn here so that it is the last to be drawn
            Rectangle visualObjectRectangle = Rectangle.Empty;

            for (int i = 0; i < Level2Model.Items.Count; i++)
            {
                int y = DomModel.IndexToPixel(Rectangle.Top, i);
                // A non-default ColumnOffset shrinks the rectangle by 1 px on each side. Example:
                // X 100 and Width 80 give X 101 and width 78, and otherwise X 100 and width 79.
                // Starting at y+1 with Tick_HeightPixel-2 leaves a 1 px gap above and below each
                // row.
                bool isShrink = ColumnOffset != default;
                Rectangle rectangle = new Rectangle(isShrink ? Rectangle.X + 1 : Rectangle.X,
                                                    y + 1,
                                                    isShrink ? Rectangle.Width - 2 : Rectangle.Width - 1,
                                                    Level2Model.Tick_HeightPixel - 2);

                // Lookups are exact double matches, so they find objects only because Add stores
                // keys rounded to the same tick grid.
                double kp = DomModel.IndexToPrice(i);
                if (_visibleObjectsByPrice.TryGetValue(kp, out var visibleObject))
                {
                    // The hovered object is not painted here; only its rectangle is kept so that
                    // it can be painted on top after the loop.
                    if (visibleObject != _hoveredObject)
                    {
                        visibleObject.TextFont = font;
                        visibleObject.낿(gr, rectangle, paintingVariables);
                    }
                    else
                    {
                        visualObjectRectangle = rectangle;
                    }
                }

                // Children moved out of the normal map by a drag are painted from
                // _draggedObjectsByPrice at their shifted prices.
                if (_draggedObjectsByPrice.TryGetValue(kp, out visibleObject))
                {
                    visibleObject.TextFont = font;
                    visibleObject.낿(gr, rectangle, paintingVariables);
                }

                // отображаем позицию под курсором всегда, вне зависимости от того над каким объектом находится курсор
                if (_draggedObject != null && !double.IsNaN(_draggedObject.CurrentDraggedPrice) && _draggedObject.CurrentDraggedPrice == kp)
                {
                    _draggedObject.TextFont = font;
                    _draggedObject.낿(gr, rectangle, paintingVariables);
                }
            }

            // This object is drawn at the end to ensure it is drawn last.
            if (_hoveredObject != null && !visualObjectRectangle.IsEmpty)
            {
                // When the hovered object's row is scrolled out of view, its rectangle stays empty
                // and it is not painted.
                _hoveredObject.TextFont = font;
                _hoveredObject.낿(gr, visualObjectRectangle, paintingVariables);
            }

            gr.ResetClip();
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // The content font is reset to a 10-pixel font on every theme change.
            ContentFont = new Font(ScalperStrings.FontFamilyName(), 10, GraphicsUnit.Pixel);

            if (BuyHighlight != null)
            {
                // An alpha of 25 out of 255 gives the buy and sell backgrounds roughly 10% opacity
                // of the theme's buy or sell colour.
                BuyHighlight.BackColor = Color.FromArgb(25, Application.Instance.Themes.SelectedTheme.BuyColor);
                BuyHighlight.TextColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
                BuyHighlight.Color = Application.Instance.Themes.SelectedTheme.InfoColor;
                BuyHighlight.ForeColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
            }
            if (SellHighlight != null)
            {
                SellHighlight.BackColor = Color.FromArgb(25, Application.Instance.Themes.SelectedTheme.SellColor);
                SellHighlight.TextColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
                SellHighlight.Color = Application.Instance.Themes.SelectedTheme.InfoColor;
                SellHighlight.ForeColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
            }

            // Only objects stored in the by-price map are told of the theme change.
            foreach (var visibleObject in _visibleObjectsByPrice.Values)
            {
                visibleObject.OnThemeChanged();
            }
        }

        /// <summary>
        /// Shows a hand while a drag is active, or over a hovered object that allows dragging when
        /// mouse trading is on; otherwise it uses the base cursor.
        /// </summary>
        public override NativeCursors GetCursor(Point location)
        {
            if (!Rectangle.Contains(location))
            {
                return base.GetCursor(location);
            }
            else if (_draggedObject != null)
            {
                // We were dragging orders. So we show the hand.
                return NativeCursors.Hand;
            }
            else if (IsMouseTraidingOn &&
                     _hoveredObject != null &&
                     _hoveredObject.AllowDrag)
            {
                return NativeCursors.Hand;
            }

            return base.GetCursor(location);
        }

        /// Сбрасывает активное состояние.
        public void Clear()
        {
            // The drag is cancelled first, so its state is reset before the maps are emptied; a
            // failure is logged rather than thrown.
            try
            {
                CancelDrag();
                _visibleObjectsByPrice.Clear();
                _visibleObjectsById.Clear();
                _pricesById.Clear();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Feeds every current order and local order of this symbol and account through AddOrder,
        /// then every position through OnPositionAdded, which filters them. Ids that are already
        /// stored are rebuilt rather than duplicated.
        /// </summary>
        public void Reload()
        {
            try
            {
                foreach (var order in Core.Instance.GetOrdersAndLocalOrders().Where(order => IsSameSymbolAndAccount(order)))
                {
                    AddOrder(order);
                }
                foreach (var position in Core.Instance.Positions)
                {
                    OnPositionAdded(position);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Добавляет ордер или позицию в визуальное дерево.
        /// </summary>
        /// <param name="order">Объект ордера или позиции.</param>
        /// <param name="parent">Родительский объект.</param>
        /// <returns>Возвращает визуальное дерево <see cref="VisibleObject"/>.</returns>
        private VisibleObject Add(ITradingObject order, ITradingObject parent = null)
        {
            // Stores a trading object and returns its object, or null when none could be made. An
            // id that is already stored is rebuilt from the current state, and a drag on it is
            // cancelled first.
            lock (_visibleObjectsByPrice)
            {
                // Проверяем наличие объекта в ConcurrentDictionary
                if (!_visibleObjectsById.TryGetValue(order.Id, out var visibleObject))
                {
                    // Create may give null, and then nothing is stored and null is returned.
                    visibleObject = VisibleObject.Create(order, parent, this);
                    if (visibleObject == null) return null;
                }
                else
                {
                    // Отменяем перетаскивание, если перетаскивался этот объект
                    if (_draggedObject != null)
                    {
                        // A combined drag object has no Id, so its grouped members are searched
                        // for the id being rebuilt.
                        if (!string.IsNullOrEmpty(_draggedObject.Id))
                        {
                            if (_draggedObject.Id == visibleObject.Id)
                            {
                                CancelDrag();
                            }
                        }
                        else if (GroupItems(_draggedObject) is { } collection && collection.Any(i => i.Id == visibleObject.Id))
                        {
                            CancelDrag();
                        }
                    }
                
                    // Получаем цену визуального объекта и, если найдена, обновляет цены
                    if (!string.IsNullOrEmpty(visibleObject.Id) && _pricesById.TryGetValue(visibleObject.Id, out double price))
                    {
                        // The old object and each child with a stored price leave their slots, and
                        // a fresh object is created so that price and children match the current
                        // order or position. An existing object with no stored price is reused as
                        // it is.
                        Remove(price, visibleObject);
                    
                        // Поочередно удаляем из ConcurrentDictionary кэшированный объект
                        foreach (var child in visibleObject.ChildObjects)
                        {
                            if (_pricesById.TryGetValue(child.Id, out double childPrice))
                            {
                                Remove(childPrice, child);
                            }
                        }
                    
                        visibleObject = VisibleObject.Create(order, parent, this);
                    }
                }

                if (visibleObject == null) return null;
            
                // ValidPrice gives the unrounded price; Add(price, ...) rounds it to the tick
                // grid.
                double price2 = visibleObject.ValidPrice;

                Add(price2, visibleObject);

                return visibleObject;
            }
        }

        /// <summary>
        /// Adds the specified visual object to the cache using the specified price.
        /// </summary>
        /// <param name="price">The price to associate with the visual object.</param>
        /// <param name="visibleObject">The visual object to be cached.</param>
        public void Add(double price, VisibleObject visibleObject)
        {
            // Stores an object at a price. It rounds the price to the symbol tick, or to the
            // custom tick when one is set, and records the id maps for a non-empty Id. It then
            // merges the object into the price slot and moves the hover when the slot under the
            // cursor changed.
            lock (_visibleObjectsByPrice)
            {
                // Rounding makes every price on the same tick share one dictionary key, which Draw
                // and the mouse code rely on for exact lookups.
                price = Level2Model.Symbol.RoundPriceToTickSize(price, DomModel.CustomTickSize);
                if (!string.IsNullOrEmpty(visibleObject.Id))
                {
                    // A repeated id overwrites its map entries, so the id follows its newest
                    // price.
                    _visibleObjectsById[visibleObject.Id] = visibleObject;

                    // Maintains a dictionary that maps object IDs to their corresponding prices, allowing for efficient
                    // price lookups without iterating through all loaded objects.
                    _pricesById[visibleObject.Id] = price;
                }

                // Проверяем наличие объекта в ConcurrentDictionary
                if (!_visibleObjectsByPrice.TryGetValue(price, out var price2))
                {
                    // price2 is reused here to hold the slot's resulting object, not a price.
                    _visibleObjectsByPrice[price] = visibleObject;
                    price2 = visibleObject;
                }
                else
                {
                    // With an occupied slot, the stored value becomes the existing entry's 낿
                    // result with the new object; a null result drops the slot.
                    price2 = price2.낿(visibleObject);
                    if (price2 != null)
                    {
                        _visibleObjectsByPrice[price] = price2;
                    }
                    else
                    {
                        _visibleObjectsByPrice.TryRemove(price, out _);
                    }
                }

                // Конечный объект отличается от выбранного. Убираем выбранный объект и выбираем новый.
                if (price2 != null && _mousePrice == price && price2 != _hoveredObject)
                {
                    // When the cursor is on this price and the slot now holds a different object,
                    // the old hover gets 낿(Point.Empty) and IsHover false, and the slot value
                    // becomes hovered.
                    if (_hoveredObject != null)
                    {
                        _hoveredObject.낿(Point.Empty);
                        _hoveredObject.IsHover = false;
                        _hoveredObject = null;
                    }

                    price2.IsHover = true;
                    _hoveredObject = price2;
                    _hoveredPrice = price;
                }
            }
        }

        /// <summary>
        /// Removes a visual object from the cache based on the specified trading object.
        /// </summary>
        /// <param name="order">The trading object whose visual representation should be removed.</param>
        private void Remove(ITradingObject order)
        {
            // Removes a trading object and its children by id; an id that is not stored means
            // nothing to do.
            if (!_visibleObjectsById.TryRemove(order.Id, out var visibleObject))
                return;

            // The price is rounded the same way as in Add. If ValidPrice has moved since,
            // Remove(price, ...) falls back to the price in _pricesById, which is still present at
            // this point.
            double price = visibleObject.ValidPrice;
            price = Level2Model.Symbol.RoundPriceToTickSize(price, DomModel.CustomTickSize);

            // Remove visible object.
            Remove(price, visibleObject);

            // Удаляем все дочерние объекты.
            foreach (var child in visibleObject.ChildObjects)
            {
                // Each child is removed from whichever renderer holds its price, this one first
                // and then OwnerRenderer, and is disposed only when found there.
                if (_pricesById.TryGetValue(child.Id, out var priceChild))
                {
                    Remove(priceChild, child);
                    child.Dispose();
                }
                else if (OwnerRenderer != null && OwnerRenderer._pricesById.TryGetValue(child.Id, out priceChild))
                {
                    OwnerRenderer.Remove(priceChild, child);
                    child.Dispose();
                }
            }

            visibleObject.Dispose();
        }

        /// <summary>
        /// Removes a visual object from the cache based on the specified price.
        /// </summary>
        /// <returns>
        /// <c>true</c> if successful; otherwise, <c>false</c>.
        /// </returns>
        /// <param name="price">The price of order.</param>
        /// <param name="visibleObject">The trading object whose visual representation should be removed.</param>
        public bool Remove(double price, VisibleObject visibleObject)
        {
            // Finds the slot either at the given price when its value has the same Id, or at the
            // price stored for the object's Id. The out argument overwrites price in the second
            // case. It returns false when neither holds.
            lock (_visibleObjectsByPrice)
            {
                if ((_visibleObjectsByPrice.TryGetValue(price, out var curVisibleObject) && curVisibleObject.Id == visibleObject.Id) ||
                    (!string.IsNullOrEmpty(visibleObject.Id) && _pricesById.TryGetValue(visibleObject.Id, out price) && _visibleObjectsByPrice.TryGetValue(price, out curVisibleObject)))
                {
                    // The slot keeps the 낒 result of its current value with the removed object,
                    // and the key is dropped when that result is null.
                    var val = curVisibleObject.낒(visibleObject);
                    if (val != null)
                    {
                        _visibleObjectsByPrice[price] = val;
                    }
                    else
                    {
                        _visibleObjectsByPrice.TryRemove(price, out _);
                    }

                    // Both id maps lose the entry so that a later Add or lookup does not find a
                    // stale price.
                    _visibleObjectsById.TryRemove(visibleObject.Id, out _);
                    _pricesById.TryRemove(visibleObject.Id, out _);

                    // Конечный объект отличается от выбранного. Убираем выбранный объект и выбираем новый.
                    if (val != null && _mousePrice == price && val != _hoveredObject)
                    {
                        if (_hoveredObject != null)
                        {
                            _hoveredObject.낿(Point.Empty);
                            _hoveredObject.IsHover = false;
                            _hoveredObject = null;
                        }

                        val.IsHover = true;
                        _hoveredObject = val;
                        _hoveredPrice = price;
                    }

                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Tracks the hover, starts a drag after a press and a move onto another row, moves an
        /// active drag, and sets the auto-scroll mode. It returns true when a drag is active or
        /// started, or when an object is hovered.
        /// </summary>
        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            // The base column gets the event first; when it handles it, this column does nothing.
            if (base.ProcessMouseMove(e))
                return true;

            if (_level2VisualizationSettingsBlock.Visible)
                return false;

            lock (_visibleObjectsByPrice)
            {
                // With no press pending, the hover is dropped when 낒 is false for the cursor
                // against the hovered row's rectangle.
                if (_hoveredObject != null && double.IsNaN(_mouseDownPrice))
                {
                    Rectangle rectangle = new Rectangle(Rectangle.X, DomModel.PriceToPixel(Rectangle.Top, _hoveredPrice), Rectangle.Width, Level2Model.Tick_HeightPixel);
                    if (!_hoveredObject.낒(e.Location, rectangle))
                    {
                        _hoveredObject.낿(Point.Empty);
                        _hoveredObject.IsHover = false;
                        _hoveredObject = null;
                    }
                }
            
                // Outside the column the row under the cursor is cleared and the event is not
                // claimed, although the hover may already have been dropped above.
                if (!Rectangle.Contains(e.Location))
                {
                    _mousePrice = double.NaN;
                    return false;
                }

                bool result = false;

                double kp = DomModel.PixelToPrice(Rectangle.Y, e.Y);
                // A drag starts only with no drag active, a pending press, a cursor on a different
                // row from the press, and a hovered object.
                if (_draggedObject == null && !double.IsNaN(_mouseDownPrice) && _mouseDownPrice != kp && _hoveredObject != null)
                {
                    Rectangle rectangle = new Rectangle(Rectangle.X, DomModel.PriceToPixel(Rectangle.Top, _hoveredPrice), Rectangle.Width, Level2Model.Tick_HeightPixel);
                    // The probe point uses the cursor X and the vertical centre of the pressed
                    // row; with 20 px rows it is 10 px below that row's top.
                    Point pointObject = new Point(e.X, DomModel.PriceToPixel(Rectangle.Top, _mouseDownPrice) + Level2Model.Tick_HeightPixel / 2);
                    var objectToDrag = _hoveredObject.낿(pointObject, rectangle);
                    if (objectToDrag != null && objectToDrag.AllowDrag)
                    {
                        StartDrag(objectToDrag);
                        result = true;
                    }
                }

                _mousePrice = kp;
                _mouseLocation = e.Location;

                if (_draggedObject != null)
                {
                    // The dragged object's 낿(kp) decides whether it moves to kp. When it does,
                    // children in both renderers shift by the same delta before
                    // CurrentDraggedPrice takes the new price.
                    if (_draggedObject.낿(kp))
                    {
                        OwnerRenderer?.ShiftDraggedObjects(kp, _draggedObject.CurrentDraggedPrice, _draggedObject.Fake);
                        ShiftDraggedObjects(kp, _draggedObject.CurrentDraggedPrice, _draggedObject.Fake);
                        _draggedObject.CurrentDraggedPrice = kp;

                        // Drag up
                        int up = DomModel.PriceToIndex(DomModel.Tick_Top) + 2;
                        // The thresholds are the prices two rows inside the top and bottom visible
                        // ticks. A drag price at or beyond one of them sets ScrollMode Down or Up,
                        // which OnScrolled then follows; between them scrolling stops.
                        double upPrice = DomModel.IndexToPrice(up);
                        // Drag down
                        int down = DomModel.PriceToIndex(DomModel.TickBottom) - 2;
                        double downPrice = DomModel.IndexToPrice(down);
                        if (_draggedObject.CurrentDraggedPrice >= upPrice)
                        {
                            Level2Model.ScrollMode = ScrollMode.Down;
                        }
                        else if (_draggedObject.CurrentDraggedPrice <= downPrice)
                        {
                            Level2Model.ScrollMode = ScrollMode.Up;
                        }
                        else
                        {
                            Level2Model.ScrollMode = ScrollMode.None;
                        }
                    }
                    else
                    {
                        Level2Model.ScrollMode = ScrollMode.None;
                    }
                    result = true;
                }
                else
                {
                    // Without a drag, scrolling is turned off, and an empty hover is filled from
                    // the object stored at the cursor row.
                    Level2Model.ScrollMode = ScrollMode.NoScroll;
                    if (_hoveredObject == null && _visibleObjectsByPrice.TryGetValue(kp, out var price3))
                    {
                        _hoveredObject = price3;
                        _hoveredPrice = kp;

                        price3.IsHover = true;
                    }
                }

                // The hovered object gets the cursor location on every move, and any hover makes
                // the event count as handled.
                _hoveredObject?.낿(e.Location);
                if (_hoveredObject != null)
                {
                    result = true;
                }

                return result;
            }
        }

        public override bool ProcessMouseLeave(EventArgs e)
        {
            // Leaving the column cancels any drag and clears the hover and both mouse prices; the
            // event is always reported as handled.
            CancelDrag();
            if (_hoveredObject != null)
            {
                _hoveredObject.낿(Point.Empty);
                _hoveredObject.IsHover = false;
                _hoveredObject = null;
            }

            _mousePrice = double.NaN;
            _mouseDownPrice = double.NaN;
            _draggedObject = null;
            return true;
        }

        public override bool ProcessMouseDown(ScalperMouseNativeEventArgs e)
        {
            // Only a left press inside the column is recorded; it returns false so that other
            // handlers still see the press.
            if (base.ProcessMouseDown(e))
                return true;

            if (!Rectangle.Contains(e.Location))
                return false;

            if (_level2VisualizationSettingsBlock.Visible)
                return false;

            // Left click
            if (e.Button == NativeMouseButtons.Left)
            {
                // The pressed row's price is later compared with the row under the cursor to
                // detect the start of a drag.
                _mouseDownPrice = DomModel.PixelToPrice(Rectangle.Y, e.Y);
            }
            return false;
        }

        /// <summary>
        /// Ends a drag and claims the mouse up when a right or middle click was handled just
        /// before.
        /// </summary>
        public override bool ProcessMouseUp(ScalperMouseNativeEventArgs e)
        {
            if (base.ProcessMouseUp(e))
                return true;

            if (_level2VisualizationSettingsBlock.Visible)
                return false;

            lock (_visibleObjectsByPrice)
            {
                if (_draggedObject != null)
                {
                    // A drop is committed only when a press price is recorded or the dragged
                    // object is Fake; a Fake object calls 낒 on each of its children instead of on
                    // itself.
                    if (!double.IsNaN(_mouseDownPrice) || _draggedObject.Fake)
                    {
                        if (_draggedObject.Fake)
                        {
                            foreach (VisibleObject level in _draggedObject.ChildObjects)
                            {
                                ((IDraggableObject)level).낒();
                            }
                        }
                        else
                        {
                            // Released on the row where the press began, the drag price is cleared
                            // to NaN before 낒 is called.
                            if (_draggedObject.CurrentDraggedPrice == _mouseDownPrice)
                            {
                                _draggedObject.CurrentDraggedPrice = double.NaN;
                            }

                            ((IDraggableObject)_draggedObject).낒();
                        }

                        // The dragged-children maps of both renderers are emptied after the drop.
                        _draggedObjectsByPrice.Clear();
                        OwnerRenderer?._draggedObjectsByPrice.Clear();
                    }
                }
                // Press and drag state are reset even when no drop was committed.
                _mouseDownPrice = double.NaN;
                _draggedObject = null;
            }

            Level2Model.ScrollMode = ScrollMode.NoScroll;
            if (_clickHandled)
            {
                _clickHandled = false;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Acts only on the object stored at the clicked row when it is hovered. A right click
        /// calls 낿() and a middle click calls 냎(), and both mark the click handled for
        /// ProcessMouseUp. Other buttons ask 낿(point, width) for a sub-object. Inside the column,
        /// with the settings block hidden, it returns true.
        /// </summary>
        public override bool ProcessMouseClick(ScalperMouseNativeEventArgs e)
        {
            if (!Rectangle.Contains(e.Location))
                return false;

            if (_level2VisualizationSettingsBlock.Visible)
                return false;

            double kp = DomModel.PixelToPrice(Rectangle.Y, e.Y);
            if (_visibleObjectsByPrice.TryGetValue(kp, out var visibleObject) && visibleObject.IsHover)
            {
                if (e.Button == NativeMouseButtons.Right)
                {
                    visibleObject.낿();
                    _clickHandled = true;
                    return true;
                }
                else if (e.Button == NativeMouseButtons.Middle)
                {
                    visibleObject.냎();
                    _clickHandled = true;
                    return true;
                }

                Point point = e.Location;
                // An ActionButtonObject result is claimed without opening the settings block; any
                // other non-null result opens the block anchored to the clicked row.
                var result = visibleObject.낿(point, Rectangle.Width);
                if (result != null)
                {
                    // В случае, если мы кликнули по кнопке, то показывать контекстное меню не нужно.
                    if (result is ActionButtonObject)
                        return true;

                    Rectangle rectangle = new Rectangle(
                        Rectangle.Left,
                        DomModel.PriceToPixel(Rectangle.Top, kp),
                        Rectangle.Width, Level2Model.Tick_HeightPixel);

                    _level2VisualizationSettingsBlock?.Show(this, result, rectangle);

                    // Clearing the pending press keeps the next mouse move from starting a drag
                    // after the block opens.
                    _mouseDownPrice = double.NaN;

                    return true;
                }
            }

            return true;
        }

        /// <summary>
        /// While the ladder scrolls during a drag, the rows move under a still cursor. The row
        /// under the last cursor Y is recomputed and the drag is shifted just as ProcessMouseMove
        /// does.
        /// </summary>
        private void OnScrolled(double kp, double col)
        {
            if (Level2Model.ScrollMode == ScrollMode.Down || Level2Model.ScrollMode == ScrollMode.Up)
            {
                int num = DomModel.PixelToIndex(Rectangle.Y, _mouseLocation.Y);
                double num2 = DomModel.IndexToPrice(num);
                if (_draggedObject != null && _draggedObject.낿(num2))
                {
                    OwnerRenderer?.ShiftDraggedObjects(num2, _draggedObject.CurrentDraggedPrice, _draggedObject.Fake);
                    ShiftDraggedObjects(num2, _draggedObject.CurrentDraggedPrice, _draggedObject.Fake);
                    _draggedObject.CurrentDraggedPrice = num2;
                }
            }
        }

        /// <summary>
        /// Escape is consumed only while a drag is active.
        /// </summary>
        public override bool ProcessKeyDown(NativeKeyEventArgs e)
        {
            if ((e.Key == NativeKey.Escape) && (_draggedObject != null))
            {
                CancelDrag();
                e.Handled = true;
                return true;
            }
            return false;
        }
		
        /// <summary>
        /// Отменяет перетаскивание.
        /// </summary>
        private void CancelDrag()
        {
            // Does nothing without an active drag.
            if (_draggedObject == null)
                return;

            // The dragged object's price is cleared to NaN before 낒 is called on it. For a
            // non-Fake drag, each child's drag and parent drag prices are also cleared before 낒 is
            // called on it.
            _draggedObject.CurrentDraggedPrice = double.NaN;
            ((IDraggableObject)_draggedObject).낒();

            if (!_draggedObject.Fake)
            {
                foreach (VisibleObject level in _draggedObject.ChildObjects)
                {
                    level.CurrentDraggedPrice = double.NaN;
                    level.ParentDraggedPrice = double.NaN;
                    ((IDraggableObject)level).낒();
                }
            }

            // Both renderers' dragged-children maps are emptied and auto-scrolling stops, so no
            // later scroll event moves anything.
            _draggedObjectsByPrice.Clear();
            OwnerRenderer?._draggedObjectsByPrice.Clear();
            _mouseDownPrice = double.NaN;
            _draggedObject = null;

            Level2Model.ScrollMode = ScrollMode.NoScroll;
        }


        /// <summary>
        /// Releases managed resources and performs cleanup operations.
        /// </summary>
        /// <remarks>This method also unsubscribes from external events to prevent memory leaks and unintended
        /// behavior.</remarks>
        public override void Dispose()
        {
            // Unsubscribes the same handlers the constructor added and drops the OwnerRenderer
            // reference.
            base.Dispose();

            Core.Instance.OrderAdded -= OnOrderAdded;
            Core.Instance.OrderRemoved -= OnOrderRemoved;
            Core.Instance.OrdersHistoryAdded -= OnOrderHistoryAdded;
            Core.Instance.LocalOrders.Updated -= OnLocalOrderUpdated;
            Core.Instance.PositionAdded -= OnPositionAdded;
            Core.Instance.PositionRemoved -= OnPositionRemoved;
            OwnerRenderer = null;
            // Прокрутка шкалы.
            DomModel.Scrolled -= OnScrolled;
        }

        /// Начинает перетаскивание
        public void StartDrag(VisibleObject visibleObject)
        {
            // The drag starts from the hovered object's row price, not from the pressed pixel, so
            // child shifts measure from that row.
            _mouseDownPrice = _hoveredPrice;

            // For a group, each member stored at the start price is removed and combined through 낿
            // into one dragged object. Members not found there are skipped, and when none is found
            // there is no drag.
            var enumerable = GroupItems(visibleObject);
            if (enumerable != null)
            {
                VisibleObject draggedObjects = null;
                foreach (VisibleObject groupObject in enumerable)
                {
                    if (Remove(_mouseDownPrice, groupObject))
                    {
                        if (draggedObjects == null)
                            draggedObjects = groupObject;
                        else
                            draggedObjects = draggedObjects.낿(groupObject);
                    }
                }
                _draggedObject = draggedObjects;
            }
            else
            {
                // A Fake object is not stored in the map, so it is dragged without being removed.
                if (!visibleObject.Fake)
                    Remove(_mouseDownPrice, visibleObject);
                _draggedObject = visibleObject;
            }

            if (_draggedObject != null)
            {
                // Children are registered as dragged at the start price in OwnerRenderer and in
                // this renderer.
                _draggedObject.CurrentDraggedPrice = _mouseDownPrice;
                OwnerRenderer?.AddDraggedObjects(_draggedObject.ChildObjects, _draggedObject.CurrentDraggedPrice);
                AddDraggedObjects(_draggedObject.ChildObjects, _draggedObject.CurrentDraggedPrice);
            }
        }

        /// <summary>
        /// Moves children, and their children first (depth-first), from the normal map into the
        /// dragged map. A child with a stored price keeps that price, and one without is keyed at
        /// price. Both renderers get the same list, and each moves only the children it stores.
        /// </summary>
        public void AddDraggedObjects(IEnumerable<VisibleObject> visibleObjects, double price)
        {
            if (visibleObjects == null)
                return;

            foreach (VisibleObject visibleObject in visibleObjects)
            {
                AddDraggedObjects(visibleObject.ChildObjects, price);

                if (!string.IsNullOrEmpty(visibleObject.Id) && _pricesById.TryGetValue(visibleObject.Id, out double oldPrice))
                {
                    Remove(oldPrice, visibleObject);

                    _draggedObjectsByPrice[oldPrice] = visibleObject;
                    visibleObject.CurrentDraggedPrice = oldPrice;
                }
                else
                {
                    _draggedObjectsByPrice[price] = visibleObject;
                    visibleObject.CurrentDraggedPrice = price;
                }
            }
        }

        /// <summary>
        /// Moves every dragged child by delta = price1 - price2 and rebuilds the map with the new
        /// keys. Example: a parent moving from 100 to 100.3 moves children at 99.9 and 100.1 to
        /// about 100.2 and 100.4. The sum is done in decimal, and non-Fake children get price1 as
        /// their parent drag price.
        /// </summary>
        public void ShiftDraggedObjects(double price1, double price2, bool isFake)
        {
            ConcurrentDictionary<double, VisibleObject> dictionary = new ConcurrentDictionary<double, VisibleObject>();

            double delta = price1 - price2;

            foreach (var item in _draggedObjectsByPrice)
            {
                double price = (double)((decimal)item.Key + (decimal)delta);
                dictionary[price] = item.Value;
                item.Value.CurrentDraggedPrice = price;
                if(!isFake)
                    item.Value.ParentDraggedPrice = price1; 
            }

            _draggedObjectsByPrice = dictionary;
        }
    
        /// <summary>
        /// Maps the cancellation priority to a comparer; any value other than LIFO, FIFO or
        /// MaxVolume gives null.
        /// </summary>
        public IComparer<IOrder> GetIOrderComparer()
        {
            IComparer<IOrder> iComparer = GeneralSettings.CancelationPriority switch
            {
                ScalperPopType.LIFO => new OrderLifoComparer(),
                ScalperPopType.FIFO => new OrderFifoComparer(),
                ScalperPopType.MaxVolume => new OrderMaxVolumeComparer(),
                _ => null
            };

            return iComparer;
        }

        /// <summary>
        /// Same mapping as GetIOrderComparer, for positions.
        /// </summary>
        public IComparer<Position> GetPositionComparer()
        {
            IComparer<Position> result = GeneralSettings.CancelationPriority switch
            {
                ScalperPopType.LIFO => new PositionLifoComparer(),
                ScalperPopType.FIFO => new PositionFifoComparer(),
                ScalperPopType.MaxVolume => new PositionMaxVolumeComparer(),
                _ => null
            };

            return result;
        }

        /// <summary>
        /// Sorts the given list in place. AllSimultaneously returns every order sorted by
        /// cancellation priority, First or Last returns a one-element list, and other modes return
        /// the list unchanged. An empty list comes back as it is, so orders[0] is reached only with
        /// at least one order.
        /// </summary>
        public List<IOrder> FilterOrders(List<IOrder> orders)
        {
            if (orders.Count == 0) return orders;

            var cancellationMode = GeneralSettings.OrdersGroupCancellationMode;
            switch (cancellationMode)
            {
                case ScalperGroupCancellationMode.AllSimultaneously:
                    orders.Sort(GetIOrderComparer());
                    return orders;

                case ScalperGroupCancellationMode.First or ScalperGroupCancellationMode.Last:
                    // The comparer type is 0 when some LastUpdateTime belongs to exactly one
                    // order, and 1 when every time is shared. Example: times t1, t1, t2 give 0,
                    // and t1, t1, t2, t2 give 1.
                    int predicate = orders.GroupBy(order => order.LastUpdateTime)
                        .Any(a => a.Count() == 1)
                            ? 0 : 1; 
                    if (GeneralSettings.OrdersGroupCancellationMode == ScalperGroupCancellationMode.First)
                        orders.Sort(new OrderFifoComparer((ScalperOrderComparerType)predicate));
                    else if (GeneralSettings.OrdersGroupCancellationMode == ScalperGroupCancellationMode.Last)
                        orders.Sort(new OrderLifoComparer((ScalperOrderComparerType)predicate));
                    return new List<IOrder>() {orders[0]};
            }

            return orders;
        }
    
        /// Получает все цены объектов TradeObject.
        public ICollection<double> GetTradeObjectsPrices()
        {
            // Prices currently holding stored objects; children moved to the dragged map are not
            // included.
            return _visibleObjectsByPrice.Keys;
        }

        /// Закрывает позицию
        public void Close(double price)
        {
            // Uses an exact key, so the price must already be rounded to the tick grid; the call
            // is the same 낿() as a right click.
            if (_visibleObjectsByPrice.TryGetValue(price, out var visObj))
            {
                visObj.낿();
            }
        }

        /// Асинхронное обновление.
        public override void TickAsync()
        {
            base.TickAsync();
            try
            {
                // The counter is reset before the symbol and account checks, so a skipped pass
                // still waits another 11 calls.
                if (++_tickCounter > 10)
                {
                    _tickCounter = 0;

                    if (Level2Model.Symbol == null)
                        return;

                    if (Level2Model.Account == null)
                        return;

                    var orders = Core.Instance.GetOrdersAndLocalOrders().Where(IsMatchingOrder);
                    // Общий объем, который относится к заявкам.
                    bool inLots = Application.Instance.NeedDisplayQuantityInLots(Level2Model.Symbol.SymbolType);
                    // In lots, the remaining quantity is multiplied by LotSize: 2 remaining with
                    // lot size 100 adds 200. The sum is then formatted with the same inLots flag.
                    var quantity1 = orders.Sum(order => inLots ? order.RemainingQuantity * order.Symbol.LotSize : order.RemainingQuantity);
                    TotalVolume = quantity1;
                    TotalVolumeText = Level2Model.Symbol.FormatQuantity(quantity1, inLots, ScalperRendererBase.AbbreviateVolumes);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Used by Reload; AddOrder still applies IsSupportedObject afterwards.
        /// </summary>
        private bool IsSameSymbolAndAccount(IOrder order)
        {
            return Level2Model.Symbol.IsSameAs(order.Symbol) && order.Account == Level2Model.Account;
        }
    
        /// <summary>
        /// Unlike IsSameSymbolAndAccount, this also applies the derived column's filter, so the
        /// volume counts only orders this column shows.
        /// </summary>
        private bool IsMatchingOrder(IOrder order)
        {
            return IsSupportedObject(order) &&
                   Level2Model.Account == order.Account &&
                   Level2Model.Symbol.IsSameAs(order.Symbol);
        }
        #endregion
    }
}
