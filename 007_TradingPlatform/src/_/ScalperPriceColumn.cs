/*
 * Draws the price of each market-depth row on one side, ask or bid. After the base draw, it picks
 * the ask or bid list from the data model. For each item of this column's type, it fills the row
 * background, draws the separator for a horizontal grid, and writes the price centred. The price
 * is formatted by the symbol of 낒날넎. priceFormat is created only in OnThemeChanged.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using g;

namespace 냤 {
	internal class ScalperPriceColumn : ScalperMarketDepthColumn {
		private StringFormat priceFormat;

		public ScalperPriceColumn(ScalperGeneralSettings generalSettings, Platform.Renderers.LadderView.Model.MDDataModel model, ScalperDataItemType type)
			: base(generalSettings, model, type) {
		}

		public override void Draw(Graphics gr) {
			if (Visible) {
				base.Draw(gr);
				if (낒날넎 != null) {
					var mdDataItems = itemType == ScalperDataItemType.Ask ? dataModel.AskItems : dataModel.BidItems;

					// The row offset uses the list index, so rows line up with the other depth
					// columns. For example, with Tick_HeightPixel 20 and i = 2, y is Rectangle.Y +
					// 40.
					for (int i = 0; i < mdDataItems.Count; i++) {
						MDDataItem mDDataItem = mdDataItems[i];
						if (mDDataItem.Type == itemType) {
							var y = Rectangle.Y + i * 낒날넎.Tick_HeightPixel;
							var dataItemRectangle = new Rectangle(Rectangle.X, y, Rectangle.Width, 낒날넎.Tick_HeightPixel);
							var dataItemBGBrush = new SolidBrush(mDDataItem.BackColor);

							gr.FillRectangle(dataItemBGBrush, dataItemRectangle);
							dataItemBGBrush.Dispose();

							if (낒넑낤.GridType == GridType.Horizontal) {
								gr.DrawLine(mDDataItem.separatorPen, dataItemRectangle.X, dataItemRectangle.Bottom - 1, dataItemRectangle.Right, dataItemRectangle.Bottom - 1);
							}

							var itemTextBrush = new SolidBrush(mDDataItem.FontColor);
							// FormatPrice applies the symbol's own price formatting to the item's
							// value.
							var infoPrice = 낒날넎.Symbol.FormatPrice(mDDataItem.낒냤냧);

							gr.DrawString(infoPrice, 낒넑낤.MainTextFont, itemTextBrush, dataItemRectangle, priceFormat);
							// Both per-row brushes are disposed within the same pass.
							itemTextBrush.Dispose();
						}
					}
				}
			}
		}

		public override void OnThemeChanged() {
			base.OnThemeChanged();
			priceFormat = new StringFormat() {
				Alignment = StringAlignment.Center,
				LineAlignment = StringAlignment.Center,
				Trimming = StringTrimming.EllipsisCharacter,
				FormatFlags = StringFormatFlags.NoWrap,
			};
		}

		public override void Localize() {
			base.Localize();
			bool isAcceptType = itemType == ScalperDataItemType.Ask;
			// Ask and bid get different header and tooltip keys.
			DefaultHeaderText = isAcceptType ? loc._(qf.날넆(), null, qf.날냰()) : loc._(qf.날냉(), null, qf.날냰());
			ToolTip = isAcceptType ? loc._(qf.날냺(), null, qf.날냰()) : loc._(qf.날냨(), null, qf.날냰());
		}
	}
}
