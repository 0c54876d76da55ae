/*
 * Draws one box showing how many buy or sell orders a position has. The constructor stores the
 * data object and side, then calls OnThemeChanged so the brushes and font exist before the first
 * Draw. Draw fills DrawingRect with the background brush and writes the count centred over it. The
 * text and back colours are exposed as one paired-colour setting whose key starts with the side
 * name, and the Settings setter reads that same key back.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer;

namespace 난 {
	internal class PositionOrdersCountItem : IThemeChanged, ICustomizable {
		private bool visible;
		private Rectangle drawingRect;
		private Side ordersSide;
		private Font font;
		private Color backColor;
		private SolidBrush backBrush;
		private Color textColor;
		private SolidBrush textBrush;
		private readonly StringFormat stringFormat;
		private readonly PositionInfoDataObject dataObject;

		public bool Visible {
			get => visible;
			set => visible = value;
		}

		public Rectangle DrawingRect {
			get => drawingRect;
			set => drawingRect = value;
		}

		public Side OrdersSide {
			get => ordersSide;
			private set => ordersSide = value;
		}

		public Font Font {
			get => font;
			set => font = value;
		}

		public Color BackColor {
			get => backColor;
			// The brush is rebuilt only when the colour really changes, so repeated theme calls
			// with the same colour keep the current brush.
			set {
				if (backColor != value) {
					backColor = value;
					backBrush = new SolidBrush(value);
				}
			}
		}

		public Color TextColor {
			get => textColor;
			set {
				if (textColor != value) {
					textColor = value;
					textBrush = new SolidBrush(value);
				}
			}
		}

		public PositionOrdersCountItem(PositionInfoDataObject positionData, Side side) {
			dataObject = positionData;
			OrdersSide = side;
			stringFormat = new StringFormat();
			stringFormat.Alignment = StringAlignment.Center;
			stringFormat.LineAlignment = StringAlignment.Center;
			stringFormat.Trimming = StringTrimming.EllipsisCharacter;
			stringFormat.FormatFlags = StringFormatFlags.NoWrap;
			// Without this call backBrush, textBrush and font stay null and Draw would fail on its
			// first fill.
			OnThemeChanged();
		}

		/// <summary>
		/// The caller must set DrawingRect first; with the default empty rectangle nothing shows.
		/// </summary>
		public void Draw(Graphics graphics) {
			graphics.FillRectangle(backBrush, DrawingRect);
			graphics.DrawString(GetText(), font, textBrush, (RectangleF)DrawingRect, stringFormat);
		}

		public void OnThemeChanged() {
			// FromArgb(50, color) keeps the theme hue at alpha 50 of 255 (about 20% opacity). A
			// side that is neither Buy nor Sell keeps its current BackColor.
			if (OrdersSide == Side.Buy) {
				BackColor = Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.BuyColor);
			} else if (OrdersSide == Side.Sell) {
				BackColor = Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.SellColor);
			}

			TextColor = Color.White;
			Font = Resources.Fonts.UbuntuBold12;
		}

		public IList<SettingItem> Settings {
			get => GetSettings(null);
			// The key is built the same way as in GetSettings, so saved settings come back to the
			// same item. Color1 goes to text and Color2 to background, matching the PairColor
			// order there. A missing key or a non-pair item leaves both colours unchanged.
			set {
				SettingsHolder holder = new SettingsHolder(value);
				if (holder.TryGetValue(OrdersSide + g.qf.냯낰(), out var item)) {
					SettingItemPairColor colorItem = item as SettingItemPairColor;
					if (colorItem != null) {
						TextColor = ((PairColor)colorItem.Value).Color1;
						BackColor = ((PairColor)colorItem.Value).Color2;
					}
				}
			}
		}

		public IList<SettingItem> GetSettings(SettingItemRelation relation) {
			List<SettingItem> settings = new List<SettingItem>();
			SettingItemPairColor colorItem = new SettingItemPairColor(OrdersSide.ToString() + g.qf.냯낰(), new PairColor(TextColor, BackColor, g.qf.냔(), g.qf.냦()), 0);
			string text = g.qf.냯낣();
			colorItem.Text = loc._(text + OrdersSide.ToString() + g.qf.냯냯(), null, g.qf.냯냬());
			colorItem.Relation = relation;
			settings.Add(colorItem);
			return settings;
		}

		/// <summary>
		/// A null data object gives an empty string, and a null count shows as "0". Every side
		/// other than Buy shows the sell count.
		/// </summary>
		private string GetText() {
			if (dataObject == null) {
				return string.Empty;
			}

			if (OrdersSide == Side.Buy) {
				return dataObject.BuyOrdersCount.GetValueOrDefault().ToString();
			}

			var sellOrdersCount = dataObject.SellOrdersCount;
			return sellOrdersCount.GetValueOrDefault().ToString();
		}
	}
}
