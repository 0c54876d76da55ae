/*
 * Draws the quote time of each market-depth row on one side, ask or bid. After the base draw, it
 * walks the ask or bid list. For each item whose Type matches, it fills the row background and
 * draws a separator for a horizontal grid. It then writes the time, converted from UTC to the
 * selected time zone and shown to the millisecond. timeFormat is created only in OnThemeChanged,
 * so Draw depends on that call.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using g;

namespace 냤 {
	internal class ScalperTimeColumn : ScalperMarketDepthColumn {
		private StringFormat timeFormat;

		public ScalperTimeColumn(ScalperGeneralSettings generalSettings, Platform.Renderers.LadderView.Model.MDDataModel model, ScalperDataItemType type)
			: base(generalSettings, model, type) {
		}

		public override void Draw(Graphics gr) {
			if (Visible) {
				base.Draw(gr);
				if (낒날넎 != null) {
					var mdDataItems = itemType == ScalperDataItemType.Ask ? dataModel.AskItems : dataModel.BidItems;

					// Rows are placed by index, matching the other depth columns. For example,
					// with Tick_HeightPixel 18 and i = 1, y is Rectangle.Y + 18.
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
							// QuoteDateTime is treated as UTC. It is converted to the user's
							// chosen zone before formatting, so the column follows the time-zone
							// setting.
							var infoTime = Core.Instance.TimeUtils.GetFormatedLongTimeWithMilliseconds(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(mDDataItem.QuoteDateTime));
							gr.DrawString(infoTime, 낒넑낤.MainTextFont, itemTextBrush, dataItemRectangle, timeFormat);
							itemTextBrush.Dispose();
						}
					}
				}
			}
		}

		public override void OnThemeChanged() {
			base.OnThemeChanged();
			// Near alignment with NoWrap and an ellipsis cuts long time strings at the right edge
			// instead of wrapping them.
			timeFormat = new StringFormat() {
				Alignment = StringAlignment.Near,
				LineAlignment = StringAlignment.Center,
				Trimming = StringTrimming.EllipsisCharacter,
				FormatFlags = StringFormatFlags.NoWrap,
			};
		}

		public override void Localize() {
			base.Localize();
			bool isAcceptType = itemType == ScalperDataItemType.Ask;
			// Ask and bid get their own header and tooltip keys.
			DefaultHeaderText = isAcceptType ? loc._(qf.날냾(), null, qf.날넇()) : loc._(qf.날냒(), null, qf.날넇());
			ToolTip = isAcceptType ? loc._(qf.날넃(), null, qf.날넇()) : loc._(qf.날낖(), null, qf.날넇());
		}
	}
}
