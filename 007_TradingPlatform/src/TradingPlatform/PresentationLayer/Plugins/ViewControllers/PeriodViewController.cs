/*
 * Edits a Period through two child controls, a numeric field for the multiplier and a drop-down
 * for the base period, with element ids derived from this controller's id. Setting Period pushes
 * both halves into the children and raises ValueChanged. A change in either child rebuilds Period
 * from its new half plus the other half of the current Period. Initialize, Populate, event
 * subscription and Dispose are forwarded to both children before the base class does its own part.
 */
using System;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public class PeriodViewController : ViewController {
	private string _label;
	private Period _period;

	private readonly NumericViewController numericViewController;
	private readonly DropDownViewController dropDownViewController;

	protected override string MainElementId => ElementId;

	[Bindable("label")]
	public string Label {
		get => _label;
		set {
			if (!SetValue(ref _label, value))
				return;
			BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, _label);
		}
	}

	[Bindable("period")]
	public Period Period {
		get => _period;
		set {
			// When SetValue reports no change, the children are not touched and ValueChanged is
			// not raised.
			if (!SetValue(ref _period, value))
				return;
			numericViewController.Value = value.PeriodMultiplier;
			dropDownViewController.SetValue(value.BasePeriod);
			OnValueChanged(null);
		}
	}

	public PeriodViewController(IHtmlBindable bindedObject, string elementId, params BasePeriod[] excludedPeriods) : base(bindedObject, elementId) {
		// An explicit null for the params array is replaced by an empty one, because Except would
		// otherwise throw. With nothing excluded, every BasePeriod value becomes an item.
		excludedPeriods ??= [];
		// For elementId "period" the children bind to "periodNumber" and "periodCombo".
		numericViewController = new NumericViewController(bindedObject, elementId + "Number")
		{
			Minimum = 1,
			Increment = 1,
			Maximum = int.MaxValue,
		};

		dropDownViewController = new DropDownViewController(bindedObject, elementId + "Combo")
		{
			Items = Enum.GetValues<BasePeriod>()
				.Except(excludedPeriods)
				.Select(x => new ComboItem(loc._(x.ToString()), x))
				.ToList()
		};
	}

	protected override void OnInitialize() {
		base.OnInitialize();
		numericViewController.Initialize();
		dropDownViewController.Initialize();
	}

	protected override void OnPopulate() {
		base.OnPopulate();
		numericViewController.Populate();
		dropDownViewController.Populate();
	}

	protected override void SubscribeEvents() {
		numericViewController.ValueChanged += NumericViewControllerOnValueChanged;
		dropDownViewController.ValueChanged += DropDownViewControllerOnValueChanged;
		base.SubscribeEvents();
	}

	protected override void UnsubscribeEvents() {
		numericViewController.ValueChanged -= NumericViewControllerOnValueChanged;
		dropDownViewController.ValueChanged -= DropDownViewControllerOnValueChanged;
		base.UnsubscribeEvents();
	}

	public override void Dispose() {
		numericViewController.Dispose();
		dropDownViewController.Dispose();
		base.Dispose();
	}

	private void NumericViewControllerOnValueChanged(ViewController _) {
		// The numeric value is cast to int, which drops any fraction, and is paired with the
		// current base period.
		Period = new Period(Period.BasePeriod, (int) numericViewController.Value);
	}

	private void DropDownViewControllerOnValueChanged(ViewController _) {
		// Selections with no item, or with a value that is not a BasePeriod, are ignored.
		if (dropDownViewController.SelectedItem?.Value is not BasePeriod basePeriod)
			return;
		Period = new Period(basePeriod, Period.PeriodMultiplier);
	}
}
