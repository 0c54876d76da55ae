/*
 * Draws one column of a depth-of-market ladder, with one row per price level, and turns mouse
 * clicks on that column into order placement or market-order close requests. Draw walks
 * DOMData.Items from top to bottom, one row per Tick_HeightPixel. It asks the subclass for each
 * row's quantity through GetAvailableQuantity and for frame totals through GetTotalInfo, then
 * paints the side background, the quantity bar, optional MBO markers, the text and the hover
 * outline. Mouse moves store CursorPosition, and MouseOnPrice turns it into a price that both the
 * hover outline and the left-click order path use. The Settings getter publishes colors, MBO
 * options and the click-to-trade switch, and the setter reads those same entries back into the
 * color resources and flags.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper.Renderers
{
    /// <summary>
    /// Abstract base for quantity cells: subclasses decide which quantity each row shows and what
    /// totals scale the bars, while this class owns drawing, mouse trading and settings.
    /// </summary>
    internal abstract class DOMRendererCell : DOMRendererBase, IScalperRendererObject
    {
        #region Fields

        /// <summary>
        /// Selects which side the cell shows and which side a click trades; the constructor sets
        /// ALL. It also picks which model flag MBOMode writes to.
        /// </summary>
        private DataType _dataType;
        /// <summary>
        /// Gates every MBO feature: when false, Draw skips MBO layout and markers and Settings
        /// omits the MBO entries, whatever MBOMode holds.
        /// </summary>
        private bool _enabledMBO;
        /// <summary>
        /// Written only through the MBOMode property so that the data model's MBO request flag
        /// stays in step with it.
        /// </summary>
        private bool _mboMode;
        private bool _allowFormatQuantity;

        /// <summary>
        /// Maps a quantity to an optional foreground brush and bar brush, contributes its own
        /// settings entries, and is disposed in Dispose before the base.
        /// </summary>
        private readonly CellColorResources _cellColorResources;
        /// <summary>
        /// Supplies the current place-order parameters for a chosen order type and performs the
        /// placement on left click.
        /// </summary>
        private readonly IGetOrderParameters _getOrderParameters;
        /// <summary>
        /// Read for its selected OrderType, which decides the trigger/limit price and the side in
        /// both the hover outline and the click path.
        /// </summary>
        private readonly IScalperLimitOrderInteractionObject _scalperLimitOrderInteractionObject;
        /// <summary>
        /// Receives Close(price) on a right-button press.
        /// </summary>
        private readonly IScalperMarketOrderInteractionObject _scalperMarketOrderInteractionObject;
        /// <summary>
        /// Text color for bid rows when the cell color resources give no foreground brush; the
        /// theme sets it to the primary text color.
        /// </summary>
        private readonly TradingPlatform.PresentationLayer.Renderers.ColorResource _fontBidColorResource;
        private readonly TradingPlatform.PresentationLayer.Renderers.ColorResource _fontAskColorResource;
        /// <summary>
        /// Bid and ask bar colors. They also fill the MBO markers, and their color at alpha 50
        /// tints the MBO bar background; the theme sets them to buy/sell at alpha 100.
        /// </summary>
        private readonly TradingPlatform.PresentationLayer.Renderers.ColorResource _rectBidMouseColorResource;
        private readonly TradingPlatform.PresentationLayer.Renderers.ColorResource _rectAskMouseColorResource;
        /// <summary>
        /// Pens for the hover outline that previews the side a click would create: buy for one,
        /// sell for the other.
        /// </summary>
        private readonly TradingPlatform.PresentationLayer.Renderers.ColorResource _newOrderRectenagleBuyColorResource;
        private readonly TradingPlatform.PresentationLayer.Renderers.ColorResource _newOrderRectenagleSellColorResource;

        /// <summary>
        /// Each back color is kept paired with its brush by the property setters; a null brush
        /// means that side gets no background fill.
        /// </summary>
        private Color _bidsBackColor;
        protected Brush bidsBackBrush;
        private Color _asksBackColor;
        protected Brush asksBackBrush;

        /// <summary>
        /// Master switch for click trading. MouseOnPrice also depends on it, so turning it off both
        /// ignores clicks and hides the hover outline.
        /// </summary>
        private bool _enableCreateOrderByClickToDOM;

        /// <summary>
        /// Last mouse location in the same coordinates as Rectangle; null after the mouse leaves
        /// the cell.
        /// </summary>
        private Point? _cursorPosition;

        /// <summary>
        /// Order size threshold for MBO markers: only orders with Size strictly greater than this
        /// are painted, so a size equal to the filter is skipped.
        /// </summary>
        public double _mboFilter;
        /// <summary>
        /// When true, each marker is drawn one pixel narrower, leaving a visible gap between
        /// neighbouring orders.
        /// </summary>
        private bool _mboDrawBorders;
        /// <summary>
        /// Set by a right-button press so that the following ProcessMouseUp reports the event as
        /// handled once.
        /// </summary>
        private bool _isLeftButtonPressed;
        /// <summary>
        /// Window whose Bounds position the notifications shown when mouse trading is off.
        /// </summary>
        private readonly INativeWindow _menuWindow;
        /// <summary>
        /// Format for MBO marker labels: centered both ways, single line, ellipsis trimming.
        /// </summary>
        private readonly StringFormat _stringFormat;

        #endregion

        #region Properties

        internal DataType DataType
        {
            get => _dataType;
            set => _dataType = value;
        }

        protected bool EnabledMBO
        {
            get => _enabledMBO;
            set => _enabledMBO = value;
        }

        /// <summary>
        /// The setter pushes the value to the model flag that matches DataType at the moment of
        /// assignment: ask items, bid items, or both. When DOMDataModel is null, only the field
        /// changes.
        /// </summary>
        private bool MBOMode
        {
            get => _mboMode;
            set
            {
                _mboMode = value;
                if (DOMDataModel != null)
                {
                    switch (DataType)
                    {
                        case DataType.ASKS:
                            DOMDataModel.GetMBOAskItems = _mboMode;
                            break;
                        case DataType.BIDS:
                            DOMDataModel.GetMBOBidItems = _mboMode;
                            break;
                        case DataType.ALL:
                            DOMDataModel.GetMBOBidAskItems = _mboMode;
                            break;
                    }
                }
            }
        }

        protected bool AllowFormatQuantity
        {
            get => _allowFormatQuantity;
            set => _allowFormatQuantity = value;
        }

        /// <summary>
        /// Written only by the Settings setter; compared against each order's Size in Draw.
        /// </summary>
        internal double MBOFilter
        {
            get => this._mboFilter;
            private set => this._mboFilter = value;
        }

        internal bool MBODrawBorders
        {
            get => this._mboDrawBorders;
            private set => this._mboDrawBorders = value;
        }

        /// <summary>
        /// Setting a non-empty color builds a new SolidBrush; Color.Empty clears the brush, so Draw
        /// skips that side's fill.
        /// </summary>
        public Color BidsBackColor
        {
            get => _bidsBackColor;
            protected set
            {
                _bidsBackColor = value;

                if (value.IsEmpty)
                {
                    bidsBackBrush = null;
                    return;
                }

                bidsBackBrush = new SolidBrush(_bidsBackColor);
            }
        }

        /// <summary>
        /// Same pairing as BidsBackColor, for the ask side.
        /// </summary>
        public Color AsksBackColor
        {
            get => _asksBackColor;
            protected set
            {
                _asksBackColor = value;

                if (value.IsEmpty)
                {
                    asksBackBrush = null;
                    return;
                }

                asksBackBrush = new SolidBrush(_asksBackColor);
            }
        }

        /// <summary>
        /// True only when the symbol is not synthetic, click trading is enabled, the model is not
        /// mouse-trading locked, and the platform reports ORDER_PLACE as allowed. Any exception is
        /// logged and counted as false. It is evaluated for every drawn row through
        /// DrawSideMenuItem and on each left click.
        /// </summary>
        public bool IsMouseTraidingOn
        {
            get
            {
                try
                {
                    if (IsSyntheticSymbol)
                    {
                        return false;
                    }

                    if (!_enableCreateOrderByClickToDOM)
                    {
                        return false;
                    }

                    // The permission check runs against the account and symbol of the displayed
                    // DOM data.
                    var allowedResult = TradingOperations.IsAllowed(TradingOperation.ORDER_PLACE, new TradingOperationParameters
                    {
                        Account = DOMData.Account,
                        Symbol = DOMData.Symbol
                    });

                    return !DOMDataModel.IsMouseTradingLocked && allowedResult.Status == TradingOperationStatus.ALLOWED;
                }
                catch (Exception exp01)
                {
                    Core.Instance.Loggers.Log(exp01);
                    return false;
                }
            }
        }

        private bool IsSyntheticSymbol
        {
            get
            {
                // Null DOMData or Symbol yields false, so a missing symbol is not treated as
                // synthetic.
                return DOMData?.Symbol?.SymbolType == SymbolType.SYNTHETIC;
            }
        }

        private Point? CursorPosition
        {
            get => _cursorPosition;
            set => _cursorPosition = value;
        }

        /// <summary>
        /// NaN unless a cursor position exists inside this cell's rectangle and click trading is
        /// on; otherwise PixelToPrice converts the cursor Y, relative to Rectangle.Y, into a ladder
        /// price.
        /// </summary>
        public double MouseOnPrice
        {
            get => CursorPosition.HasValue && Rectangle.Contains(CursorPosition.Value) && _enableCreateOrderByClickToDOM ? DOMDataModel.PixelToPrice(Rectangle.Y, CursorPosition.Value.Y) : double.NaN;
        }

        /// <summary>
        /// Chooses the hover outline color with the same rules ProcessMouseDown uses to choose a
        /// side. Example with bid 100 and ask 101 in an ALL column: a cursor at 99 gives buy for a
        /// limit order and sell for a stop order, while 102 gives sell for limit and buy for stop.
        /// </summary>
        public Pen NewOrderRectanglePen
        {
            get
            {
                switch (DataType)
                {
                    case DataType.ALL:
                        var price = MouseOnPrice;
                        // A null order type counts as non-stop here, because the null-conditional
                        // comparison with Stop is then true.
                        var orderType = _scalperLimitOrderInteractionObject.OrderType;

                        // Prices strictly inside the spread get the buy pen, although a click
                        // there is rejected with an error.
                        if (price > DOMData.Symbol.Bid && price < DOMData.Symbol.Ask)
                        {
                            return _newOrderRectenagleBuyColorResource.Pen;
                        }

                        if (price <= DOMData.Symbol.Bid)
                        {
                            if (orderType?.Behavior != OrderTypeBehavior.Stop)
                            {
                                return _newOrderRectenagleBuyColorResource.Pen;
                            }

                            return _newOrderRectenagleSellColorResource.Pen;
                        }

                        if (price >= DOMData.Symbol.Ask)
                        {
                            if (orderType?.Behavior != OrderTypeBehavior.Stop)
                            {
                                return _newOrderRectenagleSellColorResource.Pen;
                            }

                            return _newOrderRectenagleBuyColorResource.Pen;
                        }

                        // Reached when no comparison holds, for example when MouseOnPrice is NaN
                        // and every comparison is false.
                        return _newOrderRectenagleBuyColorResource.Pen;
                    // Single-side columns ignore order behavior: an ask column always previews
                    // sell and a bid column always previews buy.
                    case DataType.ASKS:
                        return _newOrderRectenagleSellColorResource.Pen;
                    case DataType.BIDS:
                    default:
                        return _newOrderRectenagleBuyColorResource.Pen;
                }
            }
        }

        #endregion

        #region Constructors
        /// <summary>
        /// Конструктор
        /// </summary>
        public DOMRendererCell(ScalperGeneralSettings owner, Level2ModelBase DOMData, IModifierKeys modifierKeysObject, IGetOrderParameters getOrderParameters, IScalperLimitOrderInteractionObject scalperLimitOrderInteractionObject, IScalperMarketOrderInteractionObject scalperMarketOrderInteractionObject, INativeWindow parentWindow) : base(owner, DOMData, modifierKeysObject)
        {
            // Layout defaults: centered content with ellipsis trimming. Later Settings can
            // override the trimming.
            _horizontalAlignment = HorizontalAlignmentType.Center;
            _verticalAlignment = VerticalAlignmentType.Center;
            ContentAligment = NativeAlignment.Center;
            _stringTrimming = TextTrimmingType.Ellipsis;

            AllowCustomizeForeColor = false;
            AllowTotalFiltration = true;

            // Cell starts as a two-sided column with MBO off and quantity formatting on;
            // subclasses may change these after the base constructor.
            DataType = DataType.ALL;
            EnabledMBO = false;
            AllowFormatQuantity = true;
            IsSupportedHighlightingSpread = false;


            // Every color resource is created empty here and receives real colors from
            // OnThemeChanged or the Settings setter.
            _cellColorResources = new CellColorResources();

            _fontAskColorResource = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            _fontBidColorResource = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            _rectBidMouseColorResource = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            _rectAskMouseColorResource = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            _newOrderRectenagleBuyColorResource = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            _newOrderRectenagleSellColorResource = new TradingPlatform.PresentationLayer.Renderers.ColorResource();

            _getOrderParameters = getOrderParameters;
            _scalperLimitOrderInteractionObject = scalperLimitOrderInteractionObject;
            _scalperMarketOrderInteractionObject = scalperMarketOrderInteractionObject;
            _menuWindow = parentWindow;

            // Single-line centered format with character ellipsis, used only for the MBO marker
            // labels.
            _stringFormat = new StringFormat()
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center,
                Trimming = StringTrimming.EllipsisCharacter,
                FormatFlags = StringFormatFlags.NoWrap,
            };

            _enableCreateOrderByClickToDOM = true;
            // Starts at (0,0) rather than null, so MouseOnPrice can yield a price before any mouse
            // move if the rectangle contains the origin.
            CursorPosition = new Point(0, 0);
        }
        #endregion

        #region Abstract methods
        /// <summary>
        /// Метод для получения информации об общих количествах на наборе ценовых уровеней
        /// </summary>
        protected abstract (double, double) GetTotalInfo();

        /// <summary>
        /// Метод для возврата доступного количество инструмента в заявках на выбранном уровне
        /// </summary>
        protected abstract double GetAvailableQuantity(ScalperDataItemBase item);
        #endregion

        #region Public methods
        /// <inheritdoc />
        public override void Dispose()
        {
            // The cell color resources are released before the base dispose.
            _cellColorResources.Dispose();
            base.Dispose();
        }

        /// <inheritdoc />
        public override void Draw(Graphics gr)
        {
            // The base draws first. The early returns then skip all quantity rendering when there
            // is no data or the cell is hidden.
            base.Draw(gr);

            if (DOMData == null)
            {
                return;
            }

            if (!Visible)
            {
                return;
            }

            // Content font if one is set, otherwise the terminal's main text font; the same font
            // is used for measuring and drawing.
            var font = ContentFont ?? terminal.MainTextFont;

            // Блок отрисовки заданий на фон колонки
            try
            {
                // Side background: records the pixel top of the first ask, spread and bid rows,
                // each Rectangle.Y + index * Tick_HeightPixel. Example: Y=10, tick 20, first ask
                // at index 0, spread at 5, first bid at 6 gives askTop 10, spreadTop 110, bidTop
                // 130.
                if (bidsBackBrush != null || asksBackBrush != null)
                {
                    var askTop = int.MaxValue;
                    var bidTop = int.MaxValue;
                    var spreadTop = int.MaxValue;
                    for (var i = 0; i < DOMData.Items.Count; i++)
                    {
                        var priceItem = DOMData.Items[i];
                        if (priceItem.Type == ScalperDataItemType.Ask && askTop == int.MaxValue)
                        {
                            askTop = Rectangle.Y + i * DOMData.Tick_HeightPixel;
                        }

                        if (priceItem.Type == ScalperDataItemType.Spread && spreadTop == int.MaxValue)
                        {
                            spreadTop = Rectangle.Y + i * DOMData.Tick_HeightPixel;
                        }

                        if (priceItem.Type == ScalperDataItemType.Bid && bidTop == int.MaxValue)
                        {
                            bidTop = Rectangle.Y + i * DOMData.Tick_HeightPixel;
                        }
                    }

                    // Because every found row is at or below Rectangle.Y, the ask fill always
                    // starts at the cell top. A missing bid row puts bidTop at the bottom, and a
                    // missing spread row makes asks run down to the first bid.
                    askTop = Math.Min(Rectangle.Y, askTop);
                    bidTop = Math.Min(Rectangle.Bottom, bidTop);
                    spreadTop = Math.Min(spreadTop, bidTop);

                    // In the example, asks fill 10..110 and bids fill 130 to the bottom, leaving
                    // the spread rows 110..130 for row-level painting.
                    if (asksBackBrush != null && spreadTop - askTop > 0)
                    {
                        gr.FillRectangle(asksBackBrush, new Rectangle(Rectangle.X, askTop, Rectangle.Width, spreadTop - askTop));
                    }

                    if (bidsBackBrush != null)
                    {
                        if (Rectangle.Bottom - bidTop > 0)
                        {
                            gr.FillRectangle(bidsBackBrush, new Rectangle(Rectangle.X, bidTop, Rectangle.Width, Rectangle.Bottom - bidTop));
                        }
                    }
                }
            }
            catch (Exception exp01)
            {
                // A failure in the background block is logged, and rows are still drawn.
                Core.Instance.Loggers.Log(exp01);
            }

            // Totals are fetched once per frame: the MBO unit quantity (also shown as MBO text)
            // and the maximum quantity that scales the bars in DrawBackground.
            var (mboUnitQty, maxQty) = GetTotalInfo();

            for (var i = 0; i < DOMData.Items.Count; i++)
            {
                var priceItem = DOMData.Items[i];
                var top = Rectangle.Y + i * DOMData.Tick_HeightPixel;
                var availableQuantity = GetAvailableQuantity(priceItem);

                // Empty rows and rows of the opposite side still get the hover outline, so a user
                // can aim a click at a price with no quantity.
                if (availableQuantity <= 0)
                {
                    DrawSideMenuItem(gr, priceItem, top);
                    continue;
                }

                if (priceItem.Type == ScalperDataItemType.Bid && DataType == DataType.ASKS)
                {
                    DrawSideMenuItem(gr, priceItem, top);
                    continue;
                }

                if (priceItem.Type == ScalperDataItemType.Ask && DataType == DataType.BIDS)
                {
                    DrawSideMenuItem(gr, priceItem, top);
                    continue;
                }

                var rect = new Rectangle(Rectangle.X, top, Rectangle.Width, DOMData.Tick_HeightPixel);

                // Quantity text is either terminal-formatted, with lots depending on symbol type,
                // or the raw double string when formatting is off.
                var formattedValue = AllowFormatQuantity ? terminal.FormattedValueProvider.FormatQuantity(availableQuantity, DOMData.Symbol, global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(DOMData.Symbol.SymbolType)) : availableQuantity.ToString();
                var qtyWidth = gr.MeasureString(formattedValue, font).Width;
                // maxQuantityWidth only grows here, by measured text width plus 10 pixels, so it
                // tracks the widest quantity seen.
                maxQuantityWidth = Math.Max(maxQuantityWidth, (int)qtyWidth + 10);

                // The quantity-based colors come first for the text; without them, text uses the
                // side's font color.
                var (cellForeBrush, cellMiniBackBrush) = _cellColorResources.GetColorResource(availableQuantity);

                var fontBrush = cellForeBrush ?? (priceItem.Type == ScalperDataItemType.Bid ? _fontBidColorResource.Brush : _fontAskColorResource.Brush);

                // Any non-bid row uses the ask background. The item's own CellBrush, from the base
                // GetItem, overrides either.
                var backBrush = priceItem.Type == ScalperDataItemType.Bid ? bidsBackBrush : asksBackBrush;

                var item = GetItem(priceItem);
                if (item.CellBrush != null)
                {
                    backBrush = item.CellBrush;
                }

                if (backBrush != null)
                {
                    gr.FillRectangle(backBrush, rect);
                }

                // An item font brush overrides both the quantity-based and the side text colors.
                if (item.FontBrush != null)
                {
                    fontBrush = item.FontBrush;
                }

                // quantityRect is the area for the bar and markers, and mboQuantityRectangle is
                // where the main quantity text goes; both start as the full row.
                var quantityRect = rect;
                var mboQuantityRectangle = rect;

                // In MBO mode, room for the unit-quantity text (width + 3) is carved out of the
                // bar. Near alignment shifts the bar right, Far shrinks it from the right, and
                // Center replaces the text rectangle with Rectangle.Empty.
                if (EnabledMBO && MBOMode)
                {
                    var itemAvailableQuantityText = terminal.FormattedValueProvider.FormatQuantity(mboUnitQty, DOMData.Symbol, global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(DOMData.Symbol.SymbolType));
                    var wItemAvailableQuantity = (int)gr.MeasureString(itemAvailableQuantityText, font).Width + 3;
                    if (contentStringFormat.Alignment == StringAlignment.Near)
                    {
                        quantityRect = new Rectangle(rect.X + wItemAvailableQuantity, rect.Y, rect.Width - wItemAvailableQuantity, rect.Height);
                    }
                    else if (contentStringFormat.Alignment == StringAlignment.Far)
                    {
                        quantityRect = new Rectangle(rect.X, rect.Y, rect.Width - wItemAvailableQuantity, rect.Height);
                    }
                    else if (contentStringFormat.Alignment == StringAlignment.Center)
                    {
                        mboQuantityRectangle = Rectangle.Empty;
                    }
                }

                // Bar brush: the side color by default, replaced by the quantity-based bar brush,
                // and in MBO mode by a temporary alpha-50 side brush when the unit and maximum
                // totals differ.
                Brush miniBrush = null;
                Brush mboBackBrush = null;
                miniBrush = (SolidBrush)(priceItem.Type == ScalperDataItemType.Bid ? _rectBidMouseColorResource.Brush : _rectAskMouseColorResource.Brush);
                if (cellMiniBackBrush != null)
                {
                    miniBrush = cellMiniBackBrush;
                }

                if (EnabledMBO && MBOMode)
                {
                    var borderColor = ((SolidBrush)(priceItem.Type == ScalperDataItemType.Bid ? _rectBidMouseColorResource.Brush : _rectAskMouseColorResource.Brush)).Color;
                    if (mboUnitQty != maxQty)
                    {
                        miniBrush = mboBackBrush = new SolidBrush(Color.FromArgb(50, borderColor));
                    }
                }

                // quantityRect is passed by ref, so whatever rectangle DrawBackground leaves in it
                // positions the MBO markers below. The temporary MBO brush is disposed right after
                // the call.
                DrawBackground(gr, availableQuantity, maxQty, mboUnitQty, miniBrush, ref quantityRect);
                mboBackBrush?.Dispose();

                // Each order gets a width proportional to its share: Size / availableQuantity *
                // bar width. Orders 3 and 7 out of 10 on a 100-pixel bar give 30 and 70 pixels.
                if (EnabledMBO && MBOMode && priceItem.DetailedLevels != null)
                {
                    double xRect = quantityRect.Left;
                    var lastMarker = (int)Math.Round(xRect);
                    var markerRect = new Rectangle(0, quantityRect.Y, 0, quantityRect.Height);
                    foreach (var level2Item in priceItem.DetailedLevels)
                    {
                        var markerWidth = level2Item.Size / availableQuantity * quantityRect.Width;
                        // Rounding is reconciled so markers abut. For shares 33.6, 33.6 and 32.8
                        // from x=0: X0 W34, then X34 W34, then round(67.2)=67 is snapped to 68
                        // with width 33-1=32, ending exactly at 100.
                        var realMarkerX = (int)Math.Round(xRect);
                        var realMarkerW = (int)Math.Round(markerWidth);
                        if (realMarkerX > lastMarker)
                        {
                            realMarkerX = lastMarker;
                            realMarkerW++;
                        }
                        else if (realMarkerX < lastMarker)
                        {
                            realMarkerX = lastMarker;
                            realMarkerW--;
                        }

                        markerRect.X = realMarkerX;
                        markerRect.Width = realMarkerW;
                        // Orders at or below the filter are not painted, but they still advance
                        // xRect and lastMarker, leaving their slot empty.
                        if (level2Item.Size > MBOFilter)
                        {
                            var mboBrush = (SolidBrush)(priceItem.Type == ScalperDataItemType.Bid ? _rectBidMouseColorResource.Brush : _rectAskMouseColorResource.Brush);
                            if (MBODrawBorders)
                            {
                                // The one-pixel narrowing is undone after filling, so lastMarker
                                // and the next marker's snapping are unaffected.
                                markerRect.Width--;
                            }

                            gr.FillRectangle(mboBrush, markerRect);
                            if (MBODrawBorders)
                            {
                                markerRect.Width++;
                            }

                            var mboFormattedValue = terminal.FormattedValueProvider.FormatQuantity(level2Item.Size, DOMData.Symbol, global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(DOMData.Symbol.SymbolType));
                            // A label is drawn only when its text is narrower than the unrounded
                            // marker width. The rectangle is widened 30 pixels each side while
                            // drawing so the centered text is not ellipsised, then restored.
                            if (gr.MeasureString(mboFormattedValue, font).Width < markerWidth)
                            {
                                markerRect.Inflate(30, 0);
                                gr.DrawString(mboFormattedValue, font, fontBrush, markerRect, _stringFormat);
                                markerRect.Inflate(-30, 0);
                            }
                        }

                        xRect += markerWidth;
                        lastMarker = markerRect.Right;
                    }
                }

                // Two pixels of horizontal padding for the main quantity text, drawn with the base
                // content format.
                mboQuantityRectangle.Inflate(-2, 0);
                gr.DrawString(formattedValue, font, fontBrush, mboQuantityRectangle, contentStringFormat);

                // The hover outline is drawn after the text so it sits on top of the row.
                DrawSideMenuItem(gr, priceItem, top);

                // Rows flagged Last get the item's bracket pen outline through the base Draw
                // overload; rows without a pen get none.
                if (priceItem.AdditionalType.HasFlag(ScalperDataItemAdditionalType.Last) && item.BracketPen != null)
                {
                    Draw(gr, rect, item.BracketPen);
                }
            }
        }

        /// <summary>
        /// Outlines exactly the row whose price equals MouseOnPrice, inset one pixel on each side,
        /// using the side-preview pen. Any rule in IsMouseTraidingOn or MouseOnPrice suppresses it.
        /// </summary>
        private void DrawSideMenuItem(Graphics gr, ScalperDataItemBase priceItem, int top)
        {
            if (!IsMouseTraidingOn)
                return;

            if (double.IsNaN(MouseOnPrice))
                return;

            // Exact double equality: the row matches only when PixelToPrice returned that row's
            // price value.
            if (MouseOnPrice != priceItem.Price)
                return;

            var place = new Rectangle(Rectangle.X + 1, top + 1, Rectangle.Width - 2, DOMData.Tick_HeightPixel - 2);
            gr.DrawRectangle(NewOrderRectanglePen, place);
        }

        /// <inheritdoc />
        public override void OnThemeChanged()
        {
            // A theme change overwrites every color this cell owns, including ones loaded from
            // Settings. Bars use buy/sell at alpha 100, text uses the primary text color, and
            // outline pens use full-opacity buy/sell.
            base.OnThemeChanged();

            _rectBidMouseColorResource.Color = Color.FromArgb(100, global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.BuyColor);
            _fontBidColorResource.Color = global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            _rectAskMouseColorResource.Color = Color.FromArgb(100, global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SellColor);
            _fontAskColorResource.Color = global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            _newOrderRectenagleBuyColorResource.Color = global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.BuyColor;
            _newOrderRectenagleSellColorResource.Color = global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SellColor;
            _cellColorResources.OnThemeChanged();
        }

        /// <inheritdoc />
        public override bool ProcessMouseDown(ScalperMouseNativeEventArgs e)
        {
            // Returns false outside the cell or when click trading is off, leaving the event to
            // other handlers.
            if (!Rectangle.Contains(e.Location))
            {
                return false;
            }

            if (!_enableCreateOrderByClickToDOM)
            {
                return false;
            }

            switch (e.Button)
            {
                case TradingPlatform.BusinessLayer.Native.NativeMouseButtons.Left:
                    // The price is taken from the click Y, not from CursorPosition.
                    var price = DOMDataModel.PixelToPrice(Rectangle.Y, e.Y);
                    if (IsMouseTraidingOn)
                    {
                        // When trading is allowed, most early exits return true, so the click is
                        // consumed without an order. Invalid parameters and a price inside the
                        // spread return false instead.
                        if (DOMDataModel.HasNoData)
                        {
                            return true;
                        }

                        var orderType = _scalperLimitOrderInteractionObject.OrderType;
                        if (orderType == null)
                        {
                            Core.Instance.Loggers.Log(new Exception(StringResources.OrderTypeNotSelectedMessage()));
                            return true;
                        }

                        // In reduce-only mode, the click is consumed without an order unless the
                        // reduce-only rule reports ALLOWED for this account and symbol.
                        if (DOMDataModel.ReduceOnlyMode && Core.Instance.RulesManager.IsAllowed(StringResources.ReduceOnlyRuleName(), DOMDataModel.Account, DOMDataModel.Symbol).Status != TradingOperationStatus.ALLOWED)
                        {
                            return true;
                        }

                        // Parameters come from the current order entry state for the selected type
                        // and are then completed with the clicked price and side below.
                        var orderParams = _getOrderParameters?.CurrentPlaceOrderParameters(orderType);
                        if (orderParams == null)
                        {
                            Core.Instance.Loggers.Log(new Exception(StringResources.OrderParametersNotCreatedMessage()));
                            return true;
                        }

                        if (orderParams.OrderType == null)
                        {
                            Core.Instance.Loggers.Log(new ArgumentNullException(StringResources.OrderTypeArgumentName()));
                            return true;
                        }

                        if (!orderParams.IsValid())
                        {
                            return false;
                        }

                        // Stop-behavior orders get the clicked price as trigger price; all others
                        // get it as the order price.
                        if (orderType.Behavior == OrderTypeBehavior.Stop)
                        {
                            orderParams.TriggerPrice = price;
                        }
                        else
                        {
                            orderParams.Price = price;
                        }

                        // Side selection mirrors NewOrderRectanglePen. In an ALL column, a click
                        // at or below the bid buys for limit orders and sells for stops, and a
                        // click at or above the ask does the reverse.
                        switch (DataType)
                        {
                            case DataType.ALL:
                                // Prices strictly between bid and ask are rejected with an error
                                // notification and no order.
                                if (price > orderParams.Symbol.Bid && price < orderParams.Symbol.Ask)
                                {
                                    NotificatorExtensions.ShowError(global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Notifications, StringResources.PriceInsideSpreadMessage(), null);
                                    return false;
                                }

                                if (price <= orderParams.Symbol.Bid)
                                {
                                    if (orderType.Behavior == OrderTypeBehavior.Stop)
                                    {
                                        orderParams.Side = Side.Sell;
                                    }
                                    else
                                    {
                                        orderParams.Side = Side.Buy;
                                    }
                                }
                                else if (price >= orderParams.Symbol.Ask)
                                {
                                    if (orderType.Behavior == OrderTypeBehavior.Stop)
                                    {
                                        orderParams.Side = Side.Buy;
                                    }
                                    else
                                    {
                                        orderParams.Side = Side.Sell;
                                    }
                                }

                                break;
                            case DataType.BIDS:
                                orderParams.Side = Side.Buy;
                                break;
                            case DataType.ASKS:
                                orderParams.Side = Side.Sell;
                                break;
                        }

                        // Reduce-only mode sets the named boolean parameter to true, adding it
                        // when missing. The list is assigned back after Add so the parameters
                        // object receives the changed list.
                        if (DOMDataModel.ReduceOnlyMode)
                        {
                            var item = orderParams.AdditionalParameters.GetItemByName(StringResources.ReduceOnlyParameterName());

                            if (item == null)
                            {
                                item = new SettingItemBoolean(StringResources.ReduceOnlyParameterName(), true);
                                var list = orderParams.AdditionalParameters;
                                list.Add(item);
                                orderParams.AdditionalParameters = list;
                            }
                            else
                            {
                                item.Value = true;
                            }
                        }

                        // Orders are tagged with the scalper sending source; the placement result
                        // becomes this method's return value.
                        orderParams.SendingSource = StringResources.ScalperSendingSource();
                        return _getOrderParameters.TryPlaceOrder(orderParams, null);
                    }
                    else
                    {
                        // When mouse trading is off, a notification centred on the menu window
                        // explains why: a separate message for synthetic symbols, otherwise the
                        // general disabled message. The event is still reported as handled.
                        if (IsSyntheticSymbol)
                        {
                            NotificatorExtensions.ShowNotification(global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Notifications, StringResources.SyntheticSymbolTradingTitle(), string.Empty, StringResources.NotificationCaption(), NativeWindowDefaultPositionType.ManualWithCorrectingScreenBorders_CenterByPoint, _menuWindow.Bounds);
                        }
                        else
                        {
                            NotificatorExtensions.ShowNotification(global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Notifications, StringResources.MouseTradingDisabledTitle(), StringResources.MouseTradingDisabledMessage(), StringResources.NotificationCaption(), NativeWindowDefaultPositionType.ManualWithCorrectingScreenBorders_CenterByPoint, _menuWindow.Bounds);
                        }
                    }

                    break;

                // A right-button press asks the market-order object to close at the price under
                // the click and arms the flag that makes the next mouse-up count as handled.
                case TradingPlatform.BusinessLayer.Native.NativeMouseButtons.Right:
                    {
                        _isLeftButtonPressed = true;
                        var mouseOnPrice = DOMDataModel.PixelToPrice(Rectangle.Y, e.Y);
                        _scalperMarketOrderInteractionObject.Close(mouseOnPrice);
                        break;
                    }
            }

            return true;
        }

        /// <inheritdoc />
        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            ((DOMDataModelBase)DOMData).PauseScrollAnimation |= Rectangle.Contains(e.Location);
            // The preceding line only ever turns scroll-animation pause on while the pointer is
            // inside; ProcessMouseLeave turns it off. When the base handles the move, the cursor
            // position is not updated.
            if (base.ProcessMouseMove(e))
            {
                return true;
            }

            // The location is stored even outside the cell; MouseOnPrice checks containment
            // itself.
            CursorPosition = e.Location;
            return true;
        }

        /// <inheritdoc />
        public override bool ProcessMouseUp(ScalperMouseNativeEventArgs e)
        {
            // The base gets the first chance; otherwise only a mouse-up that follows a
            // right-button press is consumed, once.
            if (base.ProcessMouseUp(e))
            {
                return true;
            }

            if (_isLeftButtonPressed)
            {
                _isLeftButtonPressed = false;
                return true;
            }

            return false;
        }

        /// <inheritdoc />
        public override bool ProcessMouseLeave(EventArgs e)
        {
            ((DOMDataModelBase)DOMData).PauseScrollAnimation = false;
            // The preceding line resumes scroll animation. Clearing the cursor makes MouseOnPrice
            // NaN, so the hover outline disappears on the next draw.
            CursorPosition = null;
            return true;
        }

        #endregion

        /// <inheritdoc />
        public override IList<TradingPlatform.BusinessLayer.SettingItem> Settings
        {
            // Extends the base list. SortIndex places MBO entries at 214-216, bid colors at 220,
            // ask colors at 221, cell color entries at 225, the click switch at 315 and background
            // colors at 160/170.
            get
            {
                var items = base.Settings;
                var group = new TradingPlatform.BusinessLayer.SettingItemSeparatorGroup(string.Empty, 220);

                // MBO entries appear only when MBO is enabled; the filter and border options are
                // visible only while the MBO mode switch is true.
                if (EnabledMBO)
                {
                    var groupMboTitle = new TradingPlatform.BusinessLayer.SettingItemSeparatorGroup(string.Empty, 210);
                    items.Add(new TradingPlatform.BusinessLayer.SettingItemBooleanSwitcher(StringResources.MboModeSettingName(), MBOMode, 214)
                    {
                        Text = TradingPlatform.BusinessLayer.loc._(StringResources.MboModeSettingText(), null, StringResources.LocalizationContext()),
                        SeparatorGroup = groupMboTitle
                    });

                    var predicateMboMode = new TradingPlatform.BusinessLayer.SettingItemRelationVisibility(StringResources.MboModeSettingName(), new object[]
                    {
                        true
                    });

                    items.Add(new TradingPlatform.BusinessLayer.SettingItemDouble(StringResources.MboFilterSettingName(), MBOFilter, 215)
                    {
                        Text = TradingPlatform.BusinessLayer.loc._(StringResources.MboFilterSettingText(), null, StringResources.LocalizationContext()),
                        SeparatorGroup = groupMboTitle,
                        Minimum = 0,
                        Relation = predicateMboMode
                    });
                    items.Add(new TradingPlatform.BusinessLayer.SettingItemBoolean(StringResources.MboDrawBordersSettingName(), MBODrawBorders, 216)
                    {
                        Text = TradingPlatform.BusinessLayer.loc._(StringResources.MboDrawBordersSettingText(), null, StringResources.LocalizationContext()),
                        SeparatorGroup = groupMboTitle,
                        Relation = predicateMboMode
                    });
                }

                // Font/bar color pairs and outline colors are offered only for the sides this
                // column shows.
                if (DataType == DataType.BIDS || DataType == DataType.ALL)
                {
                    // Кисти для бидов
                    items.Add(new TradingPlatform.BusinessLayer.SettingItemPairColor(StringResources.BidsColorsSettingName(), new TradingPlatform.BusinessLayer.PairColor(_fontBidColorResource.Color, _rectBidMouseColorResource.Color, TradingPlatform.BusinessLayer.loc._(StringResources.FirstColorLabel(), null, StringResources.LocalizationContext()), TradingPlatform.BusinessLayer.loc._(StringResources.SecondColorLabel(), null, StringResources.LocalizationContext())), 0)
                    {
                        Text = TradingPlatform.BusinessLayer.loc._(StringResources.BidsColorsSettingText(), null, StringResources.LocalizationContext()),
                        SortIndex = 220,
                        SeparatorGroup = group,
                    });
                    // Кисти для бидов
                    items.Add(new TradingPlatform.BusinessLayer.SettingItemColor(StringResources.BuyOrderRectangleColorSettingName(), _newOrderRectenagleBuyColorResource.Color)
                    {
                        Text = TradingPlatform.BusinessLayer.loc._(StringResources.BuyOrderRectangleColorSettingText(), null, StringResources.LocalizationContext()),
                        SortIndex = 220,
                        SeparatorGroup = group,
                    });
                }

                if (DataType == DataType.ASKS || DataType == DataType.ALL)
                {
                    // Кисти для асков
                    items.Add(new TradingPlatform.BusinessLayer.SettingItemPairColor(StringResources.AsksColorsSettingName(), new TradingPlatform.BusinessLayer.PairColor(_fontAskColorResource.Color, _rectAskMouseColorResource.Color, TradingPlatform.BusinessLayer.loc._(StringResources.FirstColorLabel(), null, StringResources.LocalizationContext()), TradingPlatform.BusinessLayer.loc._(StringResources.SecondColorLabel(), null, StringResources.LocalizationContext())), 0)
                    {
                        Text = TradingPlatform.BusinessLayer.loc._(StringResources.AsksColorsSettingText(), null, StringResources.LocalizationContext()),
                        SortIndex = 221,
                        SeparatorGroup = group,
                    });
                    // Кисти для асков
                    items.Add(new TradingPlatform.BusinessLayer.SettingItemColor(StringResources.SellOrderRectangleColorSettingName(), _newOrderRectenagleSellColorResource.Color)
                    {
                        Text = TradingPlatform.BusinessLayer.loc._(StringResources.SellOrderRectangleColorSettingText(), null, StringResources.LocalizationContext()),
                        SortIndex = 221,
                        SeparatorGroup = group,
                    });
                }

                // The cell color resources add their own entries into the same separator group.
                items.AddRange(_cellColorResources.GetSettings(group, 225));

                items.Add(new TradingPlatform.BusinessLayer.SettingItemBoolean(StringResources.CreateOrderByClickSettingName(), _enableCreateOrderByClickToDOM, 315)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(StringResources.CreateOrderByClickSettingText(), null, StringResources.LocalizationContext()),
                    SeparatorGroup = group,
                });

                // Background colors exist only for two-sided columns and join the base's
                // background group when that entry is present; otherwise they have no group.
                if (DataType == DataType.ALL)
                {
                    //Кисти для фона
                    TradingPlatform.BusinessLayer.SettingItemSeparatorGroup groupBrushes = null;
                    var groupItem = items.GetItemByName(StringResources.BackgroundGroupSettingName());
                    if (groupItem != null)
                    {
                        groupBrushes = groupItem.SeparatorGroup;
                    }

                    items.Add(new TradingPlatform.BusinessLayer.SettingItemColor(StringResources.BidsBackColorSettingName(), BidsBackColor)
                    {
                        Text = TradingPlatform.BusinessLayer.loc._(StringResources.BidsBackColorSettingText(), null, StringResources.LocalizationContext()),
                        SortIndex = 160,
                        SeparatorGroup = groupBrushes,
                        AllowDisableColor = true,
                    });
                    //Кисти для фона
                    items.Add(new TradingPlatform.BusinessLayer.SettingItemColor(StringResources.AsksBackColorSettingName(), AsksBackColor)
                    {
                        Text = TradingPlatform.BusinessLayer.loc._(StringResources.AsksBackColorSettingText(), null, StringResources.LocalizationContext()),
                        SortIndex = 170,
                        SeparatorGroup = groupBrushes,
                        AllowDisableColor = true,
                    });
                }

                // For a hidden cell, every entry, including those from the base, is switched to
                // manual visibility.
                if (Hidden)
                {
                    foreach (var item in items)
                    {
                        item.VisibilityMode = TradingPlatform.BusinessLayer.VisibilityMode.Manual;
                    }
                }

                return items;
            }
            // The base applies its settings first; then each known entry is looked up by name. A
            // missing entry leaves the current value unchanged.
            set
            {
                base.Settings = value;
                var dict = new TradingPlatform.BusinessLayer.SettingsHolder(value);
                if (dict.TryGetValue(StringResources.MboModeSettingName(), out var itemDictValue))
                {
                    // Assigning through MBOMode also updates the data model's MBO request flag for
                    // this side.
                    MBOMode = (bool)itemDictValue.Value;
                }

                if (dict.TryGetValue(StringResources.TextTrimmingSettingName(), out itemDictValue))
                {
                    // The trimming entry stores a select item whose inner value is the
                    // TextTrimmingType.
                    _stringTrimming = (TextTrimmingType)((TradingPlatform.BusinessLayer.SelectItem)itemDictValue.Value).Value;
                }

                // Pair colors split into the text color (first) and the bar color (second),
                // matching how the getter builds them.
                var item = value.GetItemByName(StringResources.BidsColorsSettingName()) as TradingPlatform.BusinessLayer.SettingItemPairColor;
                if (item != null)
                {
                    var pairColor = item.Value as TradingPlatform.BusinessLayer.PairColor;
                    if (pairColor != null)
                    {
                        _fontBidColorResource.Color = pairColor.Color1;
                        _rectBidMouseColorResource.Color = pairColor.Color2;
                    }
                }

                var item1 = value.GetItemByName(StringResources.BuyOrderRectangleColorSettingName()) as TradingPlatform.BusinessLayer.SettingItemColor;
                if (item1 != null)
                {
                    if (item1.Value is Color)
                    {
                        var value000 = (Color)item1.Value;
                        _newOrderRectenagleBuyColorResource.Color = value000;
                    }
                }

                item = value.GetItemByName(StringResources.AsksColorsSettingName()) as TradingPlatform.BusinessLayer.SettingItemPairColor;
                if (item != null)
                {
                    var pairColor = item.Value as TradingPlatform.BusinessLayer.PairColor;
                    if (pairColor != null)
                    {
                        _fontAskColorResource.Color = pairColor.Color1;
                        _rectAskMouseColorResource.Color = pairColor.Color2;
                    }
                }

                // The cell color resources read their own entries from the same list.
                _cellColorResources.OnTestSettings(value);

                item1 = value.GetItemByName(StringResources.SellOrderRectangleColorSettingName()) as TradingPlatform.BusinessLayer.SettingItemColor;
                if (item1 != null)
                {
                    if (item1.Value is Color)
                    {
                        var value000 = (Color)item1.Value;
                        _newOrderRectenagleSellColorResource.Color = value000;
                    }
                }

                // The remaining flags and the filter are applied only when the stored value has
                // the expected type.
                if (dict.TryGetValue(StringResources.CreateOrderByClickSettingName(), out var item2))
                {
                    if (item2?.Value is bool)
                    {
                        var value000 = (bool)item2.Value;
                        _enableCreateOrderByClickToDOM = value000;
                    }
                }

                if (dict.TryGetValue(StringResources.MboFilterSettingName(), out item2))
                {
                    if (item2?.Value is double)
                    {
                        var value000 = (double)item2.Value;
                        MBOFilter = value000;
                    }
                }

                if (dict.TryGetValue(StringResources.MboDrawBordersSettingName(), out item2))
                {
                    if (item2?.Value is bool)
                    {
                        var value000 = (bool)item2.Value;
                        MBODrawBorders = value000;
                    }
                }

                // Background colors go through the properties so their brushes are rebuilt or
                // cleared.
                var itemBids = value.GetItemByName(StringResources.BidsBackColorSettingName());
                if (itemBids != null)
                {
                    BidsBackColor = (Color)itemBids.Value;
                }

                var itemAsks = value.GetItemByName(StringResources.AsksBackColorSettingName());
                if (itemAsks != null)
                {
                    AsksBackColor = (Color)itemAsks.Value;
                }
            }
        }
    }
}
