/*
 * Paints a price column of a scalper ladder. The column picks the ask or bid item list by its own
 * type, and for each row of that type it fills the background, draws a separator line when the
 * grid is horizontal, and writes the symbol-formatted price centred in the row. OnThemeChanged
 * builds the string format that Draw uses, so it must run before the first Draw.
 */
namespace ScalperColumns;

using g;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

class ScalperPriceColumn : 냤.냤냿 {
	StringFormat priceStringFormat;
	Color        priceFontColor;
	Brush        priceFontBrush;

	Color PriceFontColor {
		get => priceFontColor;
		set {
			priceFontColor = value;
			priceFontBrush = new SolidBrush(priceFontColor);
		}
	}

	public ScalperPriceColumn(TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperGeneralSettings a, Platform.Renderers.LadderView.Model.MDDataModel b, TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ScalperDataItemType c) : base(a, b, c) { }

	public override void Draw(Graphics gr) {
		if (!Visible) return;

		base.Draw(gr);

		// Row height and symbol both come from 낒날넎, so when it is null the column stops after the
		// base drawing.
		if (낒날넎 == null)
			return;

		var a = 낒냁낲 == ScalperDataItemType.Ask ? 낒냁낕.AskItems : 낒냁낕.BidItems;

		for (var i = 0; i < a.Count; i++) {
			var b = a[i];

			if (b.Type == 낒냁낲) {
				// Rows are stacked by index: with Rectangle.Y of 20 and a tick height of 18, row 3
				// starts at y 74. A row of the other type is skipped but still keeps its slot.
				var y = Rectangle.Y + i * 낒날넎.Tick_HeightPixel;
				var d = new Rectangle(Rectangle.X, y, Rectangle.Width, 낒날넎.Tick_HeightPixel);

				var sb = new SolidBrush(b.BackColor);
				gr.FillRectangle(sb, d);

				if (낒넑낤.GridType == GridType.Horizontal)
					gr.DrawLine(b.separatorPen, d.X, d.Bottom - 1, d.Right, d.Bottom - 1);

				var sb2 = new SolidBrush(b.FontColor);

				var value = 낒날넎.Symbol.FormatPrice(b.Price);
				gr.DrawString(value, 낒넑낤.MainTextFont, sb2, d, priceStringFormat);
			}
		}
	}

	public override void OnThemeChanged() {
		base.OnThemeChanged();

		// A new centred format is built on every theme change, and NoClip lets text extend past
		// the row rectangle.
		var a = new StringFormat();
		a.Alignment     = StringAlignment.Center;
		a.LineAlignment = StringAlignment.Center;
		a.Trimming      = StringTrimming.EllipsisCharacter;
		a.FormatFlags   |= StringFormatFlags.NoClip;
		priceStringFormat           = a;

		PriceFontColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
	}

	public override void Localize() {
		base.Localize();

		DefaultHeaderText = 낒냁낲 == ScalperDataItemType.Ask ? TradingPlatform.BusinessLayer.loc._(qf.날냩(), null, qf.날낔()) : TradingPlatform.BusinessLayer.loc._(qf.날냠(), null, qf.날낔());
	}
}
