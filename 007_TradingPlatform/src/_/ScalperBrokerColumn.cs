/*
 * Draws the broker name for each market-depth row on one side, ask or bid. After the base draw, it
 * picks the ask or bid list from the shared data model. For each item whose Type matches this
 * column, it fills the row background, adds a bottom grid line when the grid is horizontal, and
 * writes the broker name left-aligned. brokerFormat is created only in OnThemeChanged.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using g;

namespace 냤 {
	internal class ScalperBrokerColumn : ScalperMarketDepthColumn {
		private StringFormat brokerFormat;

		public ScalperBrokerColumn(ScalperGeneralSettings generalSettings, Platform.Renderers.LadderView.Model.MDDataModel model, ScalperDataItemType type)
			: base(generalSettings, model, type) {
		}

		public override void Draw(Graphics gr) {
			if (Visible) {
				base.Draw(gr);
				if (낒날넎 != null) {
					var mdDataItems = itemType == ScalperDataItemType.Ask ? dataModel.AskItems : dataModel.BidItems;
					// Rows are placed by list index i, not by the number of matching items, so a
					// skipped item leaves an empty slot. For example, with Tick_HeightPixel 18 and
					// i = 3, the row starts at Rectangle.Y + 54.
					for (int i = 0; i < mdDataItems.Count; i++) {
						MDDataItem mDDataItem = mdDataItems[i];
						if (mDDataItem.Type == itemType) {
							var y = Rectangle.Y + i * 낒날넎.Tick_HeightPixel;
							var dataItemRectangle = new Rectangle(Rectangle.X, y, Rectangle.Width, 낒날넎.Tick_HeightPixel);
							var dataItemBGBrush = new SolidBrush(mDDataItem.BackColor);

							gr.FillRectangle(dataItemBGBrush, dataItemRectangle);
							// Each row gets its own brush, which is disposed straight after the
							// fill so handles do not build up across many rows.
							dataItemBGBrush.Dispose();

							if (낒넑낤.GridType == GridType.Horizontal) {
								// The line sits at Bottom - 1 so it stays inside the row rectangle
								// instead of on the next row's first pixel.
								gr.DrawLine(mDDataItem.separatorPen, dataItemRectangle.X, dataItemRectangle.Bottom - 1, dataItemRectangle.Right, dataItemRectangle.Bottom - 1);
							}

							var itemTextBrush = new SolidBrush(mDDataItem.FontColor);

							// Rows with no broker keep only their background and separator.
							if (!string.IsNullOrEmpty(mDDataItem.Broker)) {
								gr.DrawString(mDDataItem.Broker, 낒넑낤.MainTextFont, itemTextBrush, dataItemRectangle, brokerFormat);
							}
							itemTextBrush.Dispose();

						}
					}
				}
			}
		}

		public override void OnThemeChanged() {
			base.OnThemeChanged();
			brokerFormat = new StringFormat() {
				Alignment = StringAlignment.Near,
				LineAlignment = StringAlignment.Center,
				Trimming = StringTrimming.EllipsisCharacter,
				FormatFlags = StringFormatFlags.NoWrap,
			};
		}

		public override void Localize() {
			// The header and tooltip are set after base.Localize, so these assignments come last.
			base.Localize();
			bool isAcceptType = itemType == ScalperDataItemType.Ask;
			DefaultHeaderText = isAcceptType ? loc._(qf.날넊(), null, qf.날냃()) : loc._(qf.날넊(), null, qf.날냃());
			ToolTip = isAcceptType ? loc._(qf.날넊(), null, qf.날냃()) : loc._(qf.날넊(), null, qf.날냃());
		}
	}
}
