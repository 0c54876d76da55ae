/*
 * Holds the state of one custom session row and exposes it under Bindable keys that
 * CustomSessionView binds its controls and menu entries to. The constructor creates the day
 * selection command, and OnInitialize creates the view on the same html element. BindContext binds
 * the row's values and then hands itself to the view as its context, so OnInitialize must run
 * first. OnSelectDay is the single handler for the view's days menu entries and rewrites Days from
 * the clicked entry's Tag and checked state. Dispose releases the base controller and the view,
 * then removes the row's html element.
 */
using System;
using CustomSessionsManagerScreen.ViewControllers.CustomHoliday;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using System.Windows.Input;
using TradingPlatform.PresentationLayer.Plugins;

namespace CustomSessionsManagerScreen.ViewControllers.CustomSession
{
    public class CustomSessionViewController : TemplateViewController
    {
        private bool isActive;
        private string name;
        private SessionType type;
        private TimeSpan start;
        private TimeSpan end;
        private DayOfWeek[] days;
        private ICommand selectDaysCommand;
        private ICommand deleteCommand;

        private CustomSessionView view;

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

        [Bindable("type")]
        private SessionType Type
        {
            get => type;
            set => SetValue(ref type, value);
        }

        [Bindable("start")]
        private TimeSpan Start
        {
            get => start;
            set => SetValue(ref start, value);
        }

        [Bindable("end")]
        private TimeSpan End
        {
            get => end;
            set => SetValue(ref end, value);
        }

        /// <summary>
        /// Selected weekdays in the order they were added. The view derives the all-week check,
        /// each day's check and the button caption from this array.
        /// </summary>
        [Bindable("day")]
        private DayOfWeek[] Days
        {
            get => days;
            set => SetValue(ref days, value);
        }

        /// <summary>
        /// All eight days-menu entries bind their command to this "command" key, so they share one
        /// handler.
        /// </summary>
        [Bindable("command")]
        private ICommand SelectDaysCommand
        {
            get => selectDaysCommand;
            set => SetValue(ref selectDaysCommand, value);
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
        public CustomSessionViewController(IHtmlBindable bindedObject)
            : base(bindedObject, "session", "sessions")
        {
            // Created in the constructor so the command already exists when the view binds to it.
            SelectDaysCommand = new BindingCommand(OnSelectDay);
        }

        /// <inheritdoc />
        protected override void OnInitialize()
        {
            base.OnInitialize();

            view = new CustomSessionView(BindedObject, ElementId);
        }

        /// <inheritdoc />
        protected override void BindContext()
        {
            base.BindContext();

            Bind("isActive").ApplyValue();
            Bind("name").ApplyValue();
            Bind("type").ApplyValue();
            Bind("start").ApplyValue();
            Bind("end").ApplyValue();
            Bind("day").ApplyValue();

            view.BindingContext = this;
        }

        /// <summary>
        /// Updates strings acrroding to selected langage.
        /// </summary>
        public override void Localize()
        {
            view.Localize();

            base.Localize();
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            // Disposal order matches CustomHolidayViewController: the base first, then the view if
            // it was created, then the html element.
            base.Dispose();

            view?.Dispose();

            BindedObject.UpdateHtml(ElementId, HtmlAction.Remove, string.Empty);
        }

        private void OnSelectDay(object obj)
        {
            // Anything other than a menu entry is ignored.
            if (obj is not NativeMenuItem item)
            {
                return;
            }

            // A null Tag marks the all-week entry. Checked selects all seven days, and unchecked
            // clears the selection to an empty array.
            if (item.Tag is null)
            {
                Days = item.Checked ? Enum.GetValues(typeof(DayOfWeek)).Cast<DayOfWeek>().ToArray() : Array.Empty<DayOfWeek>();
            }
            else
            {
                var day = (DayOfWeek)item.Tag;
                // The entry's checked state decides whether its day is appended or removed. With
                // Days = [Friday], checking Monday gives [Friday, Monday], shown as "Fri, Mon",
                // and unchecking Friday then gives [Monday]. Except also drops duplicates from the
                // result. Each change builds a new array instead of editing the current one.
                Days = item.Checked ? Days.Concat(new[] { day }).ToArray() : Days.Except(new[] { day }).ToArray();
            }
        }
    }
}
