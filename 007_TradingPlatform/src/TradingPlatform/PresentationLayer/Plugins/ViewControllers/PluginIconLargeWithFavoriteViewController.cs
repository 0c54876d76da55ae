/*
 * Adds a favorite pin to the large plugin icon. Populating sets the tooltip to the localized title
 * and adds or removes the "pin_selected" class according to IsFavorite. A click on the
 * "<ElementId>_favorite" element runs UpateFavoriteStatus: the base flips the flag and reports it
 * through UpdateFavoritePlugins, and then this override refreshes the class.
 */
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public class PluginIconLargeWithFavoriteViewController : PluginIconLargeViewController {
	private const string ObjectFavorite = "favorite";
	private const string ObjectActionToggleFavorite = "favorite";

	public PluginIconLargeWithFavoriteViewController(IHtmlBindable bindedObject, IPluginInfoBase info, string templateName) : base(bindedObject, info, templateName) { }

	public PluginIconLargeWithFavoriteViewController(IHtmlBindable bindedObject, IPluginInfoBase info, string templateName, string parentId) : base(bindedObject, info, templateName, parentId) { }

	protected override void OnPopulate() {
		base.OnPopulate();
		BindedObject.UpdateHtml(ElementId, HtmlAction.SetTooltip, PluginInfo.LocalizedTitle);
		UpdateFavoriteInterface(PluginInfo);
	}

	public override void Localize() {
		base.Localize();
	}

	protected override void SubscribeEvents() {
		base.SubscribeEvents();
		BindedObject.AddEventHandler(ElementId + "_favorite", JavaScriptHandlerEvents.Click, HandleToggleFavorite, true, "favorite");
	}

	protected override void UnsubscribeEvents() {
		base.UnsubscribeEvents();
		BindedObject.RemoveEventHandler(ElementId + "_favorite", JavaScriptHandlerEvents.Click, HandleToggleFavorite);
	}

	/// <summary>
	/// The parameter is ignored; the state is read from PluginInfo.
	/// </summary>
	private void UpdateFavoriteInterface(IPluginInfoBase _) {
		if (PluginInfo.IsFavorite)
			BindedObject.UpdateHtml(ElementId ?? "", HtmlAction.AddClass, "pin_selected");
		else
			BindedObject.UpdateHtml(ElementId ?? "", HtmlAction.RemoveClass, "pin_selected");
	}

	protected override void UpateFavoriteStatus() {
		// The base toggle runs first, so the class is computed from the new IsFavorite value.
		base.UpateFavoriteStatus();
		UpdateFavoriteInterface(PluginInfo);
	}

	private void HandleToggleFavorite(string _1, object _2) {
		UpateFavoriteStatus();
	}
}
