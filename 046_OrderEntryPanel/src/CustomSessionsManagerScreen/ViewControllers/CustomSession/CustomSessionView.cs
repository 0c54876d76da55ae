/*
 * Renders one session row with an active checkbox, a name box, a session type drop-down, start and
 * end time pickers, a days button and a delete button. Each control is attached to an html element
 * named by the row's root id plus a suffix. The view also owns a native context menu that the days
 * button opens: an all-week entry, a separator and one checkable entry per weekday. BindContext
 * ties every control and menu entry to keys on CustomSessionViewController, using converters to
 * turn the controller's TimeSpan, SessionType and DayOfWeek[] values into what each control shows.
 * Menu clicks go back through the controller's "command" key.
 */
using System;
using System.Linq;
using CustomSessionsManagerScreen.ViewControllers.CustomHoliday;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

namespace CustomSessionsManagerScreen.ViewControllers.CustomSession
{
    /// <summary>
    /// View to display a single CustomSessionViewController item.
    /// </summary>
    public class CustomSessionView : BindableView, ILocalizable
    {
        private readonly CheckBoxViewController isActiveCheckBox;

        private readonly TextBoxViewController nameTextBox;

        private readonly DropDownViewController typeDropDown;

        private readonly DateTimeViewController startController;

        private readonly DateTimeViewController endController;

        private readonly ButtonViewController dayButton;

        private readonly ButtonViewController deleteButton;

        /// <summary>
        /// The all-week entry has no Tag, and CustomSessionViewController.OnSelectDay relies on
        /// that null Tag to tell it apart from the day entries.
        /// </summary>
        private readonly NativeMenuItem allWeekItem;

        /// <summary>
        /// One entry per DayOfWeek value, each tagged with its own day.
        /// </summary>
        private readonly NativeMenuItem[] dayItems;

        private readonly NativeContextMenu daysMenu;

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="browser">Binded object to communicate with html.</param>
        /// <param name="elementId">Root element id on the html side.</param>
        public CustomSessionView(IHtmlBindable browser, string elementId)
        {
            isActiveCheckBox = new CheckBoxViewController(browser, elementId + ":isActive");
            isActiveCheckBox.Initialize();
            isActiveCheckBox.Populate();

            nameTextBox = new TextBoxViewController(browser, elementId + ":name", false);
            nameTextBox.Initialize();
            nameTextBox.Populate();

            // The list holds every SessionType value, showing its description text and carrying
            // the enum value itself.
            typeDropDown = new DropDownViewController(browser, elementId + ":type")
            {
                Items = Enum.GetValues(typeof(SessionType))
                    .Cast<SessionType>()
                    .Select(
                        type => new ComboItem(
                            type.GetDescription(),
                            type))
                    .ToList()
            };
            typeDropDown.Initialize();
            typeDropDown.Populate();

            // Format is set in the initializer, before Initialize and Populate, so the picker is
            // set up for times. The controller stores TimeSpan values, which the bindings below
            // pass through DateTimeTimeSpanConverter.
            startController = new DateTimeViewController(
                    browser,
                    elementId + ":start")
            {
                Format = DatePickerFormat.Time
            };
            startController.Initialize();
            startController.Populate();

            endController = new DateTimeViewController(
                    browser,
                    elementId + ":end")
            {
                Format = DatePickerFormat.Time
            };
            endController.Initialize();
            endController.Populate();

            dayButton = new ButtonViewController(browser, elementId + ":day");
            dayButton.Initialize();
            dayButton.Populate();
            // Clicking the days button opens daysMenu through DayButtonOnClick.
            dayButton.Click += DayButtonOnClick;

            deleteButton = new ButtonViewController(browser, elementId + ":delete");
            deleteButton.Initialize();
            deleteButton.Populate();

            allWeekItem = new NativeMenuItem
            {
                IsCheckable = true,
                ClickType = NativeMenuClickType.AlwaysClose
            };

            // Enum.GetValues returns the values in numeric order, so the menu lists Sunday first
            // and Saturday last.
            dayItems = Enum.GetValues(typeof(DayOfWeek))
                .Cast<DayOfWeek>()
                .Select(
                    d => new NativeMenuItem
                    {
                        Text = d.ToString(),
                        Tag = d,
                        IsCheckable = true,
                        ClickType = NativeMenuClickType.AlwaysClose
                    })
                .ToArray();

            // Menu order: the all-week entry, a separator, then the seven day entries.
            daysMenu = new NativeContextMenu();
            daysMenu.Items.Add(allWeekItem);
            daysMenu.Items.Add(new NativeMenuSeparator());
            daysMenu.Items.AddRange(dayItems);
        }

