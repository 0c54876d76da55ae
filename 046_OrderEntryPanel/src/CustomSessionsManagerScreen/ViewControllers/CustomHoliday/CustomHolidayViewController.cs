/*
 * Holds the editable state of a single holiday (active flag, name, date and delete command) and
 * exposes it under Bindable names that CustomHolidayView binds to. OnInitialize must run before
 * BindContext, because BindContext dereferences the view that OnInitialize creates and then hands
 * itself to that view as its context. Dispose tears down the base controller, then the view, then
 * removes the row's html element.
 */
using System.Windows.Input;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using CustomSessionsManagerScreen.ViewControllers.CustomSession;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using System;

namespace CustomSessionsManagerScreen.ViewControllers.CustomHoliday
{
    public class CustomHolidayViewController : TemplateViewController
    {
        private bool isActive;
        private string name;
        private DateTime date;
        private ICommand deleteCommand;

        private CustomHolidayView view;

        /// <summary>
        /// The attribute key "isActive" is the name that both this controller and CustomHolidayView
        /// bind by, not the property name.
        /// </summary>
        [Bindable("isActive")]
        private bool IsActive
        {
            get => isActive;
            set => SetValue(ref isActive, value);
        }

        [Bindable("name")]
        private string Name
        {
            get => name;
            set => SetValue(ref name, value);
        }

        [Bindable("date")]
        public DateTime Date
        {
            get => date;
            set => SetValue(ref date, value);
        }

        [Bindable("deleteCommand")]
        private ICommand DeleteCommand
        {
            get => deleteCommand;
            set => SetValue(ref deleteCommand, value);
        }

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="bindedObject">Element that can be bound.</param>
        public CustomHolidayViewController(IHtmlBindable bindedObject)
            : base(bindedObject, "holiday", "holidays")
        {
        }

        /// <inheritdoc />
        protected override void OnInitialize()
        {
            base.OnInitialize();
            // The view shares this controller's browser and element id, so its child element ids
            // derive from the same root.
            view = new CustomHolidayView(BindedObject, ElementId);
        }

        /// <inheritdoc />
        protected override void BindContext()
        {
            base.BindContext();

            Bind("isActive").ApplyValue();
            Bind("name").ApplyValue();
            Bind("date").ApplyValue();

            // Makes this controller the object that the view's keys, including "deleteCommand",
            // are resolved against.
            view.BindingContext = this;
        }

        /// <inheritdoc/>
        public override void Dispose()
        {
            base.Dispose();

            // Null-conditional because the view exists only after OnInitialize has run.
            view?.Dispose();

            // Removes the row's element from the html side after the managed objects are released.
            BindedObject.UpdateHtml(ElementId, HtmlAction.Remove, string.Empty);
        }
    }
}
