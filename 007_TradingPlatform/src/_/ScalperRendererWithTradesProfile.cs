/*
 * An abstract scalper column renderer that draws a bid value, an ask value or a separator in each
 * visible price row, with optional horizontal histogram bars behind the text. Subclasses supply
 * each level's values and brushes through GetLevelValues and the bar scale through GetValueRange.
 * Draw looks up each row's price in scalperProvider, skips rows with no level or with zero values,
 * measures and positions the text, draws the bars, and then draws the text on top. The color
 * properties rebuild their brushes whenever they are set. They are filled from the theme in
 * OnThemeChanged and from saved settings in the Settings setter. DataType chooses the sides and
 * the single-side mode.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace 냤;

internal abstract class ScalperRendererWithTradesProfile : 냤냒, 너.IScalperCacheClientRenderer
{
	private const string XSymbol = "x";

	/// <summary>
	/// Draw adds this sign only to the string it measures, never to the drawn text, so values with
	/// and without a sign take up the same width.
	/// </summary>
	private const char MinusSign = '-';

	/// <summary>
	/// Draw looks up each row's price here and skips any row for which the lookup returns false.
	/// </summary>
	protected readonly 난.ILiquidityLevelsProvider scalperProvider;

	/// <summary>
	/// Every DrawString in Draw uses this format. Text is pushed to the right end of its measured
	/// rectangle, centered vertically, kept on one line and ended with an ellipsis if it is
	/// clipped.
	/// </summary>
	private readonly System.Drawing.StringFormat stringFormat;

	private System.Drawing.Color positiveColor;

	protected System.Drawing.Brush positiveBrush;

	private System.Drawing.Color negativeColor;

	protected System.Drawing.Brush negativeBrush;

	private System.Drawing.Color positiveHistogramColor;

	protected System.Drawing.Brush positiveHistogramBrush;

	private System.Drawing.Color negativeHistogramColor;

	protected System.Drawing.Brush negativeHistogramBrush;

	private System.Drawing.Color defaultHistogramColor;

	protected System.Drawing.Brush defaultHistogramBrush;

	/// <summary>
	/// Formatting through FormatQuantity happens only when this is set and a FormattedValueProvider
	/// exists. This flag alone also decides whether the Near alignment and the left clamp start at
	/// the renderer's X or two pixels to its right.
	/// </summary>
	protected bool useFormattedValues;

	/// <summary>
	/// When set, a non-negative bid or a positive ask is measured as if it had a leading minus
	/// sign.
	/// </summary>
	protected bool reserveSignSpace;

	private bool showHistogram = true;

	/// <summary>
	/// In mode 낒냶냙 the bar opacity scales with the value. Any other mode draws bars with the brush
	/// color unchanged.
	/// </summary>
	private 너.너냐 histogramColorMode = 너.너냐.낒냶냙;

	/// <summary>
	/// DrawHistogram places bars from the center for 낒냶넍 and from the edges for 낒냶나. For any other
	/// value each bar fills the whole renderer rectangle, whatever its computed width.
	/// </summary>
	private 너.너냜 histogramAlignment;

	/// <summary>
	/// Assigning this public field directly skips the side effects of the DataType setter, so the
	/// single-side state and the alignments are left as they were.
	/// </summary>
	public TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType dataType;

	/// <summary>
	/// Sets the bar direction when only one side is shown. The DataType setter and the saved
	/// settings both overwrite it.
	/// </summary>
	private 너.너냝 sideDirection = 너.너냝.낒냶냑;

	/// <summary>
	/// True only after DataType is set to Bid or Ask. It changes the bar direction, halves the bar
	/// width in center alignment and adds the side-direction setting.
	/// </summary>
	private bool isSingleSide;

	private bool allowCustomizeChangeColors;

	private bool allowPositiveNegativeColors;

	private bool isActiveCacheClient;

	/// <summary>
	/// Each color setter creates a matching SolidBrush, so the brush fields, which Draw and
	/// subclasses paint with, always follow the color.
	/// </summary>
	protected System.Drawing.Color PositiveColor
	{
		get
		{
			return positiveColor;
		}
		set
		{
			positiveColor = value;
			positiveBrush = new System.Drawing.SolidBrush(positiveColor);
		}
	}

	protected System.Drawing.Color NegativeColor
	{
		get
		{
			return negativeColor;
		}
		set
		{
			negativeColor = value;
			negativeBrush = new System.Drawing.SolidBrush(negativeColor);
		}
	}

	protected System.Drawing.Color PositiveHistogramColor
	{
		get
		{
			return positiveHistogramColor;
		}
		set
		{
			positiveHistogramColor = value;
			positiveHistogramBrush = new System.Drawing.SolidBrush(positiveHistogramColor);
		}
	}

	protected System.Drawing.Color NegativeHistogramColor
	{
		get
		{
			return negativeHistogramColor;
		}
		set
		{
			negativeHistogramColor = value;
			negativeHistogramBrush = new System.Drawing.SolidBrush(negativeHistogramColor);
		}
	}

	protected System.Drawing.Color DefaultHistogramColor
	{
		get
		{
			return defaultHistogramColor;
		}
		set
		{
			defaultHistogramColor = value;
			defaultHistogramBrush = new System.Drawing.SolidBrush(defaultHistogramColor);
		}
	}

	/// <summary>
	/// Raised by OnMenuItemClick when the item added in GetContextMenuItems is chosen.
	/// </summary>
	public event Action ContextMenuItemClicked;

	protected bool AllowCustomizeChangeColors
	{
		get
		{
			return allowCustomizeChangeColors;
		}
		set
		{
			allowCustomizeChangeColors = value;
		}
	}

	protected bool AllowPositiveNegativeColors
	{
		get
		{
			return allowPositiveNegativeColors;
		}
		set
		{
			allowPositiveNegativeColors = value;
		}
	}

	public TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType DataType
	{
		get
		{
			return dataType;
		}
		// BidAsk forces centered bars and centered content and turns single-side mode off. Bid and
		// Ask turn single-side mode on and fix the direction, but keep the current alignments.
		// Undefined changes nothing except the stored value.
		set
		{
			dataType = value;
			switch (dataType)
			{
			case TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.BidAsk:
				histogramAlignment = 너.너냜.낒냶넍;
				ContentAligment = TradingPlatform.BusinessLayer.NativeAlignment.Center;
				isSingleSide = false;
				break;
			case TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.Bid:
				sideDirection = 너.너냝.낒냶냑;
				isSingleSide = true;
				break;
			case TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.Ask:
				sideDirection = 너.너냝.낒냶넅;
				isSingleSide = true;
				break;
			}
		}
	}

	public override bool Visible
	{
		get
		{
			return base.Visible;
		}
		// The cache-client flag is updated before base.Visible, so it always matches the
		// visibility.
		set
		{
			IsActiveCacheClient = value;
			base.Visible = value;
		}
	}

	public bool IsActiveCacheClient
	{
		get
		{
			return isActiveCacheClient;
		}
		private set
		{
			isActiveCacheClient = value;
		}
	}

	/// <summary>
	/// Returns the values and brushes for one level and row index. Draw treats a zero value as
	/// empty for that side.
	/// </summary>
	protected abstract (double bidValue, System.Drawing.Brush bidFontBrush, System.Drawing.Brush bidHistogramBrush, double askValue, System.Drawing.Brush askFontBrush, System.Drawing.Brush askHistogramBrush) GetLevelValues(너.LiquidityLevel level, int index);

	/// <summary>
	/// Supplies the range that DrawHistogram scales against. MaxValue is the divisor for the bar
	/// width and MaxValue minus MinValue is the divisor for the opacity.
	/// </summary>
	protected abstract (double MaxValue, double MinValue) GetValueRange(TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType type);

	public ScalperRendererWithTradesProfile(TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperGeneralSettings controlRenderSettings, TradingPlatform.PresentationLayer.Renderers.LadderView.Model.Level2ModelBase model, 난.ILiquidityLevelsProvider scalperProvider, TradingPlatform.PresentationLayer.Plugins.IModifierKeys modifierKeys)
		: base(controlRenderSettings, model, modifierKeys)
	{
		this.scalperProvider = scalperProvider;
		useFormattedValues = true;
		reserveSignSpace = true;
		ContentAligment = TradingPlatform.BusinessLayer.NativeAlignment.Left;
		AllowCustomizeChangeColors = true;
		AllowPositiveNegativeColors = false;
		AllowCustomizeContentAligment = true;
		EnabledTotal = false;
		IsSupportedValueVisualisationSettings = false;
		// Stays Far-aligned whatever the content alignment is. Draw positions each rectangle
		// itself, so this only decides where text sits inside its own box.
		stringFormat = new System.Drawing.StringFormat
		{
			Alignment = System.Drawing.StringAlignment.Far,
			LineAlignment = System.Drawing.StringAlignment.Center,
			Trimming = System.Drawing.StringTrimming.EllipsisCharacter,
			FormatFlags = System.Drawing.StringFormatFlags.NoWrap
		};
	}

	public override void Draw(System.Drawing.Graphics gr)
	{
		// The base draw runs first, so the rows drawn below appear on top of whatever it paints.
		base.Draw(gr);
		if (낒날넎 == null || !base.Visible)
		{
			return;
		}
		System.Drawing.Font font = base.ContentFont ?? 낒넑낤.MainTextFont;
		bool useFormattedValue = useFormattedValues && 낒넑낤.FormattedValueProvider != null;
		// Bid text shows for Undefined or Bid, ask text shows for Undefined or Ask, and the
		// separator shows only for BidAsk.
		bool showBid = DataType == TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.Undefined || DataType == TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.Bid;
		bool showSeparator = DataType == TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.BidAsk;
		bool showAsk = DataType == TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.Undefined || DataType == TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.Ask;
		System.Drawing.RectangleF rect = new System.Drawing.RectangleF
		{
			Height = 낒날넎.Tick_HeightPixel
		};
		// Row i covers Tick_HeightPixel pixels, starting i times that height below the top of the
		// renderer.
		for (int i = 0; i < 낒날넎.Items.Count; i++)
		{
			TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperDataItemBase dataItem = 낒날넎.Items[i];
			System.Drawing.Brush separatorBrush = 넌(i);
			if (!scalperProvider.낿(dataItem.Price, out 너.LiquidityLevel level))
			{
				continue;
			}
			var (bidValue, bidFontBrush, bidHistogramBrush, askValue, askFontBrush, askHistogramBrush) = GetLevelValues(level, i);
			// Skips the row when both values are zero, or when the single side that is shown has a
			// zero value.
			if (bidValue == 0.0 && askValue == 0.0 || (DataType == TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.Bid && bidValue == 0.0) || (DataType == TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.Ask && askValue == 0.0))
			{
				continue;
			}
			int y = base.Rectangle.Y + i * 낒날넎.Tick_HeightPixel;
			// The rectangle is shared by every row and each later step moves X forward by Width,
			// so Width must start at zero for each row.
			rect.Width = 0f;
			rect.Y = y;
			float totalWidth = 0f;
			bool isBracketed = false;
			System.Drawing.Rectangle cellRect = new System.Drawing.Rectangle
			{
				Height = (int)rect.Height,
				Width = base.Rectangle.Width,
				X = base.Rectangle.X,
				Y = (int)rect.Y
			};
			// The cell style can fill the background, replace both font brushes, and add a bracket
			// that is drawn last so it sits above the text.
			너.CellStyle itemStyle = 낒(dataItem);
			isBracketed = itemStyle.Type == 너.CellStyleType.Bracket;
			if (itemStyle.CellBrush != null)
			{
				gr.FillRectangle(itemStyle.CellBrush, cellRect);
			}
			if (itemStyle.FontBrush != null)
			{
				bidFontBrush = itemStyle.FontBrush;
				askFontBrush = itemStyle.FontBrush;
			}
			string bidText = string.Empty;
			System.Drawing.SizeF bidSize = System.Drawing.SizeF.Empty;
			if (showBid)
			{
				bidText = (useFormattedValue ? 낒넑낤.FormattedValueProvider.FormatQuantity(bidValue, 낒날넎.Symbol, TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(낒날넎.Symbol.SymbolType)) : bidValue.ToString());
				bidSize = gr.MeasureString((reserveSignSpace && bidValue >= 0.0) ? new System.Text.StringBuilder().Append(MinusSign).Append(bidText).ToString() : bidText, font);
				totalWidth += bidSize.Width;
			}
			System.Drawing.SizeF separatorSize = System.Drawing.SizeF.Empty;
			if (showSeparator)
			{
				// The separator is measured and drawn with the same string, so its measured width
				// matches what appears.
				separatorSize = gr.MeasureString(g.qf.낗냰(), font);
				totalWidth += separatorSize.Width;
			}
			string askText = string.Empty;
			System.Drawing.SizeF askSize = System.Drawing.SizeF.Empty;
			if (showAsk)
			{
				askText = (useFormattedValue ? 낒넑낤.FormattedValueProvider.FormatQuantity(askValue, 낒날넎.Symbol, TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(낒날넎.Symbol.SymbolType)) : askValue.ToString());
				askSize = gr.MeasureString((reserveSignSpace && askValue > 0.0) ? new System.Text.StringBuilder().Append(MinusSign).Append(askText).ToString() : askText, font);
				totalWidth += askSize.Width;
			}
			// Example for Far: with Right = 200 and a total width of 46, X = 154, so the text ends
			// at the right edge. Centered with a separator, X = center − bidWidth −
			// separatorWidth/2, which puts the separator's middle on the center line. Centered
			// without a separator, the whole block is centered.
			switch (낒낻냷.Alignment)
			{
			case System.Drawing.StringAlignment.Near:
				rect.X = (useFormattedValues ? base.Rectangle.X : (base.Rectangle.X + 2));
				break;
			case System.Drawing.StringAlignment.Center:
				rect.X = (showSeparator ? ((float)(base.Rectangle.X + base.Rectangle.Width / 2) - bidSize.Width - separatorSize.Width / 2f) : ((float)(base.Rectangle.X + base.Rectangle.Width / 2) - totalWidth / 2f));
				break;
			case System.Drawing.StringAlignment.Far:
				rect.X = (float)base.Rectangle.Right - totalWidth;
				break;
			}
			// Text wider than the column is pinned to its left edge instead of starting left of
			// it.
			if (rect.X < (float)base.Rectangle.X)
			{
				rect.X = (useFormattedValues ? base.Rectangle.X : (base.Rectangle.X + 2));
			}
			// Bars are drawn before the text, so the text stays readable above them. A continue
			// inside this block skips the text and the bracket for this row.
			if (showHistogram)
			{
				List<너.HistogramBar> histogramItems = new List<너.HistogramBar>();
				if (showBid)
				{
					if (rect.X > (float)base.Rectangle.Right)
					{
						continue;
					}
					var (maxValue, minValue) = GetValueRange(TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.Bid);
					// With two sides, the bid bar takes 낒냶넅 and the ask bar takes 낒냶냑. With one
					// side, both take sideDirection.
					너.너냝 direction = ((!isSingleSide) ? 너.너냝.낒냶넅 : sideDirection);
					너.HistogramBar bidItem = new 너.HistogramBar(minValue, maxValue, bidValue, bidHistogramBrush, direction);
					histogramItems.Add(bidItem);
				}
				if (showAsk)
				{
					// rect.Width is still zero at this point, so this check uses the same X as the
					// bid check.
					rect.X += rect.Width;
					if (rect.X > (float)base.Rectangle.Right)
					{
						continue;
					}
					var (maxValue2, minValue2) = GetValueRange(TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers.ScalperLiquidityChangesDataType.Ask);
					너.너냝 direction2 = ((!isSingleSide) ? 너.너냝.낒냶냑 : sideDirection);
					너.HistogramBar askItem = new 너.HistogramBar(minValue2, maxValue2, askValue, askHistogramBrush, direction2);
					histogramItems.Add(askItem);
				}
				DrawHistogram(y, gr, histogramItems.ToArray());
			}
			if (showBid)
			{
				if (rect.X > (float)base.Rectangle.Right)
				{
					continue;
				}
				// A negative overflow trims the width to the column. For example, X = 180, width
				// 30 and Right = 200 give overflow −10 and a width of 20.
				rect.Width = bidSize.Width;
				if (rect.Right > (float)base.Rectangle.Right)
				{
					float overflow = (float)base.Rectangle.Right - rect.Right;
					rect.Width += overflow;
				}
				gr.DrawString(bidText, font, bidFontBrush, rect, stringFormat);
			}
			if (showSeparator)
			{
				// The separator starts where the bid text ended, and the ask text starts where the
				// separator ended.
				rect.X += rect.Width;
				if (rect.X > (float)base.Rectangle.Right)
				{
					continue;
				}
				rect.Width = separatorSize.Width;
				if (rect.Right > (float)base.Rectangle.Right)
				{
					rect.Width += (float)base.Rectangle.Right - rect.Right;
				}
				gr.DrawString(g.qf.낗냰(), font, separatorBrush, rect, stringFormat);
			}
			if (showAsk)
			{
				rect.X += rect.Width;
				if (rect.X > (float)base.Rectangle.Right)
				{
					continue;
				}
				rect.Width = askSize.Width;
				if (rect.Right > (float)base.Rectangle.Right)
				{
					rect.Width += (float)base.Rectangle.Right - rect.Right;
				}
				gr.DrawString(askText, font, askFontBrush, rect, stringFormat);
			}
			// Grows 낒낻냲 to at least this row's total text width plus six pixels. It never shrinks
			// here.
			낒낻냲 = Math.Max(낒낻냲, (int)totalWidth + 6);
			if (isBracketed && itemStyle.BracketPen != null)
			{
				base.낿(gr, cellRect, itemStyle.BracketPen);
			}
		}
	}

	public override void Localize()
	{
		base.Localize();
		// Resets the default header text from a localized resource after the base class has
		// localized.
		base.DefaultHeaderText = TradingPlatform.BusinessLayer.loc._(g.qf.남냰(), null, g.qf.남넆());
	}

	public override void OnThemeChanged()
	{
		base.OnThemeChanged();
		// The theme's buy color is used for positive text and bars and its sell color for negative
		// ones. The default bar color follows the main text color. Each setter rebuilds its brush.
		PositiveColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.BuyColor;
		NegativeColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SellColor;
		PositiveHistogramColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.BuyColor;
		NegativeHistogramColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SellColor;
		DefaultHistogramColor = 낒넑낤.MainTextColor.Color;
	}

	public override IEnumerable<TradingPlatform.PresentationLayer.Plugins.NativeMenuItem> GetContextMenuItems()
	{
		IEnumerable<TradingPlatform.PresentationLayer.Plugins.NativeMenuItem> contextMenuItems = base.GetContextMenuItems();
		// A null result from the base becomes an empty list, so the separator and the item are
		// always appended.
		List<TradingPlatform.PresentationLayer.Plugins.NativeMenuItem> items = ((contextMenuItems != null) ? contextMenuItems.ToList() : null) ?? new List<TradingPlatform.PresentationLayer.Plugins.NativeMenuItem>();
		items.Add(new TradingPlatform.PresentationLayer.Plugins.NativeMenuSeparator());
		// The item closes the menu on click and only raises ContextMenuItemClicked.
		items.Add(new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem
		{
			Action = OnMenuItemClick,
			Text = TradingPlatform.BusinessLayer.loc._(g.qf.남낓(), null, g.qf.남넆()),
			ClickType = TradingPlatform.PresentationLayer.Plugins.NativeMenuClickType.Close
		});
		return items;
	}

	private void DrawHistogram(int y, System.Drawing.Graphics gr, params 너.HistogramBar[] data)
	{
		if (data.Length == 0)
		{
			return;
		}
		// Each bar is sized and placed separately. Two bars in one call each get half of the
		// width.
		foreach (너.HistogramBar quantity in data)
		{
			double absValue = Math.Abs(quantity.CurrentValue);
			// The cast throws if a bar brush is some brush type other than SolidBrush.
			System.Drawing.SolidBrush solidBrush = (System.Drawing.SolidBrush)quantity.Brush;
			System.Drawing.Rectangle r = base.Rectangle;
			if (histogramColorMode == 너.너냐.낒냶냙 && quantity.MaxValue != quantity.MinValue)
			{
				// Opacity is 140 × |value| / (max − min), capped at 140. For example, a value of
				// 50 with a range of 0 to 100 gives an alpha of 70.
				int alpha = (int)(140.0 * absValue / (quantity.MaxValue - quantity.MinValue));
				alpha = Math.Min(140, alpha);
				solidBrush = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(alpha, solidBrush.Color));
			}
			// Width is |value| / max of the column width. For example, 50 / 100 × 200 = 100
			// pixels, which becomes 50 when two bars are drawn.
			int width = (int)(absValue / quantity.MaxValue * (double)r.Width);
			if (data.Length > 1)
			{
				width /= 2;
			}
			switch (histogramAlignment)
			{
			case 너.너냜.낒냶넍:
			{
				int center = r.Left + r.Width / 2;
				// In single-side mode the width is halved again. A positive value grows right from
				// the center and any other value grows left.
				if (isSingleSide)
				{
					width /= 2;
					r = ((quantity.CurrentValue > 0.0) ? new System.Drawing.Rectangle(center, y, width, 낒날넎.Tick_HeightPixel) : new System.Drawing.Rectangle(center - width, y, width, 낒날넎.Tick_HeightPixel));
				}
				else if (quantity.Direction == 너.너냝.낒냶넅)
				{
					r = new System.Drawing.Rectangle(center - width, y, width, 낒날넎.Tick_HeightPixel);
				}
				else
				{
					r = new System.Drawing.Rectangle(center, y, width, 낒날넎.Tick_HeightPixel);
				}
				break;
			}
			case 너.너냜.낒냶나:
				// 낒냶넅 bars grow from the left edge and the other direction grows from the right
				// edge.
				if (quantity.Direction == 너.너냝.낒냶넅)
				{
					r = new System.Drawing.Rectangle(r.Left, y, width, 낒날넎.Tick_HeightPixel);
				}
				else
				{
					r = new System.Drawing.Rectangle(r.Right - width, y, width, 낒날넎.Tick_HeightPixel);
				}
				break;
			}
			if (solidBrush != null)
			{
				gr.FillRectangle(solidBrush, r);
			}
		}
	}

	public override IList<TradingPlatform.BusinessLayer.SettingItem> Settings
	{
		get
		{
			IList<TradingPlatform.BusinessLayer.SettingItem> settings = base.Settings;
			TradingPlatform.BusinessLayer.SettingItemSeparatorGroup separatorGroup = new TradingPlatform.BusinessLayer.SettingItemSeparatorGroup(string.Empty, 200);
			// Ties the visibility of the dependent settings to the boolean histogram setting under
			// the same name. relation2 also requires the alignment setting to be 낒냶나.
			TradingPlatform.BusinessLayer.SettingItemRelationVisibility relation = new TradingPlatform.BusinessLayer.SettingItemRelationVisibility(g.qf.남냨(), true);
			TradingPlatform.BusinessLayer.SettingItemMultipleRelation relation2 = new TradingPlatform.BusinessLayer.SettingItemMultipleRelation(new TradingPlatform.BusinessLayer.SettingItemRelationVisibility(g.qf.남냨(), true), new TradingPlatform.BusinessLayer.SettingItemRelationVisibility(g.qf.남냺(), 너.너냜.낒냶나));
			// Pair colors for text and bars appear only when positive/negative colors are allowed.
			// Otherwise a single default bar color is offered, and nothing is offered when color
			// changes are not allowed.
			if (AllowCustomizeChangeColors)
			{
				if (AllowPositiveNegativeColors)
				{
					settings.Add(new TradingPlatform.BusinessLayer.SettingItemPairColor(g.qf.남낳(), new TradingPlatform.BusinessLayer.PairColor(PositiveColor, NegativeColor, TradingPlatform.BusinessLayer.loc._(g.qf.납냺(), null, g.qf.남넆()), TradingPlatform.BusinessLayer.loc._(g.qf.납낳(), null, g.qf.남넆())), 0)
					{
						Text = TradingPlatform.BusinessLayer.loc._(g.qf.남냈(), null, g.qf.남넆()),
						SortIndex = 200,
						SeparatorGroup = separatorGroup
					});
					settings.Add(new TradingPlatform.BusinessLayer.SettingItemPairColor(g.qf.남낛(), new TradingPlatform.BusinessLayer.PairColor(PositiveHistogramColor, NegativeHistogramColor, TradingPlatform.BusinessLayer.loc._(g.qf.납냺(), null, g.qf.남넆()), TradingPlatform.BusinessLayer.loc._(g.qf.납낳(), null, g.qf.남넆())), 0)
					{
						Text = TradingPlatform.BusinessLayer.loc._(g.qf.남냫(), null, g.qf.남넆()),
						SortIndex = 100,
						SeparatorGroup = separatorGroup,
						Relation = relation
					});
				}
				else
				{
					settings.Add(new TradingPlatform.BusinessLayer.SettingItemColor(g.qf.남넀(), DefaultHistogramColor, 0)
					{
						Text = TradingPlatform.BusinessLayer.loc._(g.qf.남냫(), null, g.qf.남넆()),
						SortIndex = 100,
						SeparatorGroup = separatorGroup,
						Relation = relation
					});
				}
			}
			settings.Add(new TradingPlatform.BusinessLayer.SettingItemBoolean(g.qf.남냨(), showHistogram, 0)
			{
				Text = g.qf.남냹(),
				SeparatorGroup = separatorGroup
			});
			settings.Add(new TradingPlatform.BusinessLayer.SettingItemSelectorLocalized(g.qf.남넉(), histogramColorMode, new List<TradingPlatform.BusinessLayer.SelectItem>
			{
				new TradingPlatform.BusinessLayer.SelectItem(g.qf.난낕(), 너.너냐.낒냶냙),
				new TradingPlatform.BusinessLayer.SelectItem(g.qf.낟넆(), 너.너냐.낒냶냢)
			}, 0)
			{
				Text = g.qf.남낥(),
				SeparatorGroup = separatorGroup,
				Relation = relation
			});
			settings.Add(new TradingPlatform.BusinessLayer.SettingItemSelectorLocalized(g.qf.남냺(), histogramAlignment, new List<TradingPlatform.BusinessLayer.SelectItem>
			{
				new TradingPlatform.BusinessLayer.SelectItem(g.qf.남낼(), 너.너냜.낒냶나),
				new TradingPlatform.BusinessLayer.SelectItem(g.qf.넍(), 너.너냜.낒냶넍)
			}, 0)
			{
				Text = g.qf.남냥(),
				SeparatorGroup = separatorGroup,
				Relation = relation
			});
			// The side-direction selector exists only in single-side mode.
			if (isSingleSide)
			{
				settings.Add(new TradingPlatform.BusinessLayer.SettingItemSelectorLocalized(g.qf.남냽(), sideDirection, new List<TradingPlatform.BusinessLayer.SelectItem>
				{
					new TradingPlatform.BusinessLayer.SelectItem(g.qf.남낝(), 너.너냝.낒냶넅),
					new TradingPlatform.BusinessLayer.SelectItem(g.qf.남낹(), 너.너냝.낒냶냑)
				}, 0)
				{
					Text = g.qf.남내(),
					SeparatorGroup = separatorGroup,
					Relation = relation2
				});
			}
			// When the renderer is hidden, every item is hidden, including the ones the base class
			// added.
			if (base.Hidden)
			{
				foreach (TradingPlatform.BusinessLayer.SettingItem item in settings)
				{
					item.VisibilityMode = TradingPlatform.BusinessLayer.VisibilityMode.Hidden;
				}
			}
			return settings;
		}
		set
		{
			// Each item is looked up by the same name the getter uses. A missing item or one of
			// the wrong type leaves its field unchanged, and the color setters rebuild their
			// brushes.
			base.Settings = value;
			if (value.GetItemByName(g.qf.남낳()) is TradingPlatform.BusinessLayer.SettingItemPairColor settingItemPairColor && settingItemPairColor.Value is TradingPlatform.BusinessLayer.PairColor pairColor)
			{
				PositiveColor = pairColor.Color1;
				NegativeColor = pairColor.Color2;
			}
			if (value.GetItemByName(g.qf.남낛()) is TradingPlatform.BusinessLayer.SettingItemPairColor settingItemPairColor2 && settingItemPairColor2.Value is TradingPlatform.BusinessLayer.PairColor pairColor2)
			{
				PositiveHistogramColor = pairColor2.Color1;
				NegativeHistogramColor = pairColor2.Color2;
			}
			if (value.GetItemByName(g.qf.남넀()) is TradingPlatform.BusinessLayer.SettingItemColor settingItemColor && settingItemColor.Value is System.Drawing.Color color)
			{
				DefaultHistogramColor = color;
			}
			if (value.GetItemByName(g.qf.남냨()) is TradingPlatform.BusinessLayer.SettingItemBoolean settingItemBoolean && settingItemBoolean.Value is bool enabled)
			{
				showHistogram = enabled;
			}
			if (value.GetItemByName(g.qf.남넉()) is TradingPlatform.BusinessLayer.SettingItemSelectorLocalized settingItemSelectorLocalized && settingItemSelectorLocalized.Value is TradingPlatform.BusinessLayer.SelectItem)
			{
				histogramColorMode = settingItemSelectorLocalized.GetValue<너.너냐>();
			}
			if (value.GetItemByName(g.qf.남냺()) is TradingPlatform.BusinessLayer.SettingItemSelectorLocalized settingItemSelectorLocalized2 && settingItemSelectorLocalized2.Value is TradingPlatform.BusinessLayer.SelectItem)
			{
				histogramAlignment = settingItemSelectorLocalized2.GetValue<너.너냜>();
			}
			if (value.GetItemByName(g.qf.남냽()) is TradingPlatform.BusinessLayer.SettingItemSelectorLocalized settingItemSelectorLocalized3 && settingItemSelectorLocalized3.Value is TradingPlatform.BusinessLayer.SelectItem)
			{
				sideDirection = settingItemSelectorLocalized3.GetValue<너.너냝>();
			}
		}
	}

	private void OnMenuItemClick(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem menuItem)
	{
		// The clicked item is ignored. Subscribers only learn that the command was chosen.
		this.ContextMenuItemClicked?.Invoke();
	}
}
