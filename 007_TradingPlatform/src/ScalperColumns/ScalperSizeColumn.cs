/*
 * Paints a size column in the same row-by-row way as the price column, but writes each row's size
 * as a formatted quantity. Sizes are shown in lots when the application requires it for the symbol
 * type. Ask rows are right-aligned and bid rows left-aligned. TotalValue and TotalText give the
 * side's total for the column, preferring the symbol's own buy or sell quantity. OnThemeChanged
 * must run before Draw so that the string formats exist.
 */
namespace ScalperColumns;

using g;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

class ScalperSizeColumn : 냤.냤냿 {
	StringFormat leftStringFormat;
	StringFormat rightStringFormat;
	StringFormat centerStringFormat;

	Color PriceFontColor {
		get => priceFontColor;
		set {
			priceFontColor = value;
			priceFontBrush = new SolidBrush(priceFontColor);
		}
	}

	Color priceFontColor;
	Brush priceFontBrush;

	public ScalperSizeColumn(TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperGeneralSettings a, Platform.Renderers.LadderView.Model.MDDataModel b, TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperDataItemType c) : base(a, b, c) { }

	public bool IsActive;

	/// <summary>
	/// Example: for a Bid column whose symbol reports a NaN TotalBuyQuantity, the value falls back
	/// to BidsTotal. Any item type other than Bid or Ask gives NaN.
	/// </summary>
	public override double TotalValue {
		get =>
			낒냁낲 switch {
				ScalperDataItemType.Bid when !double.IsNaN(낒냁낕.Symbol .TotalBuyQuantity ) => 낒냁낕.Symbol .TotalBuyQuantity,
				ScalperDataItemType.Bid => 낒냁낕.BidsTotal,
				ScalperDataItemType.Ask when !double.IsNaN(낒냁낕.Symbol .TotalSellQuantity) => 낒냁낕.Symbol .TotalSellQuantity,
				ScalperDataItemType.Ask => 낒냁낕.AsksTotal,
				_                                                                => double.NaN
			};
	}

	/// <summary>
	/// Uses the same lots rule as the per-row sizes, so the total and the rows are shown in the
	/// same unit.
	/// </summary>
	public override string TotalText =>
		낒넑낤.FormattedValueProvider.FormatQuantity(
			TotalValue,
			낒냁낕.Symbol,
			Application.Instance.NeedDisplayQuantityInLots(낒냁낕.Symbol.SymbolType)
		);

	public override void Draw(Graphics gr) {
		if (!Visible) return;

		base.Draw(gr);

		// Without 낒날넎 there is no row height or symbol to format sizes with, so only the base
		// column is drawn.
		if (낒날넎 == null)
			return;

		var a = 낒냁낲 == ScalperDataItemType.Ask ? 낒냁낕.AskItems : 낒냁낕.BidItems;

		for (int i = 0; i < a.Count; i++) {
			var b = a[i];

			if (b.Type == 낒냁낲) {
				// Each row's y position is Rectangle.Y plus the row index times the tick height,
				// which matches the price column so the rows line up.
				var y = Rectangle.Y + i * 낒날넎.Tick_HeightPixel;
				var d = new Rectangle(Rectangle.X, y, Rectangle.Width, 낒날넎.Tick_HeightPixel);

				var sb = new SolidBrush(b.BackColor);
				gr.FillRectangle(sb, d);

				if (낒넑낤.GridType == GridType.Horizontal)
					gr.DrawLine(b.separatorPen, d.X, d.Bottom - 1, d.Right, d.Bottom - 1);

				var sb2 = new SolidBrush(b.FontColor);

				// Row sizes take the symbol from 낒날넎, while TotalText takes it from 낒냁낕.
				var value = 낒넑낤.FormattedValueProvider.FormatQuantity(
					b.Size,
					낒날넎.Symbol,
					Application.Instance.NeedDisplayQuantityInLots(낒날넎.Symbol.SymbolType)
				);

				// The side decides the alignment: asks use the far-aligned format and bids use the
				// near-aligned one.
				var a2 = 낒냁낲 == ScalperDataItemType.Ask ? rightStringFormat : leftStringFormat;
				gr.DrawString(value, 낒넑낤.MainTextFont, sb2, d, a2);
			}
		}
	}

	public override void OnThemeChanged() {
		base.OnThemeChanged();

		// The three formats differ only in horizontal alignment. Each is centred vertically,
		// trimmed with an ellipsis and allowed to draw past the rectangle.
		var a = new StringFormat();
		a.Alignment     = StringAlignment.Near;
		a.LineAlignment = StringAlignment.Center;
		a.Trimming      = StringTrimming.EllipsisCharacter;
		a.FormatFlags   |= StringFormatFlags.NoClip;
		leftStringFormat           =  a;

		var b = new StringFormat();
		b.Alignment     = StringAlignment.Far;
		b.LineAlignment = StringAlignment.Center;
		b.Trimming      = StringTrimming.EllipsisCharacter;
		b.FormatFlags   |= StringFormatFlags.NoClip;
		rightStringFormat           =  b;

		var c = new StringFormat();
		c.Alignment     = StringAlignment.Center;
		c.LineAlignment = StringAlignment.Center;
		c.Trimming      = StringTrimming.EllipsisCharacter;
		c.FormatFlags   |= StringFormatFlags.NoClip;
		centerStringFormat           =  c;

		// The property setter also builds a new brush from the active text colour of the selected
		// theme.
		PriceFontColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
	}

	public override void Localize() {
		base.Localize();

		// The header text depends on the column's side, and it is set again on every Localize
		// call.
		DefaultHeaderText = 낒냁낲 == ScalperDataItemType.Ask
			? TradingPlatform.BusinessLayer.loc._(qf.날낫(), null, qf.날냿())
			: TradingPlatform.BusinessLayer.loc._(qf.날냗(), null, qf.날냿());
	}
}
