/*
 * Builds the editor for one bracket from five child controllers: an on/off checkbox, a trailing
 * checkbox, a numeric input and PnL and ticks labels. Their element ids are elementId plus a
 * suffix such as ":checkbox". BindContext ties each child to properties of the bound context and
 * mostly enables the children only while a bracket exists. Localize sets texts taken from the
 * behavior's name. Initialize must run before BindContext, Localize or Dispose, because it is what
 * creates the children.
 */
using System;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors;
using OrderEntryPanel.ViewControllers.ModifyScreens;

namespace OrderEntryPanel.ViewControllers.Brackets.Single.BracketViewController;

public class BracketView : BindableView, ILocalizable
{
	private readonly IHtmlBindable browser;
	private readonly IBracketBehavior behavior;
	private readonly string elementId;

	private CheckBoxViewController checkedController;
	private CheckBoxViewController trailingController;
	private TradingNumericViewController numericController;
	private LabelViewController pnlLabel;
	private LabelViewController ticksLabel;

	public BracketView(IHtmlBindable browser, IBracketBehavior behavior, string elementId)
	{
		this.browser = browser;
		this.behavior = behavior;
		this.elementId = elementId;
	}

	public void Initialize()
	{
		checkedController = new CheckBoxViewController(browser, elementId + ":checkbox");
		checkedController.Initialize();
		checkedController.Populate();

		trailingController = new CheckBoxViewController(browser, elementId + ":trStop");
		trailingController.Initialize();
		trailingController.Populate();

		numericController = new TradingNumericViewController(browser, elementId + ":numeric");
		numericController.Initialize();
		numericController.Populate();

		pnlLabel = new LabelViewController(browser, elementId + ":pnl");
		pnlLabel.Initialize();
		pnlLabel.Populate();

		ticksLabel = new LabelViewController(browser, elementId + ":ticks");
		ticksLabel.Initialize();
		ticksLabel.Populate();
	}

	protected override void BindContext()
	{
		base.BindContext();

		// Maps a bracket to true when it exists, so checked, enabled and label visibility states
		// follow whether a bracket is set.
		var defaultConverter = new ValueConverter<SlTpHolder>(h => h != null);
		// Passed to the two label visibility bindings; it rejects any entity that is a
		// ViewController.
		Predicate<IBindableEntity> defaultPredicate = e => e is not ViewController;
		
        // Two-argument binds use the same property name on the child and the context; a third
        // argument names the context property when the names differ.
        this.Bind(checkedController, "visible").ApplyValue();
		this.Bind(checkedController, "checked", "bracket")
            .WithConvertor(defaultConverter)
            .ApplyValue();
        this.Bind(checkedController, "command").ApplyValue();

        this.Bind(trailingController, "visible", "isTrailingAllowed").ApplyValue();
        this.Bind(trailingController, "checked", "isTrailing").ApplyValue();
		this.Bind(trailingController, "enabled", "bracket")
            .WithConvertor(defaultConverter)
            .ApplyValue();

		this.Bind(numericController, "visible").ApplyValue();
		this.Bind(numericController, "minimum").ApplyValue();
		this.Bind(numericController, "maximum").ApplyValue();
		this.Bind(numericController, "increment").ApplyValue();
		this.Bind(numericController, "decimalPlaces").ApplyValue();
		this.Bind(numericController, "value")
			.WithConvertor(new DoubleDecimalConverter())
			.ApplyValue();
		this.Bind(numericController, "enabled", "bracket")
            .WithConvertor(defaultConverter)
            .ApplyValue();

		this.Bind(pnlLabel, "visible", "bracket")
			.WithPredicate(defaultPredicate)
            .WithConvertor(defaultConverter)
            .ApplyValue();
		// A missing PnL item or a NaN value gives an empty string; otherwise the item's asset
		// formats the value with its currency.
		this.Bind(pnlLabel, "text", "netPnl")
			.WithConvertor(new ValueConverter<PnLItem>(pnl =>
			{
				var value = pnl?.Value ?? double.NaN;
				return !double.IsNaN(value) ? pnl?.Asset?.FormatPriceWithCurrency(value, true) : string.Empty;
			}))
			.ApplyValue();
		// Only a positive value is green, so zero and losses are red, e.g. 0.0 gives redColor; NaN
		// gives no color class at all.
		this.Bind(pnlLabel, "color", "netPnl")
			.WithConvertor(new ValueConverter<PnLItem>(pnl =>
			{
				var value = pnl?.Value ?? double.NaN;
				return !double.IsNaN(value)
					? value > 0
						? InfoViewController.COLOR_GREEN
						: InfoViewController.COLOR_RED
					: string.Empty;
			}))
			.ApplyValue();
		this.Bind(ticksLabel, "visible", "bracket")
			.WithPredicate(defaultPredicate)
            .WithConvertor(defaultConverter)
            .ApplyValue();
		this.Bind(ticksLabel, "text", "ticks")
			.ApplyValue();
	}
	
	public override void Dispose()
	{
		checkedController.Dispose();
		trailingController.Dispose();
		numericController.Dispose();
		pnlLabel.Dispose();
		ticksLabel.Dispose();
			
		base.Dispose();
	}

	public void Localize()
	{
		checkedController.Label = loc._(behavior.Name);
		// The tooltip embeds the behavior name in lower case.
		trailingController.Tooltip = loc._($"Activate trailing {behavior.Name.ToLower()}");
	}
}