        /// <inheritdoc/>
        protected override void BindContext()
        {
            base.BindContext();

            Bind(isActiveCheckBox, "checked", "isActive").ApplyValue();
            Bind(nameTextBox, "text", "name").ApplyValue();
            Bind(typeDropDown, "selectedItem", "type")
                .WithConvertor(new EnumToComboItemConverter())
                .ApplyValue();
            Bind(startController, "value", "start")
                .WithConvertor(new DateTimeTimeSpanConverter())
                .ApplyValue();
            Bind(endController, "value", "end")
                .WithConvertor(new DateTimeTimeSpanConverter())
                .ApplyValue();
            Bind(deleteButton, "command", "deleteCommand").ApplyValue();

            deleteButton.BindingContext = BindingContext;

            // The all-week entry shows as checked only when all seven days are selected, so six of
            // seven leaves it unchecked.
            Bind(allWeekItem, "checked", "day")
                .WithConvertor(new ValueConverter<DayOfWeek[]>(v => v.Length == 7))
                .ApplyValue();
            // Binds the entry to the controller's "command" key, which is SelectDaysCommand.
            // OnSelectDay expects the clicked NativeMenuItem as its argument.
            Bind(allWeekItem, "command").ApplyValue();
            foreach (var dayItem in dayItems)
            {
                // The foreach variable is fresh on each iteration, so each converter tests its own
                // day. With Days = [Monday, Friday], only the Monday and Friday entries show as
                // checked.
                Bind(dayItem, "checked", "day")
                    .WithConvertor(new ValueConverter<DayOfWeek[]>(v => v.Contains((DayOfWeek)dayItem.Tag)))
                    .ApplyValue();
                Bind(dayItem, "command").ApplyValue();
            }

            // The button caption is the selected day list as formatted by FormatDays.
            Bind(dayButton, "text", "day")
                .WithConvertor(
                    new ValueConverter<DayOfWeek[]>(FormatDays))
                .ApplyValue();
        }

        /// <inheritdoc />
        public void Localize()
        {
            allWeekItem.Text = loc._("All week");
        }

        /// <inheritdoc/>
        public override void Dispose()
        {
            isActiveCheckBox.Dispose();
            nameTextBox.Dispose();
            typeDropDown.Dispose();
            startController.Dispose();
            endController.Dispose();
            dayButton.Dispose();
            deleteButton.Dispose();

            base.Dispose();
        }

        private void DayButtonOnClick(object sender, EventArgs e)
        {
            // Hands daysMenu to the context menu plugin under the "PARAMETER" key. The same menu
            // instance is reused on every click.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters("PARAMETER", daysMenu)
            });
        }

        /// <summary>
        /// Builds the days button caption. Seven days give "Week" and none give "None". Otherwise
        /// each day name is cut to its first three letters, localized and joined with commas, so
        /// [Monday, Wednesday] becomes "Mon, Wed" before translation. Order follows the array, not
        /// the week.
        /// </summary>
        private static string FormatDays(DayOfWeek[] days)
        {
            if (days.Length == 7)
            {
                return loc._("Week");
            }

            if (days.Length == 0)
            {
                return loc._("None");
            }

            return string.Join(", ", days.Select(d => loc._(d.ToString()[..3])));
        }
    }
}
