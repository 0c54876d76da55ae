/*
 * Base for the scalper columns that show one side of market depth. It keeps the data model and the
 * ask or bid type for the subclasses' Draw methods. It also hides every setting and reports no
 * total.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 냤 {
	internal class ScalperMarketDepthColumn : DOMColumns.DOMColumnBase {
		protected readonly ScalperDataItemType itemType;
		protected readonly global::Platform.Renderers.LadderView.Model.MDDataModel dataModel;
		public override string ColumnId => string.Empty;

		public ScalperMarketDepthColumn(ScalperGeneralSettings generalSettings, global::Platform.Renderers.LadderView.Model.MDDataModel model, ScalperDataItemType type) : base(generalSettings, model, null) {
			dataModel = model;
			itemType = type;
			// Turns off the header-like-total mode for these columns.
			IsSupportedUseHeaderLikeTotal = false;
		}

		/// <summary>
		/// Every base setting is set to ForcedHide each time the getter runs. The setter passes
		/// values through unchanged.
		/// </summary>
		public override IList<SettingItem> Settings {
			get {
				IList<SettingItem> baseSettings = base.Settings;
				foreach (SettingItem item in baseSettings) {
					item.VisibilityMode = VisibilityMode.ForcedHide;
				}

				return baseSettings;
			}
			set => base.Settings = value;
		}

		/// <summary>
		/// An empty text and NaN mean the column has no total.
		/// </summary>
		public override string TotalText => string.Empty;
		public override double TotalValue => double.NaN;
	}
}
