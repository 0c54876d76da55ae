/*
 * Shows a list of SelectItem values as radio buttons named after this controller's id, with ids
 * "<id>_0", "<id>_1" and so on. Assigning Items rebuilds all radios and keeps the current
 * selection if the new list contains it; otherwise it selects the first item. Checking a radio
 * sets SelectedItem and unchecks its partner, and this exclusion works between the first two
 * radios. Setting SelectedItem checks the matching radio and raises ValueChanged.
 */
using System.Collections.Generic;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public sealed class RadioButtonSwitcherViewController : ViewController {
	private string _label;
	private SelectItem _selectedItem;
	private List<SelectItem> _items;
	private readonly List<RadioButtonViewController> _radioButtons;

	private readonly string _comboRadioId;

	public string Label {
		get => _label;
		set {
			if (_label == value)
				return;
			_label = value;
			BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, _label);
		}
	}

	[Bindable("selectedItem")]
	public SelectItem SelectedItem {
		get => _selectedItem;
		set {
			if (!SetValue(ref _selectedItem, value))
				return;
			if (value != null) {
				// Radios are matched by comparing their tag's Value with the new Value through
				// IComparable, so the values must implement it. If nothing matches, the radios are
				// left unchanged.
				RadioButtonViewController radioButtonViewController = _radioButtons?.FirstOrDefault(x => x.Tag is SelectItem selectItem &&
				  ((IComparable)selectItem.Value).CompareTo(value.Value) == 0);
				if (radioButtonViewController != null)
					radioButtonViewController.Checked = true;
			}
			OnValueChanged(null);
		}
	}

	[Bindable("items")]
	public List<SelectItem> Items {
		// Returns a new list each time, which is empty when no items were set.
		get => [.. _items ?? Enumerable.Empty<SelectItem>()];
		set {
			// Old radios are unhooked and disposed first; a null value stops right after that.
			DisposeRadios();

			if (value == null)
				return;

			_items = value;

			// For example, items [A, B, C] with B selected give index 1. A selection that is not
			// in the list gives -1, which falls back to 0.
			int selectedItemIndex = 0;
			if (SelectedItem != null)
				selectedItemIndex = _items.IndexOf(SelectedItem);
			if (selectedItemIndex < 0)
				selectedItemIndex = 0;

			for (int i = 0; i < _items.Count; i++) {
				RadioButtonViewController radioButtonViewController = new(BindedObject, $"{ElementId}_{i}") {
					Name = ElementId,
					Tag = _items[i]
				};
				radioButtonViewController.Initialize();
				radioButtonViewController.Populate();
				radioButtonViewController.Checked = i == selectedItemIndex;
				// ValueChanged is hooked after Checked is set, so the initial check does not reach
				// RadioButtonValueChanged.
				radioButtonViewController.ValueChanged += RadioButtonValueChanged;
				_radioButtons.Add(radioButtonViewController);
			}

			if (_items.Count > 0 && _items[selectedItemIndex] != SelectedItem)
				SelectedItem = _items[selectedItemIndex];
		}
	}

	public string ComboRadioClass {
		set => BindedObject.UpdateHtml(_comboRadioId, HtmlAction.SetClass, value);
	}

	public string LeftRadioClass {
		// Needs at least one radio, and RightRadioClass needs at least two, or the list indexer
		// throws.
		set => _radioButtons[0].FakeLabelClass = value;
	}

	public string RightRadioClass {
		set => _radioButtons[1].FakeLabelClass = value;
	}

	protected override string MainElementId => ElementId;

	public RadioButtonSwitcherViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId) {
		_radioButtons = [];
		_comboRadioId = ElementId + "_comboRadio";
	}

	public void SetLabel(int index, string label) {
		_radioButtons[index].Label = label;
	}

	protected override void UpdateEnability() {
		_radioButtons?.ForEach(HandleEnability);
	}

	public override void Dispose() {
		DisposeRadios();
		base.Dispose();
	}

	private void RadioButtonValueChanged(ViewController viewController) {
		// Unchecking events are ignored, which also ends the chain when the partner is unchecked
		// below.
		if (viewController is not RadioButtonViewController radioButtonViewController ||
		    radioButtonViewController.Tag is not SelectItem selectItem ||
			!radioButtonViewController.Checked)
			return;

		SelectedItem = selectItem;

		int radioIndex = _radioButtons.IndexOf(radioButtonViewController);

		if (radioIndex < 0)
			return;

		// Index 0 unchecks radio 1, and any other index unchecks radio 0.
		_radioButtons[radioIndex == 0 ? 1 : 0].Checked = !radioButtonViewController.Checked;
	}

	private void DisposeRadios() {
		foreach (var radioButton in _radioButtons) {
			radioButton.ValueChanged -= RadioButtonValueChanged;
			radioButton.Dispose();
		}
		_radioButtons.Clear();
	}

	public void Localize() {
		if (_radioButtons != null) {
			foreach (var radio in _radioButtons)
				radio.Localize();
		}
	}

	private void HandleEnability(RadioButtonViewController radioButtonViewController) => radioButtonViewController.Enabled = Enabled;
}
