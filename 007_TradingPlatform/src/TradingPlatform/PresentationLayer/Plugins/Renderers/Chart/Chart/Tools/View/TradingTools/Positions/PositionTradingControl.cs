/*
 * Draws and hit-tests the chart plate of an open position: a glyph, two description cells, a close
 * glyph, an optional price label, and stop-loss and take-profit previews. Colours come from
 * buy/sell styles, or from profit/loss styles chosen by the sign of GrossPnL when
 * positionStyle.ColoringScheme is not the default. Draw sets Height and the sub-control locations,
 * and the mouse checks then test against those positions. Collapse, hover and highlight state fan
 * out to the sub-controls. Collapse also reaches existing stop-loss and take-profit tools found
 * through the renderer.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Positions
{
	using g;
	using 냣;
	using 너;
	using 난;
	using 넎;
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls;
    using TradingPlatform.PresentationLayer.Renderers;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    internal class PositionTradingControl : TradingObjectControl
	{
		private const string GlyphText = "\ue93d";
		private Position position;
		/// <summary>
		/// textRectangle shows description entry 0 right-aligned, and additionalTextRectangle shows
		/// entry 1 left-aligned. Both follow the plate's IsBuy, collapse and highlight state.
		/// </summary>
		private TradingTextRectangle textRectangle, additionalTextRectangle;
		private Point lastMousePoint;
		/// <summary>
		/// Supplies TradingToolsAlignment, ShowOrders and the lookup of stop-loss and take-profit
		/// tool views by order id.
		/// </summary>
		private ChartTradingToolsRenderer renderer;
		/// <summary>
		/// Its ColoringScheme decides whether the plate and price line use buy/sell colours
		/// (default) or profit/loss colours.
		/// </summary>
		private readonly PnlPlateStyle positionStyle;

		protected override string Glyph => qf.낟냠();

		public override bool IsCollapsed
		{
			get => base.IsCollapsed;
			set
			{
				// Returns early when the value is unchanged, so the order tool lookups below run
				// only on a real change.
				if (base.IsCollapsed == value)
					return;

				base.IsCollapsed = value;

				textRectangle.IsVisible = !value;
				additionalTextRectangle.IsVisible = !value;

                // An attached stop-loss or take-profit order may have its own SlTpTradingTool
                // view, which collapses or expands together with the plate. A missing order or
                // view is skipped.
                Order order = Position.StopLoss;
                if (order != null)
				{
					TradingToolViewBase view = renderer.GetToolByTicketAndType(order.Id, typeof(OrderTools.SlTpTradingTool));
					if (view != null)
						view.Collapsed = IsCollapsed;
				}

				order = Position.TakeProfit;
				if (order != null)
				{
					TradingToolViewBase view = renderer.GetToolByTicketAndType(order.Id, typeof(OrderTools.SlTpTradingTool));
					if (view != null)
						view.Collapsed = IsCollapsed;
				}
			}
		}

		/// <summary>
		/// When an order of this kind exists, its preview is neither drawn nor able to capture the
		/// mouse.
		/// </summary>
		public override bool AlreadyHasTp => Position.TakeProfit != null;

		public override bool AlreadyHasSl => Position.StopLoss != null;

		public Position Position
		{
			get => position;
			set => position = value;
		}

		public override bool HighlightRequired
		{
			get => base.HighlightRequired;
			set
			{
				base.HighlightRequired = value;
                // While the close glyph is hovered, turning highlight on lights only the close
                // glyph. Otherwise all four parts take the value, including false.
                if (value && closeGlyphController.IsHovered)
				{
					textRectangle.HightlightRequired = false;
					additionalTextRectangle.HightlightRequired = false;
					glyphController.HightlightRequired = false;
					closeGlyphController.HightlightRequired = true;
					return;
				}

				glyphController.HightlightRequired = value;
				textRectangle.HightlightRequired = value;
				additionalTextRectangle.HightlightRequired = value;
				closeGlyphController.HightlightRequired = value;
			}
		}

		/// <summary>
		/// Checks run in order: orders shown on the renderer, SlTPVisibility not Hidden, hover
		/// present when VisibleOnHover, then TradingOperations must report Success for this
		/// position. The result is recomputed on every read, and Draw reads it several times.
		/// </summary>
		public override bool AllowTP
		{
			get
			{
                if (!renderer.ShowOrders)
					return false;

				if (tradingToolStyle.SlTPVisibility == TradingToolBaseStyleElementVisibility.Hidden)
					return false;

				if (tradingToolStyle.SlTPVisibility == TradingToolBaseStyleElementVisibility.VisibleOnHover && !IsHovered)
					return false;
                return TradingOperations.IsOrderTpAllowed(new TradingOperationParameters()
                {
                    Position = Position
                }).Status == TradingOperationStatus.Success;

            }
		}

		/// <summary>
		/// Uses the same gates as AllowTP, ending with the stop-loss permission check.
		/// </summary>
		public override bool AllowSL
		{
			get
			{
                if (!renderer.ShowOrders)
					return false;

				if (tradingToolStyle.SlTPVisibility == TradingToolBaseStyleElementVisibility.Hidden)
					return false;

				if (tradingToolStyle.SlTPVisibility == TradingToolBaseStyleElementVisibility.VisibleOnHover && !IsHovered)
					return false;

                return TradingOperations.IsOrderSlAllowed(new TradingOperationParameters()
                {
                    Position = Position
                }).Status == TradingOperationStatus.Success;
            }
		}

		public override bool IsBuy
		{
			get => base.IsBuy;
			set
			{
				// Compares with the base value before the text cells are updated, so setting the
				// same side again does nothing.
				if (IsBuy == value)
					return;

				additionalTextRectangle.IsBuy = value;
				textRectangle.IsBuy = value;

				base.IsBuy = value;
			}
		}

		public PositionTradingControl(Position position,
			ChartTradingToolsRenderer renderer,
			PnlPlateStyle positionStyle,
			BracketsTradingToolStyle style)
			: base(positionStyle, style)
		{
			// Both text cells must exist before Initialize, which sets their alignment, and before
			// the IsBuy setter, which forwards the side to them.
			bool isBuy = position.Side == Side.Buy;

			textRectangle = new TradingTextRectangle(isBuy);
			additionalTextRectangle = new TradingTextRectangle(isBuy);

			Position = position;
			this.renderer = renderer;
			this.positionStyle = positionStyle;
            Initialize();
            SubscribeEvents();
            OnThemeChanged();
            // The cells were already built with this side, so if the base value already matches,
            // the setter's early return leaves nothing stale.
            IsBuy = isBuy;

            // One-position mode applies when either the symbol or the account nets into a single
            // position.
            OnePositionMode = position.Symbol.NettingType == NettingType.OnePosition || position.Account.NettingType == NettingType.OnePosition;
        }

		public override void Initialize()
		{
			base.Initialize();
			textRectangle.TextAlignment = StringAlignment.Far;
			additionalTextRectangle.TextAlignment = StringAlignment.Near;
		}

		public override Pen GetPriceLinePen()
		{
			if (!tradingToolStyle.ShowPriceLine)
				return null;

			if (positionStyle.ColoringScheme == default)
				return base.GetPriceLinePen();

			// A null GrossPnL makes the lifted comparison false, so null and 0.0 both give the
			// loss pen. Only strictly positive values give the profit pen.
			if (!(Position.GrossPnL?.Value > 0.0))
				return positionStyle.LossPriceLinePen;

			return positionStyle.ProfitPriceLinePen;
		}

		public override void Draw(Graphics gr, ChartWindow window)
		{
            ColorResource plateStyle, plateHoverStyle;
            Brush textBrush, textHoverBrush;

            if (positionStyle.ColoringScheme == default)
			{
				plateStyle = IsBuy ? tradingToolStyle.BuyPlateStyle : tradingToolStyle.SellPlateStyle;
				plateHoverStyle = IsBuy ? tradingToolStyle.BuyPlateHoverStyle : tradingToolStyle.SellPlateHoverStyle;
				textBrush = IsBuy ? tradingToolStyle.BuyPlateTextStyle.Brush : tradingToolStyle.SellPlateTextStyle.Brush;
				textHoverBrush = IsBuy ? tradingToolStyle.BuyPlateTextHoverStyle.Brush : tradingToolStyle.SellPlateTextHoverStyle.Brush;
			}
			else
			{
				// As in GetPriceLinePen, zero or missing GrossPnL falls to the loss styles.
				plateStyle = Position.GrossPnL?.Value > 0.0 ? positionStyle.ProfitPlateStyle : positionStyle.LossPlateStyle;
				plateHoverStyle = Position.GrossPnL?.Value > 0.0 ? positionStyle.ProfitPlateHoverStyle : positionStyle.LossPlateHoverStyle;
				textBrush = Position.GrossPnL?.Value > 0.0 ? positionStyle.ProfitPlateTextStyle.Brush : positionStyle.LossPlateTextStyle.Brush;
				textHoverBrush = Position.GrossPnL?.Value > 0.0 ? positionStyle.ProfitPlateTextHoverStyle.Brush : positionStyle.LossPlateTextHoverStyle.Brush;
			}

            int left = Location.X;

			// With right alignment the glyph is pushed right, leaving room to its left for each
			// preview that will be shown and for the price label. Each gets a 4 px gap, and the
			// label gets 5. For example, preview widths 20 and 20 and a 50 px label give left =
			// Location.X + 24 + 24 + 55 = Location.X + 103.
			if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right && !IsCollapsed)
			{
				if (!AlreadyHasSl && AllowSL)
					left += slPreviewController.CollpasedWidth + 4;

				if (!AlreadyHasTp && AllowTP)
					left += tpPreviewController.CollpasedWidth + 4;

				if (tradingToolStyle.ShowPriceLabel)
					left += priceController.Rectangle.Width + 4 + 1;
			}

			// Height is the measured text plus one pixel. It is recomputed on each Draw and shared
			// by every cell drawn here and by the take-profit anchor.
			Height = (int)gr.MeasureString(textRectangle.Text, tradingToolStyle.FontsProvider.TextFont).Height + 1;

			glyphController.Location = new Point(left, Location.Y);
			// Parsed as (IsHovered && ShowPriceLabel) || !IsCollapsed. An expanded plate always
			// gets the shadow, and a collapsed one gets it only while hovered with a price label.
			if (IsHovered && tradingToolStyle.ShowPriceLabel || !IsCollapsed)
				shadowController.Draw(gr, tradingToolStyle.PlateBackgroundStyle.Brush, Rectangle);

			glyphController.TextYCorrection = Global.GetTextYCorrection(tradingToolStyle.FontsProvider.GlyphFont.Size);
			glyphController.TextXCorrection = Global.GetTextXCorrection();
			glyphController.Draw(gr, plateStyle.Brush, plateHoverStyle.Brush, plateStyle.Pen, plateHoverStyle.Pen, textBrush, textHoverBrush, Height, tradingToolStyle.FontsProvider.GlyphFont);

			// Each cell starts at the Right of the previous cell's Rectangle, giving glyph, text,
			// additional text, close glyph. Reordering these steps shifts the layout.
			textRectangle.Location = new Point(glyphController.Rectangle.Right, Location.Y);
			textRectangle.Draw(gr, plateStyle.Brush, plateHoverStyle.Brush, plateStyle.Pen, plateHoverStyle.Pen, textBrush, textHoverBrush, Height, tradingToolStyle.FontsProvider.TextFont);

			additionalTextRectangle.Location = new Point(textRectangle.Rectangle.Right, Location.Y);
			additionalTextRectangle.Draw(gr, plateStyle.Brush, plateHoverStyle.Brush, plateStyle.Pen, plateHoverStyle.Pen, textBrush, textHoverBrush, Height, tradingToolStyle.FontsProvider.TextFont);

			closeGlyphController.Location = new Point(additionalTextRectangle.Rectangle.Right, Location.Y);
			closeGlyphController.TextYCorrection = Global.GetTextYCorrection(tradingToolStyle.FontsProvider.GlyphFont.Size);
			closeGlyphController.TextXCorrection = Global.GetTextXCorrection();
			closeGlyphController.Draw(gr, plateStyle.Brush, plateHoverStyle.Brush, plateStyle.Pen, plateHoverStyle.Pen, textBrush, textHoverBrush, Height, tradingToolStyle.FontsProvider.GlyphFont);

			if (tradingToolStyle.ShowPriceLabel)
			{
				// Right alignment puts the label left of the glyph, inside the space reserved
				// above. Otherwise it follows the glyph when collapsed or the close glyph when
				// expanded, 5 px away.
				if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
				{
					int priceLeft = glyphController.Location.X - priceController.Rectangle.Width - 4;
					priceController.Location = new Point(priceLeft, Location.Y);
				}
				else if (IsCollapsed)
				{
					priceController.Location = new Point(glyphController.Rectangle.Right + 4 + 1, Location.Y);
				}
				else
				{
					priceController.Location = new Point(closeGlyphController.Rectangle.Right + 4 + 1, Location.Y);
				}

				priceController.Draw(gr, tradingToolStyle.PriceLabelBackgroundStyle.Brush, tradingToolStyle.PriceLabelBackgroundStyle.Pen, tradingToolStyle.PriceLabelTextStyle.Brush, Height, tradingToolStyle.FontsProvider.TextFont);
			}

			// The preview drawn second lands on top. While the stop-loss preview is hovered and
			// holds the mouse, it is drawn last so it stays above the take-profit preview.
			if (IsSlHovered && IsSlCaptureMouse)
			{
				DrawTpPreview(gr, window);
				DrawSlPreview(gr, window);
			}
			else
			{
				DrawSlPreview(gr, window);
				DrawTpPreview(gr, window);
			}

			base.Draw(gr, window);
		}

		public override bool CheckMouseDown(ChartMouseNativeEventArgs e)
		{
			// A preview captures the mouse only when the press is inside it and the preview is
			// allowed and not replaced by an existing order.
			IsSlCaptureMouse = slPreviewController.CheckIsMouseIn(e.Location) && !AlreadyHasSl && AllowSL;
			IsTpCaptureMouse = tpPreviewController.CheckIsMouseIn(e.Location) && !AlreadyHasTp && AllowTP;

			bool closeClicked = closeGlyphController.CheckMouseDown(e);
			// Parsed as (glyph | close) || additional || text. The non-short-circuit | always runs
			// both glyph checks, while the text cells are checked only if neither glyph was hit.
			// Only a close click marks the event handled.
			IsMouseCaptured = glyphController.CheckMouseDown(e) | closeClicked || additionalTextRectangle.CheckMouseDown(e) || textRectangle.CheckMouseDown(e);
			e.Handled = closeClicked;
			return IsMouseCaptured;
		}

		public override bool CheckIsMouseIn(Point point)
		{
			// Hover is rebuilt on every move: all flags are cleared, every part is tested without
			// short-circuiting, and the results are then combined by priority.
			ResetHover();

			bool glyphHovered = glyphController.CheckIsMouseIn(point);
			// The preview checks' return values are discarded here.
			slPreviewController.CheckIsMouseIn(point);
			tpPreviewController.CheckIsMouseIn(point);
			bool textHovered = textRectangle.CheckIsMouseIn(point);
			bool additionalTextHovered = additionalTextRectangle.CheckIsMouseIn(point);
			bool closeHovered = closeGlyphController.CheckIsMouseIn(point);

			// Hovering either text cell lights both cells and the glyph together.
			if (textHovered | additionalTextHovered)
			{
				additionalTextRectangle.IsHovered = true;
				textRectangle.IsHovered = true;
				glyphController.IsHovered = true;
			}

			if (glyphHovered)
			{
				// While hovered, the glyph text switches to one of two values picked by
				// IsCollapsed. ResetHover restores the default on the next check.
				glyphController.Text = IsCollapsed ? qf.냬냶() : qf.냣낛();
				glyphController.IsHovered = true;
			}

			// The close glyph wins over everything else, so its hover clears the flags set above.
			if (closeHovered)
			{
				closeGlyphController.IsHovered = true;
				additionalTextRectangle.IsHovered = false;
				textRectangle.IsHovered = false;
				glyphController.IsHovered = false;
			}

			lastMousePoint = point;
			// Passes the vertical position on for stop-loss and take-profit dragging. The result
			// is whether the point lies in the whole plate Rectangle, not in any one part.
			ProcessSlTpMoving(point.Y);
			return Rectangle.Contains(point);
		}

		public override void ProcessMouseUp()
		{
			// Capture is cleared before the base handler runs.
			IsMouseCaptured = false;
			base.ProcessMouseUp();
		}

		private void ResetHover()
		{
			glyphController.Text = qf.낟냠();
			closeGlyphController.IsHovered = false;
			additionalTextRectangle.IsHovered = false;
			textRectangle.IsHovered = false;
			glyphController.IsHovered = false;
		}

		public override void SetDescription(List<string> description)
		{
			// An empty list keeps the current texts. Any other list must hold at least three
			// entries (text, additional text, price label), or indexing throws
			// ArgumentOutOfRangeException.
			if (!description.Any())
				return;

			textRectangle.Text = description[0];
			additionalTextRectangle.Text = description[1];
			priceController.Text = description[2];
		}

		/// <summary>
		/// Lays out and fills the stop-loss preview. Collapsed, it only takes its slot in the row;
		/// expanded, it shows the price, a tick, points or currency description, and an anchor
		/// mark.
		/// </summary>
		private void DrawSlPreview(Graphics gr, ChartWindow window)
		{
			if (!AllowSL)
				return;

			int clipBoundsRight = (int)gr.ClipBounds.Right;

			if (slPreviewController.IsCollapsed)
			{
				// The collapsed slot is 5 px right of the price label, or of the close glyph when
				// there is no label. With right alignment it sits left of the glyph, past the
				// label and a 4 px gap.
				int left = (tradingToolStyle.ShowPriceLabel ? priceController.Rectangle.Right : closeGlyphController.Rectangle.Right) + 4 + 1;
				if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
					left = glyphController.Location.X - (tradingToolStyle.ShowPriceLabel ? priceController.Rectangle.Width + 4 : 0) - slPreviewController.CollpasedWidth - 4;

				slPreviewController.Location = new Point(left, Location.Y);
			}
			else
			{
				// The rounded price is written back into CurrentSLPrice, so later readers see the
				// tick-aligned value.
				CurrentSLPrice = Position.Symbol.RoundPriceToTickSize(CurrentSLPrice, double.NaN);
				double openPrice = Position.Symbol.RoundPriceToTickSize(Position.OpenPrice, double.NaN);

				if (!ErrorMode)
				{
					// Currency text is computed for the default type and for TicksAndCurrency.
					// When the core returns no PnL or no NetPnL, PositionTextResolver formats a
					// value from the same inputs. The default type puts it in Description, while
					// TicksAndCurrency puts it in Pnl and leaves Description for ticks below.
					if (bracketsTradingToolStyle.StopLoss.PnLType == default || bracketsTradingToolStyle.StopLoss.PnLType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
					{
						PnLRequestParameters pnlParams = new PnLRequestParameters()
						{
							Symbol = Position.Symbol,
							Account = Position.Account,
							OpenPrice = Position.OpenPrice,
							Side = Position.Side,
							Quantity = Position.Quantity,
							ClosePrice = CurrentSLPrice
						};
						PnL pnL = Core.Instance.CalculatePnL(pnlParams);

						string formatted = pnL?.NetPnL == null
							? PositionTextResolver.GetValue(pnlParams.Symbol, pnlParams.Side, pnlParams.OpenPrice, pnlParams.ClosePrice, pnlParams.Quantity)
							: pnL.NetPnL.Format();

						if (bracketsTradingToolStyle.StopLoss.PnLType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
						{
							slPreviewController.Pnl = formatted;
						}
						else
						{
							slPreviewController.Description = formatted;
							slPreviewController.Pnl = null;
						}
					}
					else
					{
						slPreviewController.Pnl = null;
					}

					ChartTradingToolsRendererPnlType pnlType = bracketsTradingToolStyle.StopLoss.PnLType;
					if (pnlType == ChartTradingToolsRendererPnlType.Ticks || pnlType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
					{
						// Ticks are counted from the rounded open price over the signed price
						// distance, and the int cast truncates toward zero, so 12.7 becomes 12 and
						// -12.7 becomes -12.
						decimal ticks = TickOffsets.CountTicks(Position.Symbol, openPrice, (decimal)(CurrentSLPrice - openPrice), false, double.NaN);
						slPreviewController.Description = ((int)ticks).ToString() + qf.냎너();
					}
					else if (pnlType == ChartTradingToolsRendererPnlType.Points)
					{
						string points = Position.Symbol.GetFormattedPoints(Position.Side, CurrentSLPrice, openPrice);
						slPreviewController.Description = points + qf.낟냱();
					}
				}
				else
				{
					// In error mode the description shows invalidPriceText and no currency is
					// shown.
					slPreviewController.Description = invalidPriceText;
					slPreviewController.Pnl = null;
				}

				slPreviewController.Price = Position.Symbol.FormatPrice(CurrentSLPrice);
				if (renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
				{
					// Keeps the expanded preview left of the glyph, with at least 18 px plus its
					// width inside the clip's right edge. For example, clip right 800, width 120,
					// glyph left 700 and collapsed width 20 give min(675, 662) = 662.
					int left = Math.Min(glyphController.Rectangle.Left - slPreviewController.CollpasedWidth - 5, clipBoundsRight - 13 - slPreviewController.Rectangle.Width - 5);
					slPreviewController.Location = new Point(left, slPreviewController.Location.Y);
				}

				// The 4x4 anchor square sits 5 px right of the preview's X and 6 px below the
				// plate top. With default alignment, a line runs from its bottom to the preview's
				// Y.
				Rectangle anchorRectangle = new Rectangle(slPreviewController.Rectangle.X - 3 + 8, Location.Y - 2 + 8, 4, 4);
				if (renderer.TradingToolsAlignment == default)
				{
					gr.DrawRectangle(bracketsTradingToolStyle.StopLoss.PriceLinePen, anchorRectangle);
					gr.DrawLine(bracketsTradingToolStyle.StopLoss.PriceLinePen, new Point(anchorRectangle.Left + 2, anchorRectangle.Bottom),
						new Point(anchorRectangle.Left + 2, slPreviewController.Rectangle.Location.Y));
				}
			}

			// Layout and text are updated even when a stop-loss exists, but the preview is drawn
			// only when there is none.
			if (!AlreadyHasSl)
				slPreviewController.Draw(gr, window);
		}

		/// <summary>
		/// Mirrors DrawSlPreview for the take-profit, with the collapsed slot placed after the
		/// stop-loss slot whenever no stop-loss exists.
		/// </summary>
		private void DrawTpPreview(Graphics gr, ChartWindow window)
		{
			if (!AllowTP)
				return;

            int clipBoundsRight = (int)gr.ClipBounds.Right;

			if (tpPreviewController.IsCollapsed)
			{
				// For example, with close glyph Right 200, no price label, no stop-loss and a
				// stop-loss collapsed width of 20, left = 200 + 24 + 5 = 229. With an existing
				// stop-loss it would be 205.
				int left = (tradingToolStyle.ShowPriceLabel ? priceController.Rectangle.Right : closeGlyphController.Rectangle.Right) + (!AlreadyHasSl ? slPreviewController.CollpasedWidth + 4 : 0) + 4 + 1;
				if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
					left = glyphController.Location.X - (tradingToolStyle.ShowPriceLabel ? priceController.Rectangle.Width + 4 : 0) - tpPreviewController.CollpasedWidth - 4 - (!AlreadyHasSl ? slPreviewController.CollpasedWidth + 4 : 0);

				tpPreviewController.Location = new Point(left, Location.Y);
			}
			else
			{
				CurrentTPPrice = Position.Symbol.RoundPriceToTickSize(CurrentTPPrice, double.NaN);
				double openPrice = Position.Symbol.RoundPriceToTickSize(Position.OpenPrice, double.NaN);

				if (!ErrorMode)
				{
					if (bracketsTradingToolStyle.TakeProfit.PnLType == default || bracketsTradingToolStyle.TakeProfit.PnLType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
					{
						PnLRequestParameters pnlParams = new PnLRequestParameters()
						{
							Symbol = Position.Symbol,
							Account = Position.Account,
							OpenPrice = Position.OpenPrice,
							Side = Position.Side,
							Quantity = Position.Quantity,
							ClosePrice = CurrentTPPrice
						};
						PnL pnL = Core.Instance.CalculatePnL(pnlParams);

						string formatted = pnL?.NetPnL == null
							? PositionTextResolver.GetValue(pnlParams.Symbol, pnlParams.Side, pnlParams.OpenPrice, pnlParams.ClosePrice, pnlParams.Quantity)
							: pnL.NetPnL.Format();

						if (bracketsTradingToolStyle.TakeProfit.PnLType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
						{
							tpPreviewController.Pnl = formatted;
						}
						else
						{
							tpPreviewController.Description = formatted;
							tpPreviewController.Pnl = null;
						}
					}
					else
					{
						tpPreviewController.Pnl = null;
					}

					ChartTradingToolsRendererPnlType pnlType = bracketsTradingToolStyle.TakeProfit.PnLType;
					if (pnlType == ChartTradingToolsRendererPnlType.Ticks || pnlType == ChartTradingToolsRendererPnlType.TicksAndCurrency)
					{
						decimal ticks = TickOffsets.CountTicks(Position.Symbol, openPrice, (decimal)(CurrentTPPrice - openPrice), false, double.NaN);
						tpPreviewController.Description = ((int)ticks).ToString() + qf.냎너();
					}
					else if (pnlType == ChartTradingToolsRendererPnlType.Points)
					{
						string points = Position.Symbol.GetFormattedPoints(Position.Side, CurrentTPPrice, openPrice);
						tpPreviewController.Description = points + qf.낟냱();
					}
				}
				else
				{
					tpPreviewController.Description = invalidPriceText;
					tpPreviewController.Pnl = null;
				}

				tpPreviewController.Price = Position.Symbol.FormatPrice(CurrentTPPrice);
				if (renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
				{
					// With right alignment, the expanded preview sits left of the glyph past the
					// collapsed widths, capped by the clip edge as for the stop-loss.
					int left = Math.Min(glyphController.Location.X - slPreviewController.CollpasedWidth - 5 - (!AlreadyHasSl ? tpPreviewController.CollpasedWidth + 5 : 0), clipBoundsRight - 13 - tpPreviewController.Rectangle.Width - 5);
					tpPreviewController.Location = new Point(left, tpPreviewController.Location.Y);
				}

				// This anchor is offset by Height: with Height 16 it sits at preview X + 5 and
				// plate top + 14. The line runs from its top to the preview's Y.
				Rectangle areaRectangle = new Rectangle(tpPreviewController.Rectangle.X - 3 + Height / 2, Location.Y - 2 + Height, 4, 4);

				if (renderer.TradingToolsAlignment == default)
				{
					gr.DrawRectangle(bracketsTradingToolStyle.TakeProfit.PriceLinePen, areaRectangle);
					gr.DrawLine(bracketsTradingToolStyle.TakeProfit.PriceLinePen, new Point(areaRectangle.Left + 2, areaRectangle.Top),
						new Point(areaRectangle.Left + 2, tpPreviewController.Rectangle.Location.Y));
				}
			}

			if (!AlreadyHasTp)
			{
				tpPreviewController.Draw(gr, window);
			}
		}

		/// <summary>
		/// Empty override, so the constructor's call does nothing and does not reach the base
		/// version.
		/// </summary>
		public override void OnThemeChanged()
		{
		}
	}
}
