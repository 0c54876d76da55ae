/*
 * Builds the display for one holiday row from four child controls and binds them to the row's data
 * context. Each control is attached to an html element whose id is the row's root id plus a
 * suffix. The constructor creates and populates the controls, BindContext links each control
 * property to a context key, and Dispose releases them. The keys used here match the Bindable
 * names on CustomHolidayViewController, which sets itself as this view's BindingContext.
 */
using CustomSessionsManagerScreen.ViewControllers.CustomSession;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

namespace CustomSessionsManagerScreen.ViewControllers.CustomHoliday
{
    public class CustomHolidayView : BindableView
    {
        private readonly CheckBoxViewController isActiveCheckBox;

        private readonly TextBoxViewController nameTextBox;

        private readonly DateTimeViewController dateSelector;

        private readonly ButtonViewController deleteButton;

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="browser">Binded object to communicate with html.</param>
        /// <param name="elementId">Root element id on the html side.</param>
        public CustomHolidayView(IHtmlBindable browser, string elementId)
        {

            // Each child follows the same sequence: it is constructed against the shared browser
            // with a suffixed id, then Initialize runs, then Populate. For a root id of h1, this
            // control attaches to the element "h1:isActive".
            isActiveCheckBox = new CheckBoxViewController(browser, elementId + ":isActive");
            isActiveCheckBox.Initialize();
            isActiveCheckBox.Populate();
            nameTextBox = new TextBoxViewController(browser, elementId + ":name", false);
            nameTextBox.Initialize();
            nameTextBox.Populate();

            dateSelector = new DateTimeViewController(browser, elementId + ":date");
            dateSelector.Initialize();
            dateSelector.Populate();
            // Restricts the picker to the date format, so a holiday is edited as a calendar day.
            dateSelector.Format = DatePickerFormat.Date;

            deleteButton = new ButtonViewController(browser, elementId + ":delete");
            deleteButton.Initialize();
            deleteButton.Populate();
        }

        /// <inheritdoc />
        protected override void BindContext()
        {
            base.BindContext();
            
            // Each binding pairs a control property with a context key: "checked" follows
            // "isActive", "text" follows "name", "value" follows "date", and the button's
            // "command" takes "deleteCommand".
            Bind(isActiveCheckBox, "checked", "isActive").ApplyValue();
            Bind(nameTextBox, "text", "name").ApplyValue();
            Bind(dateSelector, "value", "date").ApplyValue();
            Bind(deleteButton, "command", "deleteCommand").ApplyValue();

            // The delete button also receives the same context directly, so the button itself
            // resolves against the row controller.
            deleteButton.BindingContext = BindingContext;
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            // Child controls are released before the base view.
            isActiveCheckBox.Dispose();
            nameTextBox.Dispose();
            dateSelector.Dispose();
            deleteButton.Dispose();

            base.Dispose();
        }
    }
}
