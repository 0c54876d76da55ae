/*
 * Draws and hit-tests the chart plate for a single order: a glyph, a description text, a quantity
 * text, a close glyph, an optional price label, an OCO glyph and collapsible stop-loss and
 * take-profit previews. Initialize fills the quantity text and subscribes to events. Each Draw
 * call then lays the parts out from the glyph's position, and DrawSl and DrawTp fill the preview
 * captions from the current bracket prices. CheckIsMouseIn first clears every hover flag through
 * BaseCheckState and then marks the part under the pointer, while CheckMouseDown records which
 * parts captured the press. Draw stores the window's client rectangle, and price-line hit tests
 * read it, so line hits are only meaningful after a first Draw.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.ChartTradingTools.Controls
{
    internal class OrderTradingObjectControl : TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls.TradingObjectControl
    {
        #region Private fields

        /// <summary>
        /// Text part placed right after the glyph; SetDescription fills it from entry 3 of the
        /// description list and the IsCollapsed setter hides it.
        /// </summary>
        private readonly TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls.TradingTextRectangle descriptionRectangle;
        /// <summary>
        /// Quantity text part: Initialize sets it to the formatted total quantity and
        /// SetDescription replaces it with entry 0. A press on it is the trigger zone, marks the
        /// mouse event handled and turns CanControl off.
        /// </summary>
        private readonly TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls.TradingTextRectangle quantityRectangle;
        /// <summary>
        /// The order this plate shows; its side, prices, group id and brackets drive the styling,
        /// layout and PnL captions.
        /// </summary>
        private readonly TradingPlatform.BusinessLayer.IOrder order;
        /// <summary>
        /// Supplies the ShowOrders flag, the left or right alignment used in every layout step, and
        /// the lookup of the order's bracket tools.
        /// </summary>
        protected readonly TradingPlatform.PresentationLayer.Renderers.Chart.ChartTradingToolsRenderer renderer;
        /// <summary>
        /// Rewritten on every CheckMouseDown: false when the press landed on the quantity
        /// rectangle, true otherwise, and false before any press.
        /// </summary>
        private bool canControl;
        /// <summary>
        /// Client rectangle of the chart window from the latest Draw; CheckIsLineSelected passes it
        /// to the line hit test and it is empty until the first Draw.
        /// </summary>
        private Rectangle windowClientRectangle;
        /// <summary>
        /// The constructor's style when it is an OrderTradingToolStyle, otherwise null; it supplies
        /// the OCO limit and stop colours and the price-line options.
        /// </summary>
        private 냣.OrderTradingToolStyle orderToolStyle;
        #endregion

        #region Overriden Protected properties

        /// <summary>
        /// BaseCheckState puts this text back on the glyph at every hover test, undoing the
        /// alternate text CheckIsMouseIn shows while the glyph is hovered.
        /// </summary>
        protected override string Glyph => g.qf.낟냁();

        #endregion

        #region Overriden Public properties

        /// <summary>
        /// True once the order carries a take profit; the TP preview is then neither hit-tested nor
        /// drawn here.
        /// </summary>
        public override bool AlreadyHasTp => order.TakeProfit != null;

        /// <summary>
        /// True once the order carries a stop loss; the SL preview is then neither hit-tested nor
        /// drawn here.
        /// </summary>
        public override bool AlreadyHasSl => order.StopLoss != null;

        /// <summary>
        /// Collapsing hides both text rectangles and passes the new state to the order's existing
        /// SL and TP tools.
        /// </summary>
        public override bool IsCollapsed
        {
            get => base.IsCollapsed;
            set
            {
                // Returning on an unchanged value skips the visibility updates and the renderer
                // tool lookups.
                if (IsCollapsed == value)
                {
                    return;
                }

                base.IsCollapsed = value;
                quantityRectangle.IsVisible = !value;
                descriptionRectangle.IsVisible = !value;

                // The tool key is the order id joined with a suffix string; when no
                // SlTpTradingTool is registered under that key, the pattern match fails and
                // nothing is changed.
                if (order?.StopLoss != null && renderer.GetToolByTicketAndType(order.Id + g.qf.넄낝(), typeof(OrderTools.SlTpTradingTool)) is { } slToolView)
                {
                    slToolView.Collapsed = IsCollapsed;
                }

                if (order?.TakeProfit != null && renderer.GetToolByTicketAndType(order.Id + g.qf.넄냽(), typeof(OrderTools.SlTpTradingTool)) is { } tpToolView)
                {
                    tpToolView.Collapsed = IsCollapsed;
                }
            }
        }
        #endregion

        #region Private properties

        /// <summary>
        /// Price the plate stands for: stop-limit orders use their trigger price, every other
        /// behaviour uses the limit Price. For example, a stop-limit with trigger 101.5 and limit
        /// 101.0 is measured from 101.5.
        /// </summary>
        private double OrderPrice
        {
            get
            {
                if (order.OrderType.Behavior == OrderTypeBehavior.StopLimit)
                {
                    return order.TriggerPrice;
                }

                return order.Price;
            }
        }
        #endregion


        #region Overriden properties

        /// <summary>
        /// The checks run in a fixed order: orders shown on the renderer, then the style's SL/TP
        /// visibility (Hidden, or VisibleOnHover while not hovered). Only after they pass is
        /// TradingOperations asked whether this order accepts a stop loss, and only a Success
        /// status allows the preview.
        /// </summary>
        public override bool AllowSL
        {
            get
            {
                if (!renderer.ShowOrders)
                {
                    return false;
                }

                if (tradingToolStyle.SlTPVisibility == TradingToolBaseStyleElementVisibility.Hidden)
                {
                    return false;
                }

                if (tradingToolStyle.SlTPVisibility == TradingToolBaseStyleElementVisibility.VisibleOnHover && !IsHovered)
                {
                    return false;
                }

                var res = TradingOperations.IsOrderSlAllowed(new TradingOperationParameters { Order = order });

                return res.Status == TradingOperationStatus.Success;
            }
        }

        /// <summary>
        /// Same sequence as AllowSL, ending in the take-profit permission check.
        /// </summary>
        public override bool AllowTP
        {
            get
            {
                if (!renderer.ShowOrders)
                {
                    return false;
                }

                if (tradingToolStyle.SlTPVisibility == TradingToolBaseStyleElementVisibility.Hidden)
                {
                    return false;
                }

                if (tradingToolStyle.SlTPVisibility == TradingToolBaseStyleElementVisibility.VisibleOnHover && !IsHovered)
                {
                    return false;
                }

                var res = TradingOperations.IsOrderTpAllowed(new TradingOperationParameters { Order = order });

                return res.Status == TradingOperationStatus.Success;
            }
        }

        /// <summary>
        /// Visibility filters apply only when the style is an OrderTradingToolStyle; otherwise the
        /// base value alone decides, and the setter writes straight to the base.
        /// </summary>
        public override bool AllowOCO
        {
            get
            {
                if (tradingToolStyle is 냣.OrderTradingToolStyle s)
                {
                    if (s.OCOVisibility == TradingToolBaseStyleElementVisibility.Hidden)
                    {
                        return false;
                    }

                    if (s.OCOVisibility == TradingToolBaseStyleElementVisibility.VisibleOnHover && !IsHovered)
                    {
                        return false;
                    }
                }

                return base.AllowOCO;

            }
            set => base.AllowOCO = value;
        }

        /// <summary>
        /// Highlighting is exclusive when a sub-part is hovered. With value true and the pointer on
        /// the close glyph, only the close glyph highlights. Failing that, a hovered quantity
        /// rectangle highlights alone. In every other case all four parts follow value.
        /// </summary>
        public override bool HighlightRequired
        {
            get => base.HighlightRequired;
            set
            {
                base.HighlightRequired = value;

                if (value && closeGlyphController.IsHovered)
                {
                    glyphController.HightlightRequired = descriptionRectangle.HightlightRequired = quantityRectangle.HightlightRequired = glyphController.HightlightRequired = false;
                    closeGlyphController.HightlightRequired = true;
                }
                else if (value && quantityRectangle.IsHovered)
                {
                    glyphController.HightlightRequired = descriptionRectangle.HightlightRequired = closeGlyphController.HightlightRequired = glyphController.HightlightRequired = false;
                    quantityRectangle.HightlightRequired = true;
                }
                else
                {
                    glyphController.HightlightRequired = value;
                    descriptionRectangle.HightlightRequired = value;
                    quantityRectangle.HightlightRequired = value;
                    closeGlyphController.HightlightRequired = value;
                }
            }
        }

        /// <summary>
        /// Reports whether the last press may control the order: presses on the quantity rectangle
        /// yield false.
        /// </summary>
        public override bool CanControl
            => canControl;

        #endregion

        #region Constructor

        /// <summary>
        /// The buy flag passed to both text rectangles and stored in IsBuy is fixed from the
        /// order's side at construction.
        /// </summary>
        public OrderTradingObjectControl(TradingPlatform.BusinessLayer.IOrder order, TradingPlatform.PresentationLayer.Renderers.Chart.ChartTradingToolsRenderer renderer, TradingPlatform.PresentationLayer.Renderers.Chart.TradingToolBaseStyle tradingToolStyle, TradingPlatform.PresentationLayer.Renderers.Chart.BracketsTradingToolStyle bracketsTradingToolStyle)
            : base(tradingToolStyle, bracketsTradingToolStyle)
        {
            var isBuy = order.Side == TradingPlatform.BusinessLayer.Side.Buy;
            descriptionRectangle = new TradingTextRectangle(isBuy);
            quantityRectangle = new TradingTextRectangle(isBuy);

            this.order = order;
            this.renderer = renderer;
            IsBuy = isBuy;

            orderToolStyle = tradingToolStyle as 냣.OrderTradingToolStyle;
        }

        #endregion

        #region Overriden members

        /// <summary>
        /// The base initialisation runs first, then the quantity text is formatted from the total
        /// quantity and right-aligned (StringAlignment.Far) before events are subscribed.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            quantityRectangle.Text = order.Symbol.FormatQuantity(order.TotalQuantity, true, false);
            quantityRectangle.TextAlignment = StringAlignment.Far;

            SubscribeEvents();
        }

        /// <summary>
        /// Rebuilds the layout on every frame: colours, horizontal origin, height, the chained
        /// plate parts, the price label, the SL and TP previews and the OCO glyph, then the base
        /// drawing.
        /// </summary>
        public override void Draw(Graphics gr, TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow window)
        {
            // Cached for CheckIsLineSelected, which runs between frames.
            windowClientRectangle = window.ClientRectangle;
            // The side picks the buy or sell palette for plate fill, pen and text, in normal and
            // hover states.
            var plateStyle = IsBuy ? tradingToolStyle.BuyPlateStyle : tradingToolStyle.SellPlateStyle;
            var plateHoverStyle = IsBuy ? tradingToolStyle.BuyPlateHoverStyle : tradingToolStyle.SellPlateHoverStyle;
            var textStyle = IsBuy ? tradingToolStyle.BuyPlateTextStyle.Brush : tradingToolStyle.SellPlateTextStyle.Brush;
            var textHoverStyle = IsBuy ? tradingToolStyle.BuyPlateTextHoverStyle.Brush : tradingToolStyle.SellPlateTextHoverStyle.Brush;
            // Orders in an OCO group with separate OCO colours switch to the limit palette for
            // Limit behaviour and to the stop palette for any other behaviour.
            if (!string.IsNullOrEmpty(order.GroupId) && orderToolStyle.IsSeparateOCOColors)
            {
                plateStyle = order.OrderType.Behavior == OrderTypeBehavior.Limit ? orderToolStyle.LimitPlateStyle : orderToolStyle.StopPlateStyle;
                plateHoverStyle = order.OrderType.Behavior == OrderTypeBehavior.Limit ? orderToolStyle.LimitPlateHoverStyle : orderToolStyle.StopPlateHoverStyle;
                textStyle = order.OrderType.Behavior == OrderTypeBehavior.Limit ? orderToolStyle.LimitPlateTextStyle.Brush : orderToolStyle.StopPlateTextStyle.Brush;
                textHoverStyle = order.OrderType.Behavior == OrderTypeBehavior.Limit ? orderToolStyle.LimitPlateTextHoverStyle.Brush : orderToolStyle.StopPlateTextHoverStyle.Brush;
            }

            int x = Location.X;

            // With right alignment, the previews, OCO glyph and price label sit to the left of the
            // glyph, so the glyph is pushed right by their widths to keep the group starting at
            // Location.X. For example, an allowed SL preview with collapsed width 20 and a price
            // label 50 wide give x = Location.X + 24 + 55.
            if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right && !IsCollapsed)
            {
                if (!AlreadyHasSl && AllowSL)
                {
                    x += slPreviewController.CollpasedWidth + 4;
                }

                if (!AlreadyHasTp && AllowTP)
                {
                    x += tpPreviewController.CollpasedWidth + 4;
                }

                if (AllowOCO)
                {
                    x += ocoGlyphController.GetWidth(gr) + 4 + 1;
                }

                if (tradingToolStyle.ShowPriceLabel)
                {
                    x += priceController.Rectangle.Width + 4 + 1;
                }
            }

            // The plate height follows the text font: the measured height of the quantity text
            // plus 2 pixels.
            Height = (int)gr.MeasureString(quantityRectangle.Text, tradingToolStyle.FontsProvider.TextFont).Height + 2;

            glyphController.Location = new Point(x, Location.Y);
            // The shadow is drawn behind an expanded plate, and also behind a collapsed one while
            // hovered with the price label shown.
            if ((IsHovered && tradingToolStyle.ShowPriceLabel) || !IsCollapsed)
            {
                shadowController.Draw(gr, tradingToolStyle.PlateBackgroundStyle.Brush, Rectangle);
            }

            glyphController.TextYCorrection = Global.GetTextYCorrection(tradingToolStyle.FontsProvider.GlyphFont.Size);
            glyphController.TextXCorrection = Global.GetTextXCorrection();
            glyphController.Draw(gr, plateStyle.Brush, plateHoverStyle.Brush, plateStyle.Pen, plateHoverStyle.Pen, textStyle, textHoverStyle, Height, tradingToolStyle.FontsProvider.GlyphFont);

            // Each part starts at the previous part's right edge: glyph, description, quantity,
            // close glyph.
            descriptionRectangle.Location = new Point(glyphController.Rectangle.Right, Location.Y);
            descriptionRectangle.Draw(gr, plateStyle.Brush, plateHoverStyle.Brush, plateStyle.Pen, plateHoverStyle.Pen, textStyle, textHoverStyle, Height, tradingToolStyle.FontsProvider.TextFont);

            quantityRectangle.Location = new Point(descriptionRectangle.Rectangle.Right, Location.Y);
            quantityRectangle.Draw(gr, plateStyle.Brush, plateHoverStyle.Brush, plateStyle.Pen, plateHoverStyle.Pen, textStyle, textHoverStyle, Height, tradingToolStyle.FontsProvider.TextFont);

            closeGlyphController.Location = new Point(quantityRectangle.Rectangle.Right, Location.Y);
            closeGlyphController.TextYCorrection = Global.GetTextYCorrection(tradingToolStyle.FontsProvider.GlyphFont.Size);
            closeGlyphController.TextXCorrection = Global.GetTextXCorrection();
            closeGlyphController.Draw(gr, plateStyle.Brush, plateHoverStyle.Brush, plateStyle.Pen, plateHoverStyle.Pen, textStyle, textHoverStyle, Height, tradingToolStyle.FontsProvider.GlyphFont);

            // With right alignment the label sits 4 pixels left of the glyph. Otherwise it sits 5
            // pixels after the close glyph, or after the glyph when collapsed, because the text
            // parts are hidden then.
            if (tradingToolStyle.ShowPriceLabel)
            {
                if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
                {
                    int priceLabelX = glyphController.Location.X - priceController.Rectangle.Width - 4;
                    priceController.Location = new Point(priceLabelX, Location.Y);
                }
                else
                {
                    priceController.Location = !IsCollapsed ? new Point(closeGlyphController.Rectangle.Right + 4 + 1, Location.Y) : new Point(glyphController.Rectangle.Right + 4 + 1, Location.Y);
                }

                priceController.Draw(gr, tradingToolStyle.PriceLabelBackgroundStyle.Brush, tradingToolStyle.PriceLabelBackgroundStyle.Pen, tradingToolStyle.PriceLabelTextStyle.Brush, Height, tradingToolStyle.FontsProvider.TextFont);
            }

            // The preview drawn second paints on top, so a hovered and captured SL preview is
            // drawn after TP to stay visible; otherwise TP is drawn last.
            if (IsSlHovered && IsSlCaptureMouse)
            {
                DrawTp(gr, window);
                DrawSl(gr, window);
            }
            else
            {
                DrawSl(gr, window);
                DrawTp(gr, window);
            }

            if (!IsCollapsed && AllowOCO)
            {
                // With left alignment the OCO glyph follows the price label or close glyph, plus
                // the collapsed widths of any SL or TP preview still to be placed and the gaps.
                int ocoX = (tradingToolStyle.ShowPriceLabel ? priceController.Rectangle.Right : closeGlyphController.Rectangle.Right) + (!AlreadyHasSl && AllowSL ? slPreviewController.CollpasedWidth + 4 : 0) + 4 + (!AlreadyHasTp && AllowTP ? tpPreviewController.CollpasedWidth + 4 : 0) + 1;

                if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
                {
                    // With right alignment the same widths are subtracted from the glyph's X
                    // instead, putting the OCO glyph at the far left of the group.
                    ocoX = glyphController.Location.X - ocoGlyphController.GetWidth(gr) - 4 - (tradingToolStyle.ShowPriceLabel ? priceController.Rectangle.Width + 4 : 0) - (!AlreadyHasSl && AllowSL ? slPreviewController.CollpasedWidth + 4 : 0) - (!AlreadyHasTp && AllowTP ? tpPreviewController.CollpasedWidth + 4 : 0) - 1;
                }

                ocoGlyphController.Location = new Point(ocoX, Location.Y);
                ocoGlyphController.Draw(gr, Height, tradingToolStyle.FontsProvider.TextFont);
            }

            base.Draw(gr, window);
        }

        /// <summary>
        /// Either parks a collapsed SL preview beside the plate or fills an expanded preview's
        /// price, description and PnL captions; the preview is drawn only while the order has no
        /// stop loss.
        /// </summary>
        private void DrawSl(Graphics gr, TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow window)
        {
            if (!AllowSL)
            {
                return;
            }

            // The right edge of the clip bounds limits how far right an expanded preview may go.
            var width = (int)gr.ClipBounds.Right;

            if (slPreviewController.IsCollapsed)
            {
                // Left alignment: 5 pixels after the price label, or after the close glyph when
                // the label is hidden.
                int x = (tradingToolStyle.ShowPriceLabel ? priceController.Rectangle.Right : closeGlyphController.Rectangle.Right) + 4 + 1;

                if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
                {
                    // Right alignment: left of the glyph, beyond the price label when it is shown.
                    x = glyphController.Location.X - (tradingToolStyle.ShowPriceLabel ? priceController.Rectangle.Width + 4 : 0) - slPreviewController.CollpasedWidth - 4;
                }

                slPreviewController.Location = new Point(x, Location.Y);
            }
            else
            {
                // The rounded SL price is written back, so later frames, the caption and the PnL
                // all use a tick-aligned value.
                CurrentSLPrice = order.Symbol.RoundPriceToTickSize(CurrentSLPrice);

                double orderPrise = (order.Symbol).RoundPriceToTickSize(OrderPrice);

                if (!ErrorMode)
                {
                    // PnL is computed only for the None and TicksAndCurrency caption types. When
                    // CalculatePnL gives no NetPnL, the text comes from PositionTextResolver using
                    // the same symbol, side, prices and quantity.
                    if (bracketsTradingToolStyle.StopLoss.PnLType == ChartTradingToolsRendererPnlType.None || bracketsTradingToolStyle.StopLoss.PnLType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
                    {
                        var pnlRequestParameters = new PnLRequestParameters
                        {
                            Symbol = order.Symbol,
                            Account = order.Account,
                            OpenPrice = order.OrderType?.Behavior == OrderTypeBehavior.StopLimit ? order.TriggerPrice : OrderPrice,
                            Side = order.Side,
                            Quantity = order.TotalQuantity,
                            ClosePrice = CurrentSLPrice,
                        };

                        var pnl = Core.Instance.CalculatePnL(pnlRequestParameters);
                        var pnlStr = pnl?.NetPnL != null ? pnl.NetPnL.Format() : PositionTextResolver.GetValue(pnlRequestParameters.Symbol, pnlRequestParameters.Side, pnlRequestParameters.OpenPrice, pnlRequestParameters.ClosePrice, pnlRequestParameters.Quantity);
                        if (bracketsTradingToolStyle.StopLoss.PnLType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
                        {
                            slPreviewController.Pnl = pnlStr;
                        }
                        else
                        {
                            slPreviewController.Description = pnlStr;
                            slPreviewController.Pnl = null;
                        }
                    }
                    else
                    {
                        slPreviewController.Pnl = null;
                    }

                    // The tick count runs from the rounded order price to the rounded SL price,
                    // and the int cast drops any fractional tick. Points captions come from the
                    // symbol's point formatting for the order side.
                    switch (bracketsTradingToolStyle.StopLoss.PnLType)
                    {
                        case ChartTradingToolsRendererPnlType.Ticks:
                        case ChartTradingToolsRendererPnlType.TicksAndCurrency:
                            slPreviewController.Description = (int)너.TickOffsets.CountTicks(order.Symbol, orderPrise, (decimal)(CurrentSLPrice - orderPrise), false, double.NaN) + g.qf.냎너();
                            break;
                        case ChartTradingToolsRendererPnlType.Points:
                            string description = order.Symbol.GetFormattedPoints(order.Side, CurrentSLPrice, orderPrise);
                            slPreviewController.Description = description + g.qf.낟냱();
                            break;
                        case ChartTradingToolsRendererPnlType.None:
                            slPreviewController.Description = string.Empty;
                            slPreviewController.Pnl = null;
                            break;
                    }                  
                }
                else
                {
                    // In error mode the description shows the invalid-price text and the PnL
                    // caption is cleared.
                    slPreviewController.Description = invalidPriceText;
                    slPreviewController.Pnl = null;
                }

                slPreviewController.Price = order.Symbol.FormatPrice(CurrentSLPrice);

                if (renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
                {
                    // The smaller of two positions wins: just left of the glyph, or 18 pixels plus
                    // the preview width inside the clip's right edge. For example, clip right 800
                    // and preview width 120 cap x at 662.
                    int x = Math.Min(glyphController.Rectangle.Left - slPreviewController.CollpasedWidth - 5, width - 13 - slPreviewController.Rectangle.Width - 5);
                    slPreviewController.Location = new Point(x, slPreviewController.Location.Y);
                }

                // A 4x4 marker at the plate's vertical middle; with left alignment a line runs
                // from its bottom edge to the preview's top.
                var priceRect = new Rectangle(slPreviewController.Rectangle.X - 3 + 8, Location.Y - 2 + Height / 2, 4, 4);
                if (renderer.TradingToolsAlignment == TradingToolsAlignment.Left)
                {
                    gr.DrawRectangle(bracketsTradingToolStyle.StopLoss.PriceLinePen, priceRect);
                    gr.DrawLine(bracketsTradingToolStyle.StopLoss.PriceLinePen, new Point(priceRect.Left + 2, priceRect.Bottom), new Point(priceRect.Left + 2, slPreviewController.Rectangle.Location.Y));
                }
            }

            if (!AlreadyHasSl)
            {
                slPreviewController.Draw(gr, window);
            }
        }

        /// <summary>
        /// Mirrors DrawSl for the take profit, and reserves room for an SL preview when the order
        /// has no stop loss yet.
        /// </summary>
        private void DrawTp(Graphics gr, TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow window)
        {
            if (!AllowTP)
            {
                return;
            }

            var width = (int)gr.ClipBounds.Right;

            if (tpPreviewController.IsCollapsed)
            {
                // Collapsed TP previews sit past the collapsed SL preview's width when the order
                // lacks a stop loss, so the two do not overlap.
                int x = (tradingToolStyle.ShowPriceLabel ? priceController.Rectangle.Right : closeGlyphController.Rectangle.Right) + (!AlreadyHasSl ? slPreviewController.CollpasedWidth + 4 : 0) + 4 + 1;

                if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
                {
                    x = glyphController.Location.X - (tradingToolStyle.ShowPriceLabel ? priceController.Rectangle.Width + 4 : 0) - tpPreviewController.CollpasedWidth - 4 - (!AlreadyHasSl ? slPreviewController.CollpasedWidth + 4 : 0);
                }

                tpPreviewController.Location = new Point(x, Location.Y);
            }
            else
            {
                // The rounded TP price is stored back, as in DrawSl.
                CurrentTPPrice = order.Symbol.RoundPriceToTickSize(CurrentTPPrice);

                double orderPrise = (order.Symbol).RoundPriceToTickSize(OrderPrice);

                if (!ErrorMode)
                {
                    // Same PnL and caption rules as the stop-loss preview, applied to the
                    // take-profit style and price.
                    if (bracketsTradingToolStyle.TakeProfit.PnLType == ChartTradingToolsRendererPnlType.None || bracketsTradingToolStyle.TakeProfit.PnLType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
                    {
                        var pnlRequestParameters = new PnLRequestParameters
                        {
                            Symbol = order.Symbol,
                            Account = order.Account,
                            OpenPrice = order.OrderType?.Behavior == OrderTypeBehavior.StopLimit ? order.TriggerPrice : OrderPrice,
                            Side = order.Side,
                            Quantity = order.TotalQuantity,
                            ClosePrice = CurrentTPPrice,
                        };

                        var pnl = Core.Instance.CalculatePnL(pnlRequestParameters);
                        var pnlStr = pnl?.NetPnL != null ? pnl.NetPnL.Format() : PositionTextResolver.GetValue(pnlRequestParameters.Symbol, pnlRequestParameters.Side, pnlRequestParameters.OpenPrice, pnlRequestParameters.ClosePrice, pnlRequestParameters.Quantity);
                        if (bracketsTradingToolStyle.TakeProfit.PnLType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
                        {
                            tpPreviewController.Pnl = pnlStr;
                        }
                        else
                        {
                            tpPreviewController.Description = pnlStr;
                            tpPreviewController.Pnl = null;
                        }
                    }
                    else
                    {
                        tpPreviewController.Pnl = null;
                    }

                    switch (bracketsTradingToolStyle.TakeProfit.PnLType)
                    {
                        case ChartTradingToolsRendererPnlType.Ticks:
                        case ChartTradingToolsRendererPnlType.TicksAndCurrency:
                            tpPreviewController.Description = (int)너.TickOffsets.CountTicks(order.Symbol, orderPrise, (decimal)(CurrentTPPrice - orderPrise), false, double.NaN) + g.qf.냎너();
                            break;
                        case ChartTradingToolsRendererPnlType.Points:
                            string description = order.Symbol.GetFormattedPoints(order.Side, CurrentTPPrice, orderPrise);
                            tpPreviewController.Description = description + g.qf.낟냱();
                            break;
                        case ChartTradingToolsRendererPnlType.None:
                            tpPreviewController.Description = string.Empty;
                            tpPreviewController.Pnl = null;
                            break;
                    }                   
                }
                else
                {
                    tpPreviewController.Description = invalidPriceText;
                    tpPreviewController.Pnl = null;
                }

                tpPreviewController.Price = order.Symbol.FormatPrice(CurrentTPPrice);

                if (renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
                {
                    // Right alignment clamps the preview the same way as DrawSl, keeping it 18
                    // pixels plus its width inside the clip's right edge.
                    int x = Math.Min(glyphController.Location.X - slPreviewController.CollpasedWidth - 5 - (!AlreadyHasSl ? tpPreviewController.CollpasedWidth + 5 : 0), width - 13 - tpPreviewController.Rectangle.Width - 5);
                    tpPreviewController.Location = new Point(x, tpPreviewController.Location.Y);
                }

                // With left alignment the marker's line starts from its top edge toward the
                // preview.
                var priceRect = new Rectangle(tpPreviewController.Rectangle.X - 3 + 8, Location.Y - 2 + 8, 4, 4);
                if (renderer.TradingToolsAlignment == TradingToolsAlignment.Left)
                {
                    gr.DrawRectangle(bracketsTradingToolStyle.TakeProfit.PriceLinePen, priceRect);
                    gr.DrawLine(bracketsTradingToolStyle.TakeProfit.PriceLinePen, new Point(priceRect.Left + 2, priceRect.Top), new Point(priceRect.Left + 2, tpPreviewController.Rectangle.Location.Y));
                }
            }

            if (!AlreadyHasTp)
            {
                tpPreviewController.Draw(gr, window);
            }
        }

        /// <summary>
        /// Records which parts captured the press and returns whether the control holds the mouse.
        /// </summary>
        public override bool CheckMouseDown(ChartMouseNativeEventArgs e)
        {
            // SL and TP previews can capture only while their bracket does not exist yet; the OCO
            // glyph only while it is allowed.
            IsSlCaptureMouse = slPreviewController.CheckIsMouseIn(e.Location) && !AlreadyHasSl;
            IsTpCaptureMouse = tpPreviewController.CheckIsMouseIn(e.Location) && !AlreadyHasTp;
            IsOCOCaptureMouse = ocoGlyphController.CheckIsMouseIn(e.Location) && AllowOCO;

            // The close and quantity tests run before the condition because the || chain may skip
            // later operands, and both results are needed afterwards.
            var isCloseUp = closeGlyphController.CheckMouseDown(e);

            var isBodyUp = quantityRectangle.CheckMouseDown(e);            
            if (!(glyphController.CheckMouseDown(e) || isCloseUp
                  || descriptionRectangle.CheckMouseDown(e) || isBodyUp
                  || (tradingToolStyle.ShowPriceLabel && priceController.CheckIsMouseIn(e.Location))
                  || ShadowController.GetShadowRect(Rectangle).Contains(e.Location)))
            {
                // A press on no plate part or shadow captures only if it lands on the price line.
                IsMouseCaptured = CheckIsLineSelected(e.Location);
            }
            else
            {
                IsMouseCaptured = true;
            }

            if (AllowOCO)
            {
                ocoGlyphController.CheckMouseDown(e);
            }

            // Presses on the OCO glyph, close glyph or quantity rectangle are marked handled.
            e.Handled = IsOCOCaptureMouse || isCloseUp || isBodyUp;

            canControl = !isBodyUp;
            return IsMouseCaptured;
        }

        /// <summary>
        /// Resets hover state, then marks the part under the point. Later blocks override earlier
        /// ones: a hovered close glyph or quantity rectangle clears the glyph and text highlights
        /// set above.
        /// </summary>
        public override bool CheckIsMouseIn(Point point)
        {
            BaseCheckState();

            var shadowRect = ShadowController.GetShadowRect(Rectangle);
            // The return value counts only the shadow rectangle and the price line, not the
            // previews or OCO glyph on their own.
            bool isHovered = shadowRect.Contains(point) || CheckIsLineSelected(point);

            bool isGlyphHovered = glyphController.CheckIsMouseIn(point);
            bool isCloseGlyphHovered = closeGlyphController.CheckIsMouseIn(point);
            // When the bracket already exists, a far-off point makes the preview report not
            // hovered while it still updates its own state.
            slPreviewController.CheckIsMouseIn(AlreadyHasSl ? new Point(-10000, -10000) : point);
            tpPreviewController.CheckIsMouseIn(AlreadyHasTp ? new Point(-10000, -10000) : point);
            bool isTextHovered = descriptionRectangle.CheckIsMouseIn(point);
            var isBodyHovered = quantityRectangle.CheckIsMouseIn(point);
            bool isPriceLabelHovered = tradingToolStyle.ShowPriceLabel && priceController.CheckIsMouseIn(point);
            var isOCOGlyphHovered = ocoGlyphController.CheckIsMouseIn(point);

            // Hovering the description or price label marks the body and lights the glyph together
            // with the description.
            if (isTextHovered || isPriceLabelHovered)
            {
                IsBodyHovered = true;
                glyphController.IsHovered = descriptionRectangle.IsHovered = true;
            }

            if (isGlyphHovered)
            {
                // The glyph text depends on whether the plate is collapsed.
                glyphController.Text = IsCollapsed ? g.qf.냬냶() : g.qf.냣낛();
                glyphController.IsHovered = true;
            }

            if (isCloseGlyphHovered)
            {
                closeGlyphController.IsHovered = true;
                glyphController.IsHovered = quantityRectangle.IsHovered = descriptionRectangle.IsHovered = false;
            }

            if (isOCOGlyphHovered)
            {
                ocoGlyphController.IsHovered = true;
            }

            if (isBodyHovered)
            {
                quantityRectangle.IsHovered = true;
                glyphController.IsHovered = closeGlyphController.IsHovered = descriptionRectangle.IsHovered = false;
            }

            // Every hover test passes the pointer's Y to the SL/TP move processing.
            ProcessSlTpMoving(point.Y);

            return isHovered;
        }

        /// <summary>
        /// Moving is offered over the plate but not over the quantity rectangle; hover state is
        /// refreshed either way.
        /// </summary>
        public override bool CheckIsMouseInForMove(Point point) 
            => CheckIsMouseIn(point) && !quantityRectangle.CheckIsMouseIn(point);

        /// <summary>
        /// Only presses on the quantity rectangle count as trigger-zone presses.
        /// </summary>
        public override bool CheckMouseDownOnTriggerZone(ChartMouseNativeEventArgs e) 
            => quantityRectangle.CheckMouseDown(e);

        /// <summary>
        /// False whenever the plate is collapsed, the line is hidden or not movable by line,
        /// DrawPriceLine is off, or no pen is available. Otherwise the helper tests the point
        /// against the line's Y within the client rectangle from the last Draw.
        /// </summary>
        private bool CheckIsLineSelected(Point a)
        {
            var pen = GetPriceLinePen();

            return !IsCollapsed
                && orderToolStyle.ShowPriceLine
                && orderToolStyle.IsMovedByLine
                && DrawPriceLine
                && pen != null
                && CheckIsLineSelectedHelper(a, Rectangle, windowClientRectangle, GetLineYCoord(), GetPriceLinePen(), tradingToolStyle.PriceLineType);
        }

        /// <summary>
        /// OCO group orders with a visible line and separate OCO colours use the limit pen for
        /// Limit behaviour and the stop pen otherwise; all other cases defer to the base.
        /// </summary>
        public override Pen GetPriceLinePen()
        {
            if (orderToolStyle.ShowPriceLine
                && !string.IsNullOrEmpty(order.GroupId)
                && orderToolStyle.IsSeparateOCOColors)
            {
                return order.OrderType.Behavior == OrderTypeBehavior.Limit ? orderToolStyle.LimitPriceLinePen : orderToolStyle.StopPriceLinePen;
            }

            return base.GetPriceLinePen();
        }

        /// <summary>
        /// Reads entries 0, 3 and 4, so the list needs at least five items or the indexer throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public override void SetDescription(List<string> description)
        {
            quantityRectangle.Text = description[0];
            descriptionRectangle.Text = description[3];

            priceController.Text = description[4];
        }

		/// <summary>
		/// Capture is released after the base handling, whatever the base did.
		/// </summary>
		public override void ProcessMouseUp()
        {
            base.ProcessMouseUp();

			IsMouseCaptured = false;
        }

        /// <summary>
        /// Clears every hover flag and restores the glyph text, so each CheckIsMouseIn reflects
        /// only the current point; derived types may extend it.
        /// </summary>
        private protected virtual void BaseCheckState()
        {
            IsBodyHovered = false;

            glyphController.Text = Glyph;

            glyphController.IsHovered = descriptionRectangle.IsHovered = quantityRectangle.IsHovered = closeGlyphController.IsHovered = false;
            ocoGlyphController.IsHovered = false;
        }

        /// <summary>
        /// The base theme refresh runs first, then both text rectangles refresh their own styling.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            descriptionRectangle?.OnThemeChanged();
            quantityRectangle?.OnThemeChanged();
        }
        #endregion
    }
}
