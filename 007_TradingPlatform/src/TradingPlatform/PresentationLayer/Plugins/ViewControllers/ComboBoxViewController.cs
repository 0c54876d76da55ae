/*
 * Turns the drop-down into an editable combo: the text box is ValueId and the toggle button is the
 * "combo" element. Committed text (the "change" event) selects the item with exactly that Title.
 * When no Title matches, the box is rewritten with the current selection's title. Focusing the box
 * selects all of its text.
 */
using System.Linq;
using TradingPlatform.BusinessLayer.DataBinding;
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;
public class ComboBoxViewController : DropDownViewController
{
	protected readonly string comboId;
	protected override string ButtonId => comboId;
	public ComboBoxViewController(IHtmlBindable bindedObject, string elementId)
		: base(bindedObject, elementId)
	{
		comboId = ElementId + "combo";
	}
	protected override void SubscribeEvents()
	{
		base.SubscribeEvents();
		BindedObject.AddEventHandler(ValueId, "input", OnFinalTextChanged, true);
		BindedObject.AddEventHandler(ValueId, "change", OnTextChanged, true);
		BindedObject.AddEventHandler(ValueId, "focus", OnFocus, true);
	}
	protected override void UnsubscribeEvents()
	{
		base.UnsubscribeEvents();
		BindedObject.RemoveEventHandler(ValueId, "input", OnFinalTextChanged);
		BindedObject.RemoveEventHandler(ValueId, "change", OnTextChanged);
		BindedObject.RemoveEventHandler(ValueId, "focus", OnFocus);
	}
	protected override void UpdateEnability()
	{
		base.UpdateEnability();
		BindedObject.UpdateHtml(comboId, HtmlAction.SetDisabled, (!Enabled).ToString());
	}
	protected override void UpdateVisibility()
	{
		base.UpdateVisibility();
		BindedObject.UpdateHtml(ElementId, Visible ? HtmlAction.RemoveClass : HtmlAction.AddClass, "hide");
	}
	private void OnFinalTextChanged(string id, object obj)
	{
		if (obj is string text)
		{
			AutoComplete(text);
		}
	}
	private void OnTextChanged(string id, object obj)
	{
		if (obj is string text)
		{
			OnTextChanged(text);
		}
	}
	private void OnFocus(string id, object obj)
	{
		BindedObject.UpdateHtml(ValueId, HtmlAction.SetSelectAll, null);
	}
	protected virtual void OnTextChanged(string text)
	{
		// Matching is exact and case-sensitive on Title, and the first match wins. Typing "eur"
		// when the item is titled "EUR" finds nothing, so the box reverts to the selected title,
		// or to empty when nothing is selected.
		ComboItem comboItem = Items.FirstOrDefault((ComboItem x) => x.Title == text);
		if (comboItem != null)
		{
			SelectedItem = comboItem;
		}
		else
		{
			PopulateSelectedItem();
		}
	}
	protected void AutoComplete(string pattern)
	{
	}
	protected override void PopulateSelectedItem()
	{
		// The box text is written before the base populate runs.
		BindedObject.UpdateHtml(ValueId, HtmlAction.SetValueString, SelectedItem?.Title ?? string.Empty);
		base.PopulateSelectedItem();
	}
}
