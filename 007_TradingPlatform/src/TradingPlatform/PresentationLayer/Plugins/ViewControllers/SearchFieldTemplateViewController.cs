/*
 * Wraps a SearchFieldViewController bound to the same element id, with no parent id passed to the
 * template base. Initialize and populate are forwarded to it after the base class, and its
 * ValueChanged is re-raised as this controller's own.
 */
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public class SearchFieldTemplateViewController : TemplateViewController {
	public readonly SearchFieldViewController viewController;

	public SearchFieldTemplateViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId, null) {
		viewController = new SearchFieldViewController(bindedObject, ElementId);
	}

	protected override void OnInitialize() {
		base.OnInitialize();
		viewController.Initialize();
	}

	protected override void OnPopulate() {
		base.OnPopulate();
		viewController.Populate();
	}

	protected override void SubscribeEvents() {
		base.SubscribeEvents();
		viewController.ValueChanged += HandleValueChange;
	}

	protected override void UnsubscribeEvents() {
		base.UnsubscribeEvents();
		viewController.ValueChanged -= HandleValueChange;
	}

	private void HandleValueChange(ViewController target) {
		OnValueChanged(null);
	}
}
