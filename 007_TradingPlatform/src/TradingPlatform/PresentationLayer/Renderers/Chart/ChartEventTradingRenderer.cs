/*
 * Shows option strikes for the chart's symbol as small markers at their price levels along the
 * right edge of the main chart window, and lets the user buy the call or put at a strike or close
 * an open position on it. A background load fetches the latest-expiring standard option series,
 * builds one item per strike, subscribes to the option symbols and publishes the items by swapping
 * the items list under itemsLock. Draw lays out each item and stores its rectangles, and the mouse
 * handlers hit-test those rectangles. Hovering a marker sets expandedItem, and clicking it opens
 * that item's panel, whose zones place orders or close positions after a confirmation.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Drawing;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using DrawingHelpers;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class ChartEventTradingRenderer : ChartBaseRenderer, ICurrentSymbol
    {
        /// <summary>
        /// Current result of the strike load. It is written only through the
        /// StrikesAvailabilityState property, so each change raises
        /// StrikesAvailabilityStateChanged. It stays NotAvailable until a load succeeds.
        /// </summary>
        private ChartEventTradingRendererStrikesAvailabilityState strikesAvailabilityState = ChartEventTradingRendererStrikesAvailabilityState.NotAvailable;

        /// <summary>
        /// Strike items on the chart, ordered from the highest strike to the lowest. The loader and
        /// FreeResources replace the whole list under itemsLock instead of editing it. Draw, the
        /// mouse handlers and RefreshPositions therefore read the field without the lock and
        /// enumerate a list that no other thread changes.
        /// </summary>
        private List<ChartEventTradingRendererItem> items = new List<ChartEventTradingRendererItem>();

        /// <summary>
        /// Serializes swaps of items between the background loader and FreeResources. It also makes
        /// the loader's cancellation check and its symbol subscriptions happen together with its
        /// swap.
        /// </summary>
        private readonly object itemsLock = new object();
        
        /// <summary>
        /// Supplies the underlying symbol, the trading account, the main window used for layout,
        /// and the RedrawBuffer call that repaints after data changes.
        /// </summary>
        private readonly Chart chart;

        /// <summary>
        /// Backing flag for Enabled. When it is false, Draw returns at once and the mouse handlers
        /// only call the base class.
        /// </summary>
        private bool enabled;
        
        /// <summary>
        /// Backing delegate for StrikesAvailabilityStateChanged. The event accessors update it with
        /// compare-and-swap, so handlers can be added or removed from any thread without a lock.
        /// </summary>
        private Action strikesAvailabilityStateChanged;

        /// <summary>
        /// The item whose 16-pixel marker is under the mouse, or null. ProcessMouseMove sets it
        /// from the rectangles that Draw stored. Draw highlights it and shows its label, and a
        /// click toggles its panel.
        /// </summary>
        private ChartEventTradingRendererItem expandedItem;
        
        /// <summary>
        /// Last mouse location over the chart, or Point.Empty while the renderer is hidden or
        /// disabled. AllowTrackCursor and IsMouseIn test against it.
        /// </summary>
        private Point mouseMovePoint = Point.Empty;
        
        /// <summary>
        /// Backing value of CurrentSymbol. Setting it restarts the strike load, and that load reads
        /// the chart model's symbol.
        /// </summary>
        private Symbol currentSymbol;

        /// <summary>
        /// Quantity for every market order placed from the Yes and No zones. HandleZoneQuote checks
        /// it against the option's MinLot, MaxLot and LotStep before sending, and the constructor
        /// sets it to 1.
        /// </summary>
        private double orderQuantity;
        
        /// <summary>
        /// Token source of the newest load. Each reload cancels it and creates a new one. An older
        /// background task then sees cancellation and stops before it publishes items or sets
        /// Available.
        /// </summary>
        private CancellationTokenSource loadingCancellationTokenSource;

        /// <summary>
        /// Every assignment of true starts a fresh strike load. Setting false only clears the flag,
        /// so loaded items and their symbol subscriptions stay until the next reload or Dispose.
        /// </summary>
        public bool Enabled
        {
            get
            {
                return this.enabled;
            }
            set
            {
                this.enabled = value;
                if (value) 
                    this.ReloadStrikesAvailabilityStateAsync();
            }
        }
        
        /// <summary>
        /// The setter raises the change event on every assignment, even when the value is
        /// unchanged. During a load it runs on the loader task's thread, so handlers must not
        /// assume the UI thread.
        /// </summary>
        public ChartEventTradingRendererStrikesAvailabilityState StrikesAvailabilityState
        {
            get
            {
                return this.strikesAvailabilityState;
            }
            set
            {
                this.strikesAvailabilityState = value;
                this.strikesAvailabilityStateChanged?.Invoke();
            }
        }
        
        /// <summary>
        /// These accessors change the delegate without a lock. Each one reads the current delegate,
        /// builds the combined or reduced delegate, and stores it only if the field still holds
        /// what was read. Otherwise CompareExchange returns the newer value and the loop retries
        /// with it.
        /// </summary>
        public event Action StrikesAvailabilityStateChanged
        {
            add
            {
                Action action = this.strikesAvailabilityStateChanged;
                Action action2;
                do
                {
                    action2 = action;
                    Action value2 = (Action)Delegate.Combine(action2, value);
                    action = System.Threading.Interlocked.CompareExchange(ref this.strikesAvailabilityStateChanged, value2, action2);
                }
                while ((object)action != action2);
            }
            remove
            {
                Action action = this.strikesAvailabilityStateChanged;
                Action action2;
                do
                {
                    action2 = action;
                    Action value2 = (Action)Delegate.Remove(action2, value);
                    action = System.Threading.Interlocked.CompareExchange(ref this.strikesAvailabilityStateChanged, value2, action2);
                }
                while ((object)action != action2);
            }
        }

        /// <summary>
        /// Setting the symbol, even to the same value, cancels any running load and starts a new
        /// one.
        /// </summary>
        public Symbol CurrentSymbol
        {
            get
            {
                return this.currentSymbol;
            }
            set
            {
                this.currentSymbol = value;
                this.ReloadStrikesAvailabilityStateAsync();
            }
        }
        
        public double OrderQuantity
        {
            get
            {
                return this.orderQuantity;
            }
            set
            {
                this.orderQuantity = value;
            }
        }
        
        /// <summary>
        /// Returns false while the last recorded mouse point lies on any item's marker or panel
        /// rectangle. Returns true when no point is recorded or the point is clear of all of them.
        /// </summary>
        public bool AllowTrackCursor
        {
            get
            {
                if (this.mouseMovePoint.IsEmpty)
                    return true;
                return !this.items.Any(this.IsMouseIn);
            }
        }

        #region Colors

        /// <summary>
        /// The primary text colour at half opacity (alpha 127 of 255), used for idle markers of
        /// items without bids. Draw also uses it for the close-position icons when they are not
        /// hovered.
        /// </summary>
        private Color putItemMaskColor;
        
        /// <summary>
        /// Opaque counterpart of the colour above, used while an item without bids is hovered or
        /// open.
        /// </summary>
        private Color putItemHeaderColor;

        /// <summary>
        /// The warning colour at half opacity, used for idle markers of items with bids. The header
        /// variant below replaces it while such an item is hovered or open.
        /// </summary>
        private Color callItemMaskColor;
        
        private Color callItemHeaderColor;

        /// <summary>
        /// Brushes for the hover label: one for the price-only label, and one each for the call and
        /// put position lines.
        /// </summary>
        private SolidBrush qtyPnLFontBrush;

        private SolidBrush qtyBuyFontBrush;

        private SolidBrush qtySellFontBrush;

        private Brush itemHeaderBackgroundBrush;

        private Pen itemHeaderBackgroundPen;

        private Brush itemBodyBackgroundBrush;

        private Pen itemBodyBackgroundPen;

        private Brush generalBodyMessageBrush;

        /// <summary>
        /// Buy and Sell theme colours for the button faces, the quote and PnL text, and the
        /// outlines. The hover variants replace the brush and pen while the mouse is on a button.
        /// </summary>
        private SolidBrush yesButtonFontBrush;

        private SolidBrush noButtonFontBrush;

        private Pen yesButtonPen;

        private Pen noButtonPen;

        private Brush yesButtonHoverBrush;

        private Brush noButtonHoverBrush;

        private Pen yesButtonHoverPen;

        private Pen noButtonHoverPen;

        private Font symbolHeaderFont;

        /// <summary>
        /// Regular 11-pixel font used for the labels and for all panel text except the header line.
        /// </summary>
        private Font generalBodyMessageFont;

        #endregion

        /// <summary>
        /// Setting Enabled to false here starts no load; strikes are fetched only after Enabled
        /// becomes true or CurrentSymbol is set. Position events stay subscribed until Dispose.
        /// ThemeChanged builds every brush and font before any Draw can use them.
        /// </summary>
        public ChartEventTradingRenderer(Chart chart)
        {
            this.chart = chart;

            this.Enabled = false;

            // Any position that is added or removed triggers RefreshPositions, whatever its
            // symbol.
            Core.Instance.PositionAdded += this.OnPositionAdded;
            Core.Instance.PositionRemoved += this.OnPositionRemoved;
            
            this.OrderQuantity = 1;

            this.ThemeChanged(true);

            this.Localize();
        }

        /// <summary>
        /// Matches each item's put and call to the first position in Core.Instance.Positions with
        /// the same symbol on the chart's account, and stores null when none matches; then it
        /// repaints. It enumerates the list held in items when the loop starts. A swap during the
        /// loop leaves this pass on the old list, and a later event or load refreshes the new one.
        /// Errors are logged instead of reaching the event or loader that called it.
        /// </summary>
        private void RefreshPositions()
        {
            try
            {
                // Read once, so every item in this pass is matched against the same account.
                var account = this.chart.Model.Account;
                foreach (ChartEventTradingRendererItem chartEventTradingRendererLevelItemBasic in items)
                {
                    chartEventTradingRendererLevelItemBasic.PutPosition = Core.Instance.Positions.FirstOrDefault((Position x) =>
                        x.Symbol == chartEventTradingRendererLevelItemBasic.Put && x.Account == account);
                    chartEventTradingRendererLevelItemBasic.CallPosition = Core.Instance.Positions.FirstOrDefault((Position x) =>
                        x.Symbol == chartEventTradingRendererLevelItemBasic.Call && x.Account == account);
                }
                // Repaints so the labels and panels show the new quantities and PnL.
                this.chart.RedrawBuffer();
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Cancels the previous load before clearing the items, and the old task checks its token
        /// under the same lock that FreeResources uses. If the old task takes the lock before
        /// Cancel, its item is added and FreeResources then removes and unsubscribes it. If it
        /// takes the lock later, it sees cancellation and adds nothing. Either way, no item from a
        /// superseded load survives.
        /// </summary>
        private void ReloadStrikesAvailabilityStateAsync()
        {
            this.loadingCancellationTokenSource?.Cancel();
            this.loadingCancellationTokenSource = new CancellationTokenSource();
            
            // Captured in a local, so the task watches this load's token even after a later reload
            // replaces the field.
            var cancellationToken = this.loadingCancellationTokenSource.Token;
            
            // Runs before the guard below, so a reload that ends as NotAvailable still leaves no
            // old strikes on the chart.
            this.FreeResources();

            // Nothing is loaded without an enabled renderer and a live chart symbol; the state
            // goes straight to NotAvailable.
            if (this.Enabled == false || this.chart == null || this.chart.Model.Symbol == null || this.chart.Model.Symbol.State == BusinessObjectState.Deleted)
            {
                this.StrikesAvailabilityState = ChartEventTradingRendererStrikesAvailabilityState.NotAvailable;
                return;
            }
            
            // Runs the fetch on a separate task so the caller does not wait for the option
            // requests. The overload below does the work.
            Task.Factory.StartNew(() => this.ReloadStrikesAvailabilityStateAsync(cancellationToken));
        }

        /// <summary>
        /// Fetches the option series of the chart symbol, keeps the standard series with the latest
        /// expiration, fetches its strikes, and builds one item per strike price, publishing each
        /// item as soon as it is made. Any exception, including one from the requests, is logged
        /// and sets the state to NotAvailable.
        /// </summary>
        private void ReloadStrikesAvailabilityStateAsync(CancellationToken cancellationToken)
        {
            try
            {
                // Listeners see Loading for the whole fetch. Each path below ends in NotAvailable
                // or Available, or returns early on cancellation.
                this.StrikesAvailabilityState = ChartEventTradingRendererStrikesAvailabilityState.Loading;

                // Read here rather than when the reload was requested, so the task uses the chart
                // symbol that is current when it runs.
                var symbol = this.chart.Model.Symbol;

                IList<OptionSerie> series = Core.Instance.GetOptionSeries(new GetOptionSeriesRequestParameters
                {
                    ConnectionId = symbol.ConnectionId,
                    UnderlierId = symbol.Id,
                    ExchangeId = symbol.Exchange.Id
                });
                // Skips the rest if a newer reload began while the series request was running.
                if (cancellationToken.IsCancellationRequested)
                    return;

                // Of two standard series, the one with the later ExpirationDate is used.
                // Non-standard series are ignored even if they expire later.
                var serie = series.Where(x => x.SerieType == OptionSerieType.Standard).OrderByDescending(x => x.ExpirationDate).FirstOrDefault();
                if (serie == null)
                {
                    this.StrikesAvailabilityState = ChartEventTradingRendererStrikesAvailabilityState.NotAvailable;
                    return;
                }

                var strikes = Core.Instance.GetStrikes(new GetStrikesRequestParameters
                {
                    ConnectionId = serie.ConnectionId,
                    ExpirationDate = serie.ExpirationDate,
                    UnderlierId = serie.UnderlierId,
                    SerieId = serie.Id
                });
                if (strikes.Any() == false)
                {
                    this.StrikesAvailabilityState = ChartEventTradingRendererStrikesAvailabilityState.NotAvailable;
                    return;
                }

                // Builds one lookup per option type, keyed by strike price. ToDictionary throws on
                // a repeated key, so two puts or two calls at the same strike end the load in the
                // catch block as NotAvailable.
                var puts = strikes.Where(x => x.OptionType == OptionType.Put).ToDictionary(x => x.StrikePrice, x => x);
                var calls = strikes.Where(x => x.OptionType == OptionType.Call).ToDictionary(x => x.StrikePrice, x => x);

                // Collects every strike that has a put, a call or both, highest first. Puts at 100
                // and 110 with calls at 110 and 120 give items 120 (call only), 110 (both) and 100
                // (put only). TryGetValue leaves the missing side null.
                var itemStrikes = puts.Keys.Union(calls.Keys).OrderByDescending(x => x).ToArray();
                foreach (double strike in itemStrikes)
                {
                    puts.TryGetValue(strike, out Symbol put);
                    calls.TryGetValue(strike, out Symbol call);

                    ChartEventTradingRendererItem item = new ChartEventTradingRendererItem
                    {
                        Price = strike,
                        Put = put,
                        Call = call
                    };

                    // YesZone buys the call and NoZone buys the put, both through HandleZoneQuote.
                    // The close zones read the chart's account when clicked, not when the item is
                    // built.
                    item.YesZone.ClickAction = () => this.HandleZoneQuote(call);
                    item.NoZone.ClickAction = () => this.HandleZoneQuote(put);
                    item.YesCloseZone.ClickAction = () => HandleZoneClosePosition(call, this.chart.Model.Account);
                    item.NoCloseZone.ClickAction = () => HandleZoneClosePosition(put, this.chart.Model.Account);

                    lock (this.itemsLock)
                    {
                        // Checking cancellation under the lock stops the task from adding to items
                        // after a newer load has called FreeResources.
                        if (cancellationToken.IsCancellationRequested)
                            return;

                        // Subscribing after the cancellation check and inside the lock means every
                        // subscribed symbol belongs to an item in a list that FreeResources will
                        // later unsubscribe.
                        if (put != null)
                        {
                            put.NewDayBar += this.OnNewDayBar;
                            put.NewLast += this.OnNewLast;
                            put.NewQuote += this.OnNewQuote;
                        }

                        if (call != null)
                        {
                            call.NewDayBar += this.OnNewDayBar;
                            call.NewLast += this.OnNewLast;
                            call.NewQuote += this.OnNewQuote;
                        }

                        // A new list is published for each item, so a list that other threads
                        // iterate is never changed.
                        this.items = new List<ChartEventTradingRendererItem>(this.items) { item };
                    }
                }

                // Positions are matched only after all items exist. The cancellation check after
                // it keeps a superseded load from reporting Available over a newer load's state.
                this.RefreshPositions();
                if (cancellationToken.IsCancellationRequested)
                    return;

                this.StrikesAvailabilityState = ChartEventTradingRendererStrikesAvailabilityState.Available;
            }
            catch (Exception e)
            {
                // Items already published before the error stay on the chart until the next
                // reload.
                Core.Instance.Loggers.Log(e);
                this.StrikesAvailabilityState = ChartEventTradingRendererStrikesAvailabilityState.NotAvailable;
            }
        }

        /// <summary>
        /// Removes the core position handlers, and then the per-symbol handlers through
        /// FreeResources, before the base cleanup.
        /// </summary>
        public override void Dispose()
        {
            Core.Instance.PositionAdded -= this.OnPositionAdded;
            Core.Instance.PositionRemoved -= this.OnPositionRemoved;

            this.FreeResources();
            
            base.Dispose();
        }

        /// <summary>
        /// Swaps in an empty list under the lock and unsubscribes the old items outside it, so the
        /// lock is held only for the swap. Afterwards items is empty and none of the old option
        /// symbols carry this renderer's handlers.
        /// </summary>
        private void FreeResources()
        {
            List<ChartEventTradingRendererItem> oldItems;
            lock (this.itemsLock)
            {
                oldItems = this.items;
                this.items = new List<ChartEventTradingRendererItem>();
            }
            foreach (var strikeControl in oldItems)
            {
                if (strikeControl.Put != null)
                {
                    strikeControl.Put.NewDayBar -= this.OnNewDayBar;
                    strikeControl.Put.NewLast -= this.OnNewLast;
                    strikeControl.Put.NewQuote -= this.OnNewQuote;
                }

                if (strikeControl.Call != null)
                {
                    strikeControl.Call.NewDayBar -= this.OnNewDayBar;
                    strikeControl.Call.NewLast -= this.OnNewLast;
                    strikeControl.Call.NewQuote -= this.OnNewQuote;
                }
            }
        }
        
        /// <summary>
        /// Lays out every visible strike item against the chart's main window, whatever window is
        /// passed in. It records the marker, panel and zone rectangles on each item for the mouse
        /// handlers. A collapsed item draws a 16-pixel marker, plus a label to its left when
        /// hovered. An open item also draws a 300-pixel-wide panel of 30-pixel rows. Errors are
        /// logged instead of propagating out of the chart paint.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (this.Visible == false || this.Enabled == false)
                return;

            base.Draw(gr, window, windowsContainer, advParams);

            try
            {
                window = this.chart.MainWindow;
                var windowClientRectangle = window.ClientRectangle;
                var bottom = windowClientRectangle.Bottom;
                // Markers start 20 px left of the window's right edge; with a radius of 8 they end
                // 4 px inside it.
                var itemX = windowClientRectangle.Right - 20;
                var prevSmoothingMode = gr.SmoothingMode;
                // Saved so the clip set for this renderer can be restored after the loop.
                var prevClip = gr.ClipBounds;
                
                gr.SetClip(windowClientRectangle);

                // The field is read once, so the loop works on one list even if a load swaps items
                // during painting.
                var items = this.items;
                for (var index = 0; index < items.Count; index++)
                {
                    ChartEventTradingRendererItem item = items[index];
                    
                    int itemR = 8;
                    // Converts the strike price to a pixel row; the marker is centred on it.
                    int itemY = (int) Math.Round(window.PointsConverter.GetScreenYFast(item.Price, bottom));

                    // Skips items whose marker is far off screen. The 120-pixel margin above the
                    // top covers the tallest panel (4 rows of 30 px), which hangs down from the
                    // marker and can still be visible when the strike is above the window.
                    if (itemY < windowClientRectangle.Top - 120 || itemY > windowClientRectangle.Bottom + 10)
                        continue;
                    
                    int itemYOffset = itemY - itemR;
                    
                    // Sets the marker square. For a strike at y = 200, it spans 192 to 208
                    // vertically and Right-20 to Right-4 horizontally.
                    item.Rectangle.X = itemX;
                    item.Rectangle.Y = itemYOffset;
                    item.Rectangle.Width = itemR * 2;
                    item.Rectangle.Height = itemR * 2;
                    
                    // Items with bids use the warning colours and other items use the primary text
                    // colours. The half-opacity mask is swapped for the opaque header colour while
                    // the item is hovered or open.
                    Color itemColorFill = item.HasBids ? this.callItemMaskColor : this.putItemMaskColor;
                    if (item == this.expandedItem || !item.Collapsed)
                        itemColorFill = item.HasBids ? this.callItemHeaderColor : this.putItemHeaderColor;

                    // An item with a position on either side gets a fourth panel row for quantity,
                    // close button and PnL.
                    var hasPosition = item.CallPosition != null || item.PutPosition != null;
                    
                    if (item.Collapsed)
                    {
                        gr.DrawRoundedRectangle(item.Rectangle, 10, "<<", this.itemBodyBackgroundBrush, itemColorFill, null, false, 
                            Utils.StringFormatCenterCenter, Resources.Fonts.ChartIconsFont12, false, false, 2);
                        if (item == this.expandedItem)
                        {
                            // Position lines appear only for items with bids. Other hovered items
                            // show just the strike price, right-aligned 5 px left of the marker.
                            if (item.HasBids)
                            {
                                if (item.PutPosition != null && item.CallPosition != null)
                                {
                                    var callPnLItemExt = item.CallPosition.NetPnL ?? item.CallPosition.GrossPnL;
                                    if (callPnLItemExt != null)
                                    {
                                        gr.DrawString($"{item.CallPosition.Quantity}{"P"}{callPnLItemExt.FormatValue()}{"  "}{this.chart.Model.Symbol.FormatPrice(item.Price)}", 
                                            this.generalBodyMessageFont, this.qtyBuyFontBrush, item.Rectangle.Left - 5, itemY - itemR, Utils.StringFormatFarCenter);
                                    }

                                    var putPnLItemExt = item.PutPosition.NetPnL ?? item.PutPosition.GrossPnL;
                                    if (putPnLItemExt != null)
                                    {
                                        gr.DrawString($"{item.PutPosition.Quantity}{"P"}{putPnLItemExt.FormatValue()}{"  "}{this.chart.Model.Symbol.FormatPrice(item.Price)}", 
                                            this.generalBodyMessageFont, this.qtySellFontBrush, item.Rectangle.Left - 5, itemY + itemR, Utils.StringFormatFarCenter);
                                    }
                                }
                                else
                                {
                                    if (item.PutPosition != null)
                                    {
                                        var putPnLItemExt = item.PutPosition.NetPnL ?? item.PutPosition.GrossPnL;
                                        if (putPnLItemExt != null)
                                        {
                                            gr.DrawString($"{item.PutPosition.Quantity}{"P"}{putPnLItemExt.FormatValue()}{"  "}{this.chart.Model.Symbol.FormatPrice(item.Price)}", 
                                                this.generalBodyMessageFont, this.qtySellFontBrush, item.Rectangle.Left - 5, itemY, Utils.StringFormatFarCenter);
                                        }
                                    }
                                    if (item.CallPosition != null)
                                    {
                                        var callPnLItemExt = item.CallPosition.NetPnL ?? item.CallPosition.GrossPnL;
                                        if (callPnLItemExt != null)
                                        {
                                            gr.DrawString($"{item.CallPosition.Quantity}{"P"}{callPnLItemExt.FormatValue()}{"  "}{this.chart.Model.Symbol.FormatPrice(item.Price)}", 
                                                this.generalBodyMessageFont, this.qtyBuyFontBrush, item.Rectangle.Left - 5, itemY, Utils.StringFormatFarCenter);
                                        }
                                    }
                                }
                            }
                            else
                            {
                                gr.DrawString("$" + this.chart.Model.Symbol.FormatPrice(item.Price), this.generalBodyMessageFont, this.qtyPnLFontBrush, 
                                    item.Rectangle.Left - 5, itemY, Utils.StringFormatFarCenter);
                            }
                        }
                    }
                    else
                    {
                        // Panel geometry: two halves of 150 px, 75-pixel blocks inside each half,
                        // and rows of 30 px.
                        int yesNoButtonWidth = 150;
                        int buttonWidth = 75;
                        int itemHeight = 30;
                        
                        gr.DrawRoundedRectangle(item.Rectangle, 10, "<<", this.itemBodyBackgroundBrush, itemColorFill, null, false, 
                            Utils.StringFormatCenterCenter, Resources.Fonts.ChartIconsFont12, false, false, 2);
                        // The panel's right edge lands 25 px inside the window, just left of the
                        // marker at Right-20. It starts at the marker's top, so it hangs down from
                        // the strike level.
                        item.generalZone.Rectangle.X = window.ClientRectangle.Right - yesNoButtonWidth * 2 - 25;
                        item.generalZone.Rectangle.Y = itemYOffset;
                        item.generalZone.Rectangle.Width = yesNoButtonWidth * 2;
                        // Three rows (header, risk line, buttons) give 90 px; a position adds a
                        // fourth row for 120 px.
                        item.generalZone.Rectangle.Height = hasPosition ? itemHeight * 4 : itemHeight * 3;
                        gr.DrawRoundedRectangle(item.generalZone.Rectangle, 5, string.Empty, this.itemHeaderBackgroundBrush, Color.Yellow, 
                            this.itemHeaderBackgroundPen, false, Utils.StringFormatCenterCenter, generalBodyMessageFont, false, false, 2);

                        item.HeaderZone.Rectangle.X = item.generalZone.Rectangle.X;
                        item.HeaderZone.Rectangle.Y = item.generalZone.Rectangle.Y;
                        item.HeaderZone.Rectangle.Width = item.generalZone.Rectangle.Width;
                        item.HeaderZone.Rectangle.Height = itemHeight;
                        // Shrinks the rectangle 4 px on each side and 1 px at top and bottom,
                        // leaving 292 by 28 for the header text.
                        item.HeaderZone.Rectangle.Inflate(-4, -1);
                        gr.DrawString($"{"Strike"}{this.chart.Model.Symbol.Name}{"  "}{this.chart.Model.Symbol.FormatPrice(item.Price)}{" ?"}", 
                            new Font(Resources.Fonts.Element, 14, FontStyle.Bold, GraphicsUnit.Pixel), this.generalBodyMessageBrush, item.HeaderZone.Rectangle, Utils.StringFormatCenterCenter);

                        item.RisksZone.Rectangle.X = item.generalZone.Rectangle.X;
                        item.RisksZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight;
                        item.RisksZone.Rectangle.Width = item.generalZone.Rectangle.Width;
                        item.RisksZone.Rectangle.Height = itemHeight;
                        item.RisksZone.Rectangle.Inflate(-1, 0);
                        gr.FillRectangle(this.itemBodyBackgroundBrush, item.RisksZone.Rectangle);

                        string leverage;
                        // Leverage is 20 divided by the call's ask, with one decimal: an ask of 4
                        // prints 5.0. Without a call, or with a NaN ask, it reads n/a.
                        if (item.Call != null && !double.IsNaN(item.Call.Ask))
                        {
                            string a2 = "Leverage";
                            var theoretical = 20.0 / item.Call.Ask;
                            leverage = a2 + theoretical.ToString("N1");
                        }
                        else
                        {
                            leverage = "Leverage" + TradingPlatform.BusinessLayer.loc._("n/a");
                        }

						// The tick figure is the negated CalculateTicks between the symbol's last
						// price and the strike.
						gr.DrawString($"{leverage}{" -- "}₮ {-1 * this.chart.Model.Symbol.CalculateTicks(this.chart.Model.Symbol.Last, item.Price)}{" ticks"}", 
                            this.generalBodyMessageFont, this.generalBodyMessageBrush, item.RisksZone.Rectangle, Utils.StringFormatCenterCenter);

                        item.YesZone.Rectangle.X = item.generalZone.Rectangle.X;
                        item.YesZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight * 2;
                        item.YesZone.Rectangle.Width = yesNoButtonWidth;
                        item.YesZone.Rectangle.Height = itemHeight;
                        // Insets the button by 5 px on every side, so each button is 140 by 20.
                        item.YesZone.Rectangle.Inflate(-5, -5);

                        // Hovering the button swaps its fill and outline for the hover variants.
                        // CurrentHoveredZone comes from the last mouse move.
                        gr.DrawRoundedRectangle(item.YesZone.Rectangle, 4, string.Empty, 
                            item.CurrentHoveredZone == item.YesZone ? this.yesButtonHoverBrush : this.yesButtonFontBrush, Color.Yellow, 
                            item.CurrentHoveredZone == item.YesZone ? this.yesButtonHoverPen : this.yesButtonPen, false, Utils.StringFormatCenterCenter, this.generalBodyMessageFont, false, false, 2);

                        // Rectangle is a struct, so this is a copy. Narrowing it to 55 px keeps
                        // the Buy text in the button's left part without moving YesZone.
                        var yesButtonQuoteFontRectangle = item.YesZone.Rectangle;
                        yesButtonQuoteFontRectangle.Width = buttonWidth - 20;
                        gr.DrawString("Buy", this.generalBodyMessageFont, this.itemBodyBackgroundBrush, yesButtonQuoteFontRectangle, Utils.StringFormatCenterCenter);
                        
                        // Also a struct copy. The quote box takes the button's right 85 px, 1 px
                        // lower and 1 px shorter, and is filled with the body colour behind the
                        // price text.
                        item.YesQuoteZone.Rectangle = item.YesZone.Rectangle;
                        var widthForMoney = buttonWidth + 10;
                        item.YesQuoteZone.Rectangle.X = item.YesQuoteZone.Rectangle.Right - widthForMoney;
                        item.YesQuoteZone.Rectangle.Width = widthForMoney;
                        item.YesQuoteZone.Rectangle.Y = item.YesQuoteZone.Rectangle.Y + 1;
                        item.YesQuoteZone.Rectangle.Height = item.YesQuoteZone.Rectangle.Height - 1;
                        gr.FillRectangle(this.itemBodyBackgroundBrush, item.YesQuoteZone.Rectangle);

                        string yesButtonText;
                        if (item.Call == null || double.IsNaN(item.Call.Ask))
                        {
                            yesButtonText = TradingPlatform.BusinessLayer.loc._("n/a");
                        }
                        else
                        {
                            // Shows the ask price with the option's quoting currency, or the
                            // underlier's currency when the option has none.
                            yesButtonText = $"{item.Call.FormatPrice(item.Call.Ask)}{"  "}{(item.Call.QuotingCurrency ?? item.Call.Underlier.QuotingCurrency).Name}";
                        }
                        gr.DrawString(yesButtonText, this.generalBodyMessageFont, this.yesButtonFontBrush, item.YesQuoteZone.Rectangle, Utils.StringFormatCenterCenter);

                        // The No button mirrors the Yes button in the right half of the row.
                        item.NoZone.Rectangle.X = item.generalZone.Rectangle.X + yesNoButtonWidth;
                        item.NoZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight * 2;
                        item.NoZone.Rectangle.Width = yesNoButtonWidth;
                        item.NoZone.Rectangle.Height = itemHeight;
                        item.NoZone.Rectangle.Inflate(-5, -5);

                        gr.DrawRoundedRectangle(item.NoZone.Rectangle, 4, string.Empty, 
                            item.CurrentHoveredZone == item.NoZone ? this.noButtonHoverBrush : this.noButtonFontBrush, Color.Yellow, 
                            item.CurrentHoveredZone == item.NoZone ? this.noButtonHoverPen : this.noButtonPen, false, Utils.StringFormatCenterCenter, this.generalBodyMessageFont, false, false, 2);

                        var noButtonQuoteFontRectangle = item.NoZone.Rectangle;
                        // The mirrored text area is the button's right 55 px (Right - 75 + 20).
                        noButtonQuoteFontRectangle.X = noButtonQuoteFontRectangle.Right - buttonWidth + 20;
                        noButtonQuoteFontRectangle.Width = buttonWidth - 20;
                        gr.DrawString("Sell", this.generalBodyMessageFont, this.itemBodyBackgroundBrush, noButtonQuoteFontRectangle, Utils.StringFormatCenterCenter);
                        
                        // The put's quote box takes the No button's left 85 px, 1 px in from its
                        // left edge.
                        item.NoQuoteZone.Rectangle = item.NoZone.Rectangle;
                        item.NoQuoteZone.Rectangle.X = item.NoQuoteZone.Rectangle.X + 1;
                        item.NoQuoteZone.Rectangle.Width = widthForMoney;
                        item.NoQuoteZone.Rectangle.Y = item.NoQuoteZone.Rectangle.Y + 1;
                        item.NoQuoteZone.Rectangle.Height = item.NoQuoteZone.Rectangle.Height - 1;
                        gr.FillRectangle(this.itemBodyBackgroundBrush, item.NoQuoteZone.Rectangle);

                        string noButtonText;
                        if (item.Put == null || double.IsNaN(item.Put.Ask))
                        {
                            noButtonText = TradingPlatform.BusinessLayer.loc._("n/a");
                        }
                        else
                        {
                            noButtonText = $"{item.Put.FormatPrice(item.Put.Ask)}{"  "}{(item.Put.QuotingCurrency ?? item.Put.Underlier.QuotingCurrency).Name}";
                        }
                        gr.DrawString(noButtonText, this.generalBodyMessageFont, this.noButtonFontBrush, item.NoQuoteZone.Rectangle, Utils.StringFormatCenterCenter);

                        if (hasPosition)
                        {
                            {
                                // Without a call position, the left half of the fourth row is an
                                // empty box. With one, it holds the quantity, a close button and
                                // the PnL.
                                if (item.CallPosition == null)
                                {
                                    item.YesQntZone.Rectangle.X = item.generalZone.Rectangle.X;
                                    item.YesQntZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight * 3;
                                    item.YesQntZone.Rectangle.Width = yesNoButtonWidth;
                                    item.YesQntZone.Rectangle.Height = itemHeight;
                                    item.YesQntZone.Rectangle.Inflate(-4, -4);

                                    gr.DrawRoundedRectangle(item.YesQntZone.Rectangle, 4, string.Empty, this.itemBodyBackgroundBrush, 
                                        Color.Yellow, this.itemBodyBackgroundPen, 
                                        false, Utils.StringFormatCenterCenter, this.generalBodyMessageFont, false, false, 2);
                                }
                                else
                                {
                                    // The quantity box outline and the close icon change colour
                                    // while the close button is hovered.
                                    var isClosePositionButtonHovered = item.CurrentHoveredZone == item.YesCloseZone;
                                    
                                    item.YesQntZone.Rectangle.X = item.generalZone.Rectangle.X;
                                    item.YesQntZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight * 3;
                                    // The quantity box is 62 px wide before the 4-pixel inset, so
                                    // 54 px. The text then gets another 4 px of inset on each
                                    // side.
                                    item.YesQntZone.Rectangle.Width = buttonWidth - 13;
                                    item.YesQntZone.Rectangle.Height = itemHeight;
                                    item.YesQntZone.Rectangle.Inflate(-4, -4);

                                    gr.DrawRoundedRectangle(item.YesQntZone.Rectangle, 4, string.Empty, this.itemBodyBackgroundBrush, 
                                        Color.Yellow, isClosePositionButtonHovered ? this.yesButtonPen : this.itemBodyBackgroundPen, 
                                        false, Utils.StringFormatCenterCenter, this.generalBodyMessageFont, false, false, 2);

                                    item.YesQntZone.Rectangle.Inflate(-4, 0);
                                    gr.DrawString($"{item.CallPosition.Quantity}", this.generalBodyMessageFont, this.yesButtonFontBrush, item.YesQntZone.Rectangle, Utils.StringFormatNearCenter);
                                    
                                    // The 20-pixel close button overlaps the right end of the
                                    // quantity box by 18 px and sits 4 px below the row top. Its
                                    // rectangle is set only here, while a call position exists.
                                    item.YesCloseZone.Rectangle.X = item.YesQntZone.Rectangle.Right - 20 + 2;
                                    item.YesCloseZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight * 3 + 4;
                                    item.YesCloseZone.Rectangle.Width = 20;
                                    item.YesCloseZone.Rectangle.Height = 20;

                                    gr.DrawRoundedRectangle(item.YesCloseZone.Rectangle, 4, "<<", this.itemBodyBackgroundBrush, 
                                        isClosePositionButtonHovered ? this.yesButtonFontBrush.Color : this.putItemMaskColor, null, 
                                        false, Utils.StringFormatCenterCenter, Resources.Fonts.ChartIconsFont12, false, false, 2);

                                    // The PnL box starts 60 px into the panel and is 90 px wide
                                    // before the inset, so it spans x+64 to x+146 and ends just
                                    // inside the left half.
                                    item.YesPnLZone.Rectangle.X = item.generalZone.Rectangle.X + buttonWidth - 15;
                                    item.YesPnLZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight * 3;
                                    item.YesPnLZone.Rectangle.Width = buttonWidth + 15;
                                    item.YesPnLZone.Rectangle.Height = itemHeight;
                                    item.YesPnLZone.Rectangle.Inflate(-4, -4);
                                    
                                    gr.DrawRoundedRectangle(item.YesPnLZone.Rectangle, 4, string.Empty, this.itemBodyBackgroundBrush, 
                                        Color.Yellow, this.itemBodyBackgroundPen,
                                        false, Utils.StringFormatCenterCenter, this.generalBodyMessageFont, false, false, 2);

                                    item.YesQntZone.Rectangle.Inflate(-2, 0);
                                    var callPnLItemExt = item.CallPosition.NetPnL ?? item.CallPosition.GrossPnL;
                                    if (callPnLItemExt != null)
                                    {
                                        // Shows the position's net PnL, else its gross PnL; shows
                                        // "0" when formatting returns null.
                                        gr.DrawString(callPnLItemExt.Format() ?? "0", this.generalBodyMessageFont, this.yesButtonFontBrush, item.YesPnLZone.Rectangle, Utils.StringFormatCenterCenter);
                                    }
                                }

                                // Same layout for the put in the right half, with the close button
                                // and PnL box mirroring the call's.
                                if (item.PutPosition == null)
                                {
                                    item.NoQntZone.Rectangle.X = item.generalZone.Rectangle.X + yesNoButtonWidth;
                                    item.NoQntZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight * 3;
                                    item.NoQntZone.Rectangle.Width = yesNoButtonWidth;
                                    item.NoQntZone.Rectangle.Height = itemHeight;
                                    item.NoQntZone.Rectangle.Inflate(-4, -4);

                                    gr.DrawRoundedRectangle(item.NoQntZone.Rectangle, 4, string.Empty, 
                                        this.itemBodyBackgroundBrush, Color.Yellow, this.itemBodyBackgroundPen,
                                        false, Utils.StringFormatCenterCenter, this.generalBodyMessageFont, false, false, 2);
                                }
                                else
                                {
                                    var isClosePositionButtonHovered = item.CurrentHoveredZone == item.NoCloseZone;
                                    
                                    item.NoQntZone.Rectangle.X = item.generalZone.Rectangle.X + yesNoButtonWidth;
                                    item.NoQntZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight * 3;
                                    item.NoQntZone.Rectangle.Width = buttonWidth - 13;
                                    item.NoQntZone.Rectangle.Height = itemHeight;
                                    item.NoQntZone.Rectangle.Inflate(-4, -4);

                                    gr.DrawRoundedRectangle(item.NoQntZone.Rectangle, 4, string.Empty, this.itemBodyBackgroundBrush, 
                                        Color.Yellow, isClosePositionButtonHovered ? this.noButtonPen : this.itemBodyBackgroundPen, false, 
                                        Utils.StringFormatCenterCenter, this.generalBodyMessageFont, false, false, 2);

                                    item.NoQntZone.Rectangle.Inflate(-4, 0);
                                    gr.DrawString($"{item.PutPosition.Quantity}", this.generalBodyMessageFont, this.noButtonFontBrush, item.NoQntZone.Rectangle, Utils.StringFormatNearCenter);

                                    item.NoCloseZone.Rectangle.X = item.NoQntZone.Rectangle.Right - 20 + 2;
                                    item.NoCloseZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight * 3 + 4;
                                    item.NoCloseZone.Rectangle.Width = 20;
                                    item.NoCloseZone.Rectangle.Height = 20;

                                    gr.DrawRoundedRectangle(item.NoCloseZone.Rectangle, 4, "<<", this.itemBodyBackgroundBrush, 
                                        isClosePositionButtonHovered ? this.noButtonFontBrush.Color : this.putItemMaskColor, null, 
                                        false, Utils.StringFormatCenterCenter, Resources.Fonts.ChartIconsFont12, false, false, 2);

                                    // The put's PnL box ends at the panel's right edge: Right-90
                                    // to Right, inset to Right-86 through Right-4.
                                    item.NoPnLZone.Rectangle.X = item.generalZone.Rectangle.Right - buttonWidth - 15;
                                    item.NoPnLZone.Rectangle.Y = item.generalZone.Rectangle.Y + itemHeight * 3;
                                    item.NoPnLZone.Rectangle.Width = buttonWidth + 15;
                                    item.NoPnLZone.Rectangle.Height = itemHeight;
                                    item.NoPnLZone.Rectangle.Inflate(-4, -4);
                                    
                                    gr.DrawRoundedRectangle(item.NoPnLZone.Rectangle, 4, string.Empty, this.itemBodyBackgroundBrush, 
                                        Color.Yellow, this.itemBodyBackgroundPen, false, 
                                        Utils.StringFormatCenterCenter, this.generalBodyMessageFont, false, false, 2);

                                    item.YesQntZone.Rectangle.Inflate(-4, 0);
                                    var putPnLItemExt = item.PutPosition.NetPnL ?? item.PutPosition.GrossPnL;
                                    if (putPnLItemExt != null)
                                    {
                                        gr.DrawString(putPnLItemExt.Format() ?? "0", this.generalBodyMessageFont, this.noButtonFontBrush, item.NoPnLZone.Rectangle, Utils.StringFormatCenterCenter);
                                    }
                                }
                            }
                        }
                    }
                }
                
                // Restores the smoothing mode and clip saved before the loop.
                gr.SmoothingMode = prevSmoothingMode;
                gr.SetClip(prevClip);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }
        
        /// <summary>
        /// Rebuilds every colour, brush, pen and font from the selected theme. The constructor
        /// calls it once so Draw never finds these fields unset, and later calls replace them with
        /// the new theme's values.
        /// </summary>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);

            this.putItemMaskColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
            this.putItemHeaderColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            this.callItemMaskColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.WarningColor);
            this.callItemHeaderColor = Application.Instance.Themes.SelectedTheme.WarningColor;
            
            this.qtyPnLFontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
            this.qtyBuyFontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.BuyColor);
            this.qtySellFontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SellColor);
            
            this.itemHeaderBackgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
            this.itemHeaderBackgroundPen = new Pen(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
            this.itemBodyBackgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            this.itemBodyBackgroundPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            this.generalBodyMessageBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);

            this.yesButtonFontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.BuyColor);
            this.noButtonFontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SellColor);
            this.yesButtonPen = new Pen(Application.Instance.Themes.SelectedTheme.BuyColor);
            this.noButtonPen = new Pen(Application.Instance.Themes.SelectedTheme.SellColor);
            this.yesButtonHoverBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.BuyHoverColor);
            this.noButtonHoverBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SellHoverColor);
            this.yesButtonHoverPen = new Pen(Application.Instance.Themes.SelectedTheme.BuyHoverColor);
            this.noButtonHoverPen = new Pen(Application.Instance.Themes.SelectedTheme.SellHoverColor);
            this.symbolHeaderFont = new Font(Resources.Fonts.Element, 14, FontStyle.Bold, GraphicsUnit.Pixel);
            this.generalBodyMessageFont = new Font(Resources.Fonts.Element, 11, FontStyle.Regular, GraphicsUnit.Pixel);
        }

        /// <summary>
        /// Updates hover state from the rectangles of the last Draw. Inside the open panel it only
        /// tracks which zone is under the cursor. Elsewhere it sets expandedItem to the marker
        /// under the cursor, or to null. A redraw is requested only when something changed, and the
        /// move is consumed while expandedItem is set.
        /// </summary>
        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            if (this.Visible == false || this.Enabled == false)
            {
                // Forgetting the point makes AllowTrackCursor report true while the renderer is
                // off.
                this.mouseMovePoint = Point.Empty;
                return base.ProcessMouseMove(e);
            }
            
            this.mouseMovePoint = e.Location;

            var hoverItem = this.GetItemInPoint(e.Location);
            // A click collapses every item except the clicked one, so after any click at most one
            // item is open. This picks the first open item as the panel to hit-test.
            var itemWhereMouseIn = this.items.FirstOrDefault(x => !x.Collapsed);
            
            if (itemWhereMouseIn != null && itemWhereMouseIn.generalZone.Rectangle.Contains(e.Location))
            {
                var zone = itemWhereMouseIn.HitTest(e.Location);
                if (zone != itemWhereMouseIn.CurrentHoveredZone)
                {
                    itemWhereMouseIn.CurrentHoveredZone = zone;
                    e.NeedRedraw = true;
                }
            }
            else if (hoverItem != this.expandedItem)
            {
                // Moving onto another marker, or off all markers, changes the hovered item; a null
                // result clears the hover label.
                this.expandedItem = hoverItem;
                e.NeedRedraw = true;
            }

            if (this.expandedItem != null)
            {
                // Updates the hovered item's zone on every move, even outside its panel. Returning
                // true keeps the base handler from also processing the move.
                this.expandedItem.CurrentHoveredZone = this.expandedItem.HitTest(e.Location);
                return true;
            }
            
            return base.ProcessMouseMove(e);
        }
        
        /// <summary>
        /// A left click inside the open panel runs the click action of the zone found by the last
        /// mouse move, so a zone fires only after a move over it. A click on a marker collapses all
        /// other items and toggles that one. The base handler runs in every case.
        /// </summary>
        public override bool ProcessMouseClick(ChartMouseNativeEventArgs e)
        {
            if (e.Button != MouseButtons.Left || this.Visible == false || this.Enabled == false)
                return base.ProcessMouseClick(e);

            var itemWhereMouseIn = this.items.FirstOrDefault(x => !x.Collapsed);
            if (itemWhereMouseIn != null && itemWhereMouseIn.generalZone.Rectangle.Contains(e.Location))
            {
                // Nothing happens when the pointer is on a part of the panel with no zone or no
                // action.
                itemWhereMouseIn.CurrentHoveredZone?.ClickAction?.Invoke();
            }
            else if (this.expandedItem != null)
            {
                // IsMouseOut is true for every item except the hovered one, so this collapses all
                // other items before toggling the hovered one. Clicking an open item's marker
                // closes it.
                this.items.Where(this.IsMouseOut).ToList().ForEach(ControlBasic => ControlBasic.Collapsed = true);
                this.expandedItem.Collapsed = !this.expandedItem.Collapsed;
            }

            return base.ProcessMouseClick(e);
        }
        
        /// <summary>
        /// Returns true for left presses on the open panel or on a hovered marker, without passing
        /// them to the base handler. Other presses go to the base handler.
        /// </summary>
        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            if (e.Button != MouseButtons.Left || this.Visible == false || this.Enabled == false)
                return base.ProcessMouseDown(e);
            
            var itemWhereMouseIn = this.items.FirstOrDefault(x => !x.Collapsed);
            if (itemWhereMouseIn != null && itemWhereMouseIn.generalZone.Rectangle.Contains(e.Location))
            {
                return true;
            }

            if (this.expandedItem != null)
            {
                return true;
            }
            
            return base.ProcessMouseDown(e);
        }

        /// <summary>
        /// Returns the first item whose marker rectangle, as stored by the last Draw, contains the
        /// point, or null when none does.
        /// </summary>
        private ChartEventTradingRendererItem GetItemInPoint(Point mousePosition)
        {
            foreach (ChartEventTradingRendererItem item in this.items)
            {
                if (item.Rectangle.Contains(mousePosition))
                    return item;
            }
            return null;
        }
        
        /// <summary>
        /// True when the last recorded mouse point lies on the item's marker or on its panel
        /// rectangle.
        /// </summary>
        private bool IsMouseIn(ChartEventTradingRendererItem item)
        {
            return item.Rectangle.Contains(this.mouseMovePoint) || item.generalZone.Rectangle.Contains(this.mouseMovePoint);
        }
        
        /// <summary>
        /// True for every item except expandedItem, whatever the mouse position. ProcessMouseClick
        /// uses it to pick the items to collapse.
        /// </summary>
        private bool IsMouseOut(ChartEventTradingRendererItem item)
        {
            return item != this.expandedItem;
        }

        /// <summary>
        /// Buys the given option at market with OrderQuantity after checking the lot limits, asks
        /// for confirmation, and places the order on a background task. It returns quietly when the
        /// option has no market order type, and shows an error when the quantity or validation
        /// check fails.
        /// </summary>
        private void HandleZoneQuote(Symbol symbol)
        {
            var orderType = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).FirstOrDefault(p => p.Behavior == OrderTypeBehavior.Market);
            if (orderType == null)
                return;

            // With MinLot 1 and MaxLot 100, a quantity of 0.5 or 150 is rejected before any
            // request is built.
            if (this.OrderQuantity < symbol.MinLot)
            {
                Application.Instance.Notifications.ShowError("Quantity should be more 0");
                return;
            }
            if (this.OrderQuantity > symbol.MaxLot)
            {
                Application.Instance.Notifications.ShowError("More then maximum value");
                return;
            }
            // The quantity must be an exact multiple of LotStep. Decimal % is used, so 1 with a
            // step of 0.1 leaves no remainder.
            if ((decimal)this.OrderQuantity % (decimal)symbol.LotStep != 0)
            {
                Application.Instance.Notifications.ShowError("Quantity should contains by " + symbol.LotStep + " Lot");
                return;
            }

            // Falls back to the option's default account when the chart has none.
            var account = this.chart.Model.Account ?? symbol.GetDefaultAccount();
            // The side is always Buy: the Yes zone buys calls and the No zone buys puts. The first
            // time-in-force that the market type allows is used.
            var requestParameters = new PlaceOrderRequestParameters
            {
                Account = account,
                Symbol = symbol,
                OrderTypeId = orderType.Id,
                Quantity = this.OrderQuantity,
                Side = Side.Buy,
                TimeInForce = orderType.AllowedTifs.First(),
                SendingSource = "Chart"
            };

            // The order type validates the request before the confirmation is shown, so a request
            // that fails here is never offered for confirmation.
            var validationResult = orderType.ValidateOrderRequestParameters(requestParameters);
            if (validationResult.State == ValidateState.Fail)
            {
                Application.Instance.Notifications.ShowError(validationResult.Reason);
                Core.Instance.Loggers.Log("ChartEventTradingRenderer" + (object)requestParameters + ":" + validationResult.Reason, LoggingLevel.Trading);

                return;
            }

            // The confirmation text follows the user's lot-display setting for this symbol type.
            string text = orderType?.GetConfirmMessage(requestParameters, new BusinessLayer.FormatSettings
            {
                DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(requestParameters.Symbol.SymbolType)
            });

            // The order is placed only on Yes, on a separate task so the confirmation callback
            // returns at once. The task's result is not inspected.
            Application.Instance.Notifications.ShowConfirmation(text, (x) =>
            {
                if (x != MessageBoxResult.Yes)
                    return;

                Task.Factory.StartNew(() =>
                {
                    return Core.Instance.PlaceOrder(requestParameters);
                });
            }, "TradingControl_ConfirmOrderSend");
        }

        /// <summary>
        /// Collects the positions on the symbol and account at click time. After confirmation, it
        /// closes each one for its full quantity on a background task. It is static and depends
        /// only on its arguments and Core.
        /// </summary>
        private static void HandleZoneClosePosition(Symbol symbol, Account account)
        {
            var item = Core.Instance.Positions
                .Where(x => x.Symbol == symbol)
                .Where(x => x.Account == account)
                .ToArray();

            // With no matching position, no confirmation is shown.
            if (item.Any() == false)
                return;

            Application.Instance.Notifications.ShowConfirmation(
                $"{"Close the position  "}{symbol}{" ?"}",
                x =>
                {
                    // The answer is checked inside the task, so a No still starts a task, which
                    // returns at once.
                    Task.Factory.StartNew(() =>
                    {
                        if (x != MessageBoxResult.Yes)
                            return;

                        // Closes the positions captured at click time; positions opened after the
                        // click are not included.
                        foreach (Position t in item)
                        {
                            Core.Instance.ClosePosition(new ClosePositionRequestParameters
                            {
                                Position = t,
                                CloseQuantity = t.Quantity,
                                SendingSource = "RightClickMenu"
                            });
                        }
                    });
                },
                "uidtabsblocks_headertextleftpanel_positionslabelclose"
            );
        }

        private void OnPositionAdded(Position position)
        {
            this.RefreshPositions();
        }
        
        private void OnPositionRemoved(Position position)
        {
            this.RefreshPositions();
        }
        
        /// <summary>
        /// Repaints on each quote for a subscribed option, so the panel's ask prices stay current.
        /// </summary>
        private void OnNewQuote(Symbol symbol, MessageQuote quote)
        {
            this.chart?.RedrawBuffer();
        }
    }
}
