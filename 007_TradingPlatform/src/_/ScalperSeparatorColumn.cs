/*
 * A depth-ladder column that only separates other columns. IsSeparator is true, totals are turned
 * off, and every setting is forced hidden each time Settings is read.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using g;

namespace 냤 {
	internal class ScalperSeparatorColumn : DOMColumns.DOMColumnBase {
		public override bool IsSeparator => true;

		public override string ColumnId => qf.낟넋();

		public ScalperSeparatorColumn(ScalperGeneralSettings generalSettings, global::Platform.Renderers.LadderView.Model.MDDataModel model)
			: base(generalSettings, model, null) {
			// Turning off the total keeps the separator from showing a total cell.
			EnabledTotal = false;
		}

		/// <summary>
		/// The setter passes values to the base unchanged; only the getter hides items.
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
	}
}
