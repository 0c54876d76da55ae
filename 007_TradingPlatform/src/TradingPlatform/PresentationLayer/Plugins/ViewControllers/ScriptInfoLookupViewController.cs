/*
 * Base for lookup fields that pick a ScriptInfo. When enabled, a click on the combo asks the
 * subclass to show a lookup plugin near the control, and the item returned through the callback
 * becomes SelectedScriptInfo. Each assignment writes the item's name into the value and text
 * elements, empty for null, and raises ValueChanged.
 */
using System;
using System.Drawing;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public abstract class ScriptInfoLookupViewController<TScriptInfo> : LookupViewController where TScriptInfo : ScriptInfo {

	private TScriptInfo _scriptInfo;

	public TScriptInfo SelectedScriptInfo {
		get => _scriptInfo;
		set {
			_scriptInfo = value;
			UpdateSelectedValue(_scriptInfo);
			OnValueChanged(null);
		}
	}

	public ScriptInfoLookupViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId) { }

	protected override void OnPopulate() {
		base.OnPopulate();
		// Rewrites the name so that a value assigned before populating appears in the filled
		// markup.
		UpdateSelectedValue(SelectedScriptInfo);
	}

	protected override void OnComboClicked(string elementId, object args) {
		if (!Enabled)
			return;

		Point pluginPosition = Bounds.Location;
		// The lookup opens 5 pixels up and to the left of the control; for example, bounds at
		// (100, 200) give (95, 195).
		pluginPosition.X -= 5;
		pluginPosition.Y -= 5;
		ShowLookupPlugin(pluginPosition, InputCallback);
	}

	protected abstract void ShowLookupPlugin(Point position, Action<TScriptInfo> callback);

	private void UpdateSelectedValue(TScriptInfo scriptInfo) {
		string value = scriptInfo?.Name ?? string.Empty;
		BindedObject.UpdateHtml(ValueId, HtmlAction.SetValueString, value);
		BindedObject.UpdateHtml(valueTextId, HtmlAction.SetInnerHtml, value);
	}

	private void InputCallback(TScriptInfo scriptInfo) {
		SelectedScriptInfo = scriptInfo;
	}
}
