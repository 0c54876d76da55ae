/*
 * Extends the regular order-entry form with a margin-information section and a level1 quote block.
 * Initialize, after the base form, creates a separator, a settings container for margin
 * parameters, the quote block, two margin containers and a show-margin checkbox. BindContext shows
 * the outer container and separator by marginInfoAllowed and the parameter and inner containers by
 * marginInfoVisible, and ties the checkbox to showMarginInfo. The quote block takes its symbol and
 * set-price command from the context. OnTimerTick forwards each tick to the quote block after the
 * base tick.
 */
using OrderEntryPanel.ViewControllers.Brackets.Single;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.BusinessLayer.DataBinding;
using OrderEntryPanel.ViewControllers;

namespace OrderEntryPanel.Views
{
    public class SingleOrderEntryView : RegularOrderEntryView
    {
        private SeparatorViewController marginInfoSeparator;
        private SettingItemContainerViewController marginInfoParametersContainer;
        private Level1ViewController level1ViewController;

        private ViewController marginInfoContainerFull;
        private CheckBoxViewController marInfoCheckBox;
        private ViewController marginInfoContainerWithProperties;

        public override void Initialize(INativeWindow window)
        {
            base.Initialize(window); 
            marginInfoSeparator = new SeparatorViewController(window.Browser, "margin_separator");
            marginInfoSeparator.Initialize();
            marginInfoSeparator.Populate();

            marginInfoParametersContainer = new SettingItemContainerViewController(window.Browser, "margin_info_parameters");
            marginInfoParametersContainer.Initialize();

            level1ViewController = new Level1ViewController(window.Browser, "level1");
            level1ViewController.Initialize();
            level1ViewController.Populate();

            // Both margin containers are built as separators but held only as ViewController, so
            // only the base members are used on them.
            marginInfoContainerFull = new SeparatorViewController(window.Browser, "margin_info_container_full");
            marginInfoContainerFull.Initialize();
            marginInfoContainerFull.Populate();

            marginInfoContainerWithProperties = new SeparatorViewController(window.Browser, "margin_info_container_with_properties");
            marginInfoContainerWithProperties.Initialize();
            marginInfoContainerWithProperties.Populate(); 

            marInfoCheckBox = new CheckBoxViewController(window.Browser, "show_margin_info_checkbox");
            marInfoCheckBox.Initialize();
            marInfoCheckBox.Populate();
        }

        protected override void BindContext()
        {
            base.BindContext();

            Bind(marginInfoParametersContainer, "visible", "marginInfoVisible").ApplyValue();
            Bind(marginInfoParametersContainer, "settings", "marginInfoParameters").ApplyValue();

            Bind(marginInfoContainerFull, "visible", "marginInfoAllowed").ApplyValue();
            Bind(marginInfoSeparator, "visible", "marginInfoAllowed").ApplyValue();

            // The checkbox is bound to showMarginInfo, whereas the parameter and inner containers
            // follow marginInfoVisible, a distinct property.
            Bind(marInfoCheckBox, "checked", "showMarginInfo").ApplyValue();
            Bind(marginInfoContainerWithProperties, "visible", "marginInfoVisible").ApplyValue(); 


            // The symbol binding applies its current value at once, and the quote block then
            // follows the symbol whenever that binding updates it.
            Bind(level1ViewController, "symbol").ApplyValue();
            Bind(level1ViewController, "setPriceCommand").ApplyValue();
        }

        public override void OnTimerTick()
        {
            base.OnTimerTick(); 
            // The quote block is refreshed only here, after the base tick has updated Error.
            level1ViewController.OnTimerTick();
        }

        public override void Dispose()
        {
            // Unlike RegularOrderEntryView, base.Dispose runs first here and this view's
            // controllers are released after it.
            base.Dispose();

            marginInfoSeparator.Dispose();
            marginInfoContainerFull.Dispose();
            marginInfoContainerWithProperties.Dispose();
            marInfoCheckBox.Dispose();
            marginInfoParametersContainer.Dispose();
            level1ViewController.Dispose();
        }
    }
}
