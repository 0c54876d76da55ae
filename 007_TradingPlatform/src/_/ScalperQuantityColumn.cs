/*
 * Draws the quantity of each market-depth row on one side, ask or bid. After the base draw, it
 * walks the ask or bid list. For each item whose Type matches, it fills the background, draws a
 * separator for a horizontal grid, and writes the formatted quantity right-aligned. The lots flag
 * is read again on every row. quantityFormat is created only in OnThemeChanged.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using g;

namespace 냤 {
	internal class ScalperQuantityColumn : ScalperMarketDepthColumn {
		private StringFormat quantityFormat;
		public bool IsEnabled;

		public ScalperQuantityColumn(ScalperGeneralSettings generalSettings, Platform.Renderers.LadderView.Model.MDDataModel model, ScalperDataItemType type)
			: base(generalSettings, model, type) {
		}

		public override void Draw(Graphics gr) {
			if (Visible) {
				base.Draw(gr);
				if (낒날넎 != null) {
					var mdDataItems = itemType == ScalperDataItemType.Ask ? dataModel.AskItems : dataModel.BidItems;

					// Rows are placed by list index. For example, with Tick_HeightPixel 16 and i =
					// 4, the row starts at Rectangle.Y + 64.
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
							// The application decides from the symbol type whether quantities show
							// as lots, and FormatQuantity then formats 낒냤넏 on that basis.
							var infoQuantity = 낒넑낤.FormattedValueProvider.FormatQuantity(mDDataItem.낒냤넏, dataModel.Symbol, Application.Instance.NeedDisplayQuantityInLots(dataModel.Symbol.SymbolType));

							gr.DrawString(infoQuantity, 낒넑낤.MainTextFont, itemTextBrush, dataItemRectangle, quantityFormat);
							itemTextBrush.Dispose();
						}
					}
				}
			}
		}

		public override void OnThemeChanged() {
			base.OnThemeChanged();
			// Far alignment puts quantities flush right, so the digits line up down the column.
			quantityFormat = new StringFormat() {
				Alignment = StringAlignment.Far,
				LineAlignment = StringAlignment.Center,
				Trimming = StringTrimming.EllipsisCharacter,
				FormatFlags = StringFormatFlags.NoWrap,
			};
		}

		public override void Localize() {
			base.Localize();
			bool isAcceptType = itemType == ScalperDataItemType.Ask;
			// Ask and bid use different keys for both the header and the tooltip.
			DefaultHeaderText = isAcceptType ? loc._(qf.날냳(), null, qf.날냦()) : loc._(qf.날냔(), null, qf.날냦());
			ToolTip = isAcceptType ? loc._(qf.날냍(), null, qf.날냦()) : loc._(qf.날넋(), null, qf.날냦());
		}
	}
}
