/*
 * Builds the HTML controls for one dependency row: an active checkbox, connection and account
 * drop-downs, a quantity-mode drop-down, a multiplier field and a delete button, each addressed by
 * the row's element id plus a suffix. The constructor creates, initializes and populates each
 * control in turn. BindContext then ties each control property to a named value on the binding
 * context and converts between platform objects and combo items.
 * LocalCopyTradingDependencyViewController makes itself this view's binding context, so the names
 * bound here resolve to its Bindable properties. Dispose releases each control before the base
 * view.
 */
using LocalCopyTradingPanel.BusinessLayer;
using LocalCopyTradingPanel.Convertors;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace LocalCopyTradingPanel.ViewControllers;

public class LocalCopyTradingDependencyView : BindableView
{
    //
    // Fields
    //
    private readonly CheckBoxViewController isActiveCheckbox;
    private readonly DropDownViewController connectionDropDown;
    private readonly DropDownViewController accountDropDown;
    private readonly DropDownViewController quantityModeDropDown;
    private readonly NumericViewController multiplierNumeric;
    private readonly ButtonViewController deleteButton;

    //
    // Constructors
    //
    public LocalCopyTradingDependencyView(IHtmlBindable browser, string elementId)
    {
        // Each control's id is the row id plus a colon suffix, so a row id of "dep1" gives
        // "dep1:isActive".
        isActiveCheckbox = new CheckBoxViewController(browser, elementId + ":isActive");
        isActiveCheckbox.Initialize();
        isActiveCheckbox.Populate();

        connectionDropDown = new DropDownViewController(browser, elementId + ":connection");
        connectionDropDown.Initialize();
        connectionDropDown.Populate();

        accountDropDown = new DropDownViewController(browser, elementId + ":account");
        accountDropDown.Initialize();
        accountDropDown.Populate();

        // The two mode items carry the enum value itself, with the description shown through
        // loc._. The "selectedItem" binding below maps the bound mode to one of these items
        // through EnumToComboItemConverter.
        quantityModeDropDown = new DropDownViewController(browser, elementId + ":quantityMode")
        {
            Items = [
                new ComboItem(loc._(LocalCopyTradingQuantityMode.Percentage.GetDescription()), 
                              LocalCopyTradingQuantityMode.Percentage),
                new ComboItem(loc._(LocalCopyTradingQuantityMode.Multiplier.GetDescription()), 
                              LocalCopyTradingQuantityMode.Multiplier)
            ]
        };
        quantityModeDropDown.Initialize();
        quantityModeDropDown.Populate();

        // Limits the multiplier to the range 0.01 to 100 in steps of 0.01, shown with two
        // decimals, and new decimal(0.01) turns the double literal into a decimal.
        multiplierNumeric = new NumericViewController(browser, elementId + ":multiplier")
        {
            Minimum = new decimal(0.01),
            Maximum = 100,
            Increment = new decimal(0.01),
            DecimalPlaces = 2
        };
        multiplierNumeric.Initialize();
        multiplierNumeric.Populate();

        deleteButton = new ButtonViewController(browser, elementId + ":delete");
        deleteButton.Initialize();
        deleteButton.Populate();
    }

    //
    // Methods
    //
    protected override void BindContext()
    {
        base.BindContext();
        Bind(isActiveCheckbox   , "checked"     , "isActive"     ). ApplyValue();
        // Connections and accounts reach the drop-downs as platform objects, and these converters
        // turn them into combo items for both the item list and the selection.
        Bind(connectionDropDown , "items"       , "connections"  ). WithConvertor(new ConnectionInfosToComboItemsConverter()).ApplyValue();
        Bind(connectionDropDown , "selectedItem", "connection"   ). WithConvertor(new ConnectionInfoToComboItemConverter()).ApplyValue();
        Bind(accountDropDown    , "items"       , "accounts"     ). WithConvertor(new AccountsToComboItemsConverter()).ApplyValue();
        Bind(accountDropDown    , "selectedItem", "account"      ). WithConvertor(new AccountToComboItemConverter()).ApplyValue();
        Bind(quantityModeDropDown, "selectedItem", "quantityMode"). WithConvertor(new EnumToComboItemConverter()).ApplyValue();
        // Hides the multiplier field unless the mode is Multiplier. With Percentage the lambda
        // gives true, so "hidden" is set, and this reads the same "quantityMode" value as the
        // drop-down above.
        Bind(multiplierNumeric  , "hidden"      , "quantityMode" ). WithConvertor(new ValueConverter<LocalCopyTradingQuantityMode>(m => m != LocalCopyTradingQuantityMode.Multiplier)).ApplyValue();
        // The bound multiplier is a double while the numeric control works in decimals, which is
        // why DoubleDecimalConverter sits between them.
        Bind(multiplierNumeric  , "value"       , "multiplier"   ). WithConvertor(new DoubleDecimalConverter()).ApplyValue();
        Bind(deleteButton       , "command"     , "deleteCommand"). ApplyValue();
        // Besides the command binding, the button is also handed this view's binding context
        // directly.
        deleteButton.BindingContext = BindingContext;
    }

    public override void Dispose()
    {
        // Releases every control created in the constructor before the base view is disposed.
        isActiveCheckbox.Dispose();
        connectionDropDown.Dispose();
        accountDropDown.Dispose();
        quantityModeDropDown.Dispose();
        multiplierNumeric.Dispose();
        deleteButton.Dispose();
        base.Dispose();
    }
}
