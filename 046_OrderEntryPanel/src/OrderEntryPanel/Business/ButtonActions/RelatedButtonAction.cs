/*
 * Base for buttons whose show setting follows the show setting of a parent button, identified by
 * parentId.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

public class RelatedButtonAction : ButtonAction
{
	private readonly string parentId;

	protected RelatedButtonAction(string id, string parentId, Action<object> action) : base(id, action)
	{
		this.parentId = parentId;
	}

	public override IList<SettingItem> Settings
	{
		get
		{
			var settings = base.Settings;

			// Links this button's id.show item to the parent's parentId.show item for both true
			// and false, and marks it VisibilityMode.Hide; for example, sell_ask follows
			// buy_ask.show.
			if (settings.GetItemByName(SettingsShowName) is { } showSetting)
			{
				showSetting.Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
				{
					{ this.parentId + ".show", new object[] { true, false } },
				}, this.RelationCallback);

				showSetting.VisibilityMode = VisibilityMode.Hide;
			}

			return settings;
		}

		set => base.Settings = value;
	}

	/// <summary>
	/// Copies the parent item's new value onto this item and reports success.
	/// </summary>
	private bool RelationCallback(SettingItemRelationParameters relationParameters)
	{
		relationParameters.DependentItem.Value = relationParameters.ChangedItem.Value;
		return true;
	}
}
