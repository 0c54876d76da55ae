/*
 * Connects a set of browser-hosted controls to a binding context for editing custom sessions and
 * holidays: a name box, a time zone picker, add, delete, save and cancel buttons, table headers,
 * empty-state labels and error labels. The constructor creates each control against the shared
 * browser and runs Initialize then Populate. BindContext then links each control property to a
 * context property by name. The sessions and holidays collections are mirrored as lists of per-row
 * controllers built by the two factory methods, and each row is bound to its model and to the
 * container's delete command. Dispose releases the controls and the row controllers it holds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer; 
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins; 
using TradingPlatform.PresentationLayer.Plugins.ViewControllers; 
using CustomSessionsManagerScreen.Converters; 
using CustomSessionsManagerScreen.ViewControllers.CustomSession;
using CustomSessionsManagerScreen.ViewControllers.CustomHoliday;
using System.Collections.ObjectModel;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

namespace CustomSessionsManagerScreen.CustomSessionsContainerScreen
{
    /// <summary>
    /// Must be given a browser before BindContext runs, because every control and row controller
    /// renders into that same browser.
    /// </summary>
    public class CustomSessionsContainerView : BindableView, ILocalizable
    {
        private readonly TextBoxViewController nameTextBox;
        private readonly DropDownViewController timeZoneDropDown;
        private readonly ButtonViewController addSessionButton;
        private readonly ButtonViewController addHolidayButton;
        private readonly ViewController sessionsTableHeaderController;
        private readonly ViewController holidaysTableHeaderController;

        private readonly LabelViewController noSessionsLabel;
        private readonly LabelViewController noHolidaysLabel;
        private readonly LabelViewController sessionsErrorLabel;
        private readonly LabelViewController holidaysErrorLabel;

        private readonly ButtonViewController deleteButton;
        private readonly ButtonViewController saveButton;
        private readonly ButtonViewController cancelButton;
        private readonly IHtmlBindable browser;

        /// <summary>
        /// Holds one row controller per session model; the sessions converter in BindContext
        /// replaces it whenever the context's collection changes.
        /// </summary>
        [Bindable("sessions")]
        private IList<CustomSessionViewController> CustomSessionControllers { get; set; }

        [Bindable("holidays")]
        private IList<CustomHolidayViewController> CustomHolidayControllers { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="CustomSessionsContainerView"/> class.
        /// </summary>
        public CustomSessionsContainerView(IHtmlBindable browser)
        {
            // Kept so the factory methods can create row controllers long after construction.
            this.browser = browser;

            #region Initialize view controllers
            this.nameTextBox = new TextBoxViewController(browser, "name", false);
            this.nameTextBox.Initialize();
            this.nameTextBox.Populate();

            // Each item shows the time zone's ToString text and carries the TimeZone itself, so
            // the selection binding below can convert in both directions.
            this.timeZoneDropDown = new DropDownViewController(browser, "timeZone")
            {
                Items = EnumerateAllTimeZones().Select(tz => new ComboItem(tz.ToString(), tz)).ToList()
            };
            this.timeZoneDropDown.Initialize();
            this.timeZoneDropDown.Populate();

            this.addSessionButton = new ButtonViewController(browser, "addSession");
            this.addSessionButton.Initialize();
            this.addSessionButton.Populate();

            this.addHolidayButton = new ButtonViewController(browser, "addHoliday");
            this.addHolidayButton.Initialize();
            this.addHolidayButton.Populate();

            this.sessionsTableHeaderController = new ViewController(browser, "sessionsTableHeader");
            this.sessionsTableHeaderController.Initialize();
            this.sessionsTableHeaderController.Populate();
            // The "visible" binding in BindContext shows or hides the element with this id.
            this.sessionsTableHeaderController.VisibilityElementId = "sessionsTableHeader";

            this.holidaysTableHeaderController = new ViewController(browser, "holidaysTableHeader");
            this.holidaysTableHeaderController.Initialize();
            this.holidaysTableHeaderController.Populate();
            this.holidaysTableHeaderController.VisibilityElementId = "holidaysTableHeader";

            this.noSessionsLabel = new LabelViewController(browser, "noSessions");
            // Set before Initialize here, while the table headers set it after Populate; in both
            // cases it names the element the "visible" binding toggles.
            this.noSessionsLabel.VisibilityElementId = "noSessions";
            this.noSessionsLabel.Initialize();
            this.noSessionsLabel.Populate();

            this.noHolidaysLabel = new LabelViewController(browser, "noHolidays");
            this.noHolidaysLabel.VisibilityElementId = "noHolidays";
            this.noHolidaysLabel.Initialize();
            this.noHolidaysLabel.Populate();

            this.sessionsErrorLabel = new LabelViewController(browser, "sessionsError");
            this.sessionsErrorLabel.VisibilityElementId = "sessionsError";
            this.sessionsErrorLabel.Initialize();
            this.sessionsErrorLabel.Populate();

            this.holidaysErrorLabel = new LabelViewController(browser, "holidaysError");
            this.holidaysErrorLabel.VisibilityElementId = "holidaysError";
            this.holidaysErrorLabel.Initialize();
            this.holidaysErrorLabel.Populate();

            this.deleteButton = new ButtonViewController(browser, "delete");
            this.deleteButton.Initialize();
            this.deleteButton.Populate();

            this.saveButton = new ButtonViewController(browser, "save");
            this.saveButton.Initialize();
            this.saveButton.Populate();

            this.cancelButton = new ButtonViewController(browser, "cancel");
            this.cancelButton.Initialize();
            this.cancelButton.Populate();
            #endregion
        }

        /// <inheritdoc />        
        protected override void BindContext()
        {
            // Runs the base binding setup before these bindings are added.
            base.BindContext();

            this.Bind(this.nameTextBox, "text", "name");
            // The converter maps between the context's TimeZone and the matching ComboItem.
            // ApplyValue pushes the current context value into the control at once instead of
            // waiting for the next change.
            this.Bind(this.timeZoneDropDown, "selectedItem", "timeZone").WithConvertor(new TimeZoneToComboItemConverter()).ApplyValue();

            this.Bind(this.addSessionButton, "command", "addSessionCommand").ApplyValue();
            this.Bind(this.addHolidayButton, "command", "addHolidayCommand").ApplyValue();

            // Shown only when the collection exists and has at least one item. The matching
            // noSessions binding uses the exact opposite test, so exactly one of header and
            // placeholder is visible: with Count 0 the header hides and "noSessions" shows.
            this.Bind(this.sessionsTableHeaderController, "visible", "sessions").WithConvertor(new ValueConverter<ObservableCollection<CustomSessionModel>>(value => value != null && value.Count > 0)).ApplyValue();

            this.Bind(this.holidaysTableHeaderController, "visible", "holidays").WithConvertor(new ValueConverter<ObservableCollection<CustomHolidayModel>>(value => value != null && value.Count > 0)).ApplyValue();

            this.Bind(this.noSessionsLabel, "visible", "sessions").WithConvertor(new ValueConverter<ObservableCollection<CustomSessionModel>>(value => value == null || value.Count == 0)).ApplyValue();

            this.Bind(this.noHolidaysLabel, "visible", "holidays").WithConvertor(new ValueConverter<ObservableCollection<CustomHolidayModel>>(value => value == null || value.Count == 0)).ApplyValue();

            // Runs when the whole sessions collection is replaced. Every old row controller is
            // unbound and disposed and the list is cleared before new rows are built, so no stale
            // row stays bound to an old model. Single added items go through the items factory,
            // and removed items go through the remove callback.
            this.Bind("sessions")
                .WithConvertor(new ValueConverter<ObservableCollection<CustomSessionModel>>(value =>
                {
                    if (this.CustomSessionControllers != null)
                    {
                        foreach (var controller in this.CustomSessionControllers)
                        {
                            this.Unbind(controller);
                            controller.Dispose();
                        }
                        this.CustomSessionControllers.Clear();
                    }
                    // A collection of three models yields three new controllers, each bound to its
                    // model. A null collection returns the existing, now emptied list, or null if
                    // none existed yet.
                    return value?.Select(this.CreateCustomSessionController).ToList() ?? this.CustomSessionControllers;
                }))
                .WithItemsFactory(this.CreateCustomSessionController)
                .WithRemoveItemCallback(arg =>
                {
                    // The callback receives an untyped item, so only real session row controllers
                    // are unbound and disposed.
                    if (arg is CustomSessionViewController customSessionController)
                    {
                        this.Unbind(customSessionController);
                        customSessionController.Dispose();
                    }
                });

            // Mirrors the sessions handling for holidays: rebuild on replacement, factory on add,
            // dispose on remove.
            this.Bind("holidays")
                .WithConvertor(new ValueConverter<ObservableCollection<CustomHolidayModel>>(value =>
                {
                    if (this.CustomHolidayControllers != null)
                    {
                        foreach (var controller in this.CustomHolidayControllers)
                        {
                            this.Unbind(controller);
                            controller.Dispose();
                        }
                        this.CustomHolidayControllers.Clear();
                    }
                    // Each holiday model gets its own freshly bound controller. A null collection
                    // leaves the cleared list in place.
                    return value?.Select(this.CreateCustomHolidayController).ToList() ?? this.CustomHolidayControllers;
                }))
                .WithItemsFactory(this.CreateCustomHolidayController)
                .WithRemoveItemCallback(arg =>
                {
                    if (arg is CustomHolidayViewController customHolidayController)
                    {
                        this.Unbind(customHolidayController);
                        customHolidayController.Dispose();
                    }
                });

            // The label is visible only while the error string is non-empty, and the next binding
            // shows that same string as its text.
            this.Bind(this.sessionsErrorLabel, "visible", "sessionsError").WithConvertor(new ValueConverter<string>(error => !string.IsNullOrEmpty(error))).ApplyValue();
            this.Bind(this.sessionsErrorLabel, "text", "sessionsError").ApplyValue();

            this.Bind(this.holidaysErrorLabel, "visible", "holidaysError").WithConvertor(new ValueConverter<string>(error => !string.IsNullOrEmpty(error))).ApplyValue();
            this.Bind(this.holidaysErrorLabel, "text", "holidaysError").ApplyValue();

            // The delete button appears only while the context reports isEditing.
            this.Bind(this.deleteButton, "visible", "isEditing").ApplyValue();
            this.Bind(this.deleteButton, "command", "deleteCommand").ApplyValue();

            // Save is enabled only while sessionsError is null or empty. Only the sessions error
            // feeds this test; holidaysError does not.
            this.Bind(this.saveButton, "enabled", "sessionsError").WithConvertor(new ValueConverter<string>(error => string.IsNullOrEmpty(error))).ApplyValue();
            // This binding names only the control property, with no separate context property
            // name.
            this.Bind(this.saveButton, "command").ApplyValue();
            this.Bind(this.cancelButton, "command", "cancelCommand").ApplyValue();
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            // Base disposal runs first, then the controls owned here.
            base.Dispose();

            this.nameTextBox.Dispose();
            this.timeZoneDropDown.Dispose();
            this.addSessionButton.Dispose();
            this.addHolidayButton.Dispose();
            this.sessionsTableHeaderController.Dispose();
            this.sessionsErrorLabel.Dispose();
            this.holidaysErrorLabel.Dispose();
            this.deleteButton.Dispose();
            this.saveButton.Dispose();
            this.cancelButton.Dispose();

            // The row lists stay null until their converter has produced one, so they are checked
            // before disposal.
            if (this.CustomSessionControllers != null)
            {
                foreach (var customSessionController in this.CustomSessionControllers)
                {
                    customSessionController.Dispose();
                }
            }

            if (this.CustomHolidayControllers != null)
            {
                foreach (var customHolidayController in this.CustomHolidayControllers)
                {
                    customHolidayController.Dispose();
                }
            }
        }

        /// <inheritdoc />
        public void Localize()
        {
            // Only the three action buttons get text here. Each row controller localizes itself
            // when it is created.
            this.deleteButton.Text = loc._("Delete", null);
            this.saveButton.Text = loc._("Save", null);
            this.cancelButton.Text = loc._("Cancel", null);
        }

        /// <summary>
        /// Enumerates all available timezones.
        /// </summary>
        /// <returns>Enumerable of <see cref="TimeZone"/>.</returns>
        private static IEnumerable<TimeZone> EnumerateAllTimeZones()
        {
            // Each system time zone is wrapped with the default TimeZoneType, so every entry
            // shares the same type value.
            return TimeZoneInfo.GetSystemTimeZones().Select(tzi => new TimeZone(default(TimeZoneType), tzi));
        }

        /// <summary>
        /// Builds and binds CustomSessionViewController.
        /// </summary>
        /// <param name="arg">Binding context.</param>
        /// <returns><see cref="CustomSessionViewController"/>.</returns>
        private CustomSessionViewController CreateCustomSessionController(object arg = null)
        {
            // Every row gets its own controller in the shared browser, set up and localized before
            // any binding is attached.
            var controller = new CustomSessionViewController(this.browser);
            controller.Initialize();
            controller.Populate();
            controller.Localize();
            // When arg is not an IBindableEntity (for example null), the controller is returned
            // with no binding context of its own.
            if (arg is IBindableEntity entity)
            {
                controller.BindingContext = entity;
            }

            // The row's deleteCommand is bound to the container context's deleteSessionCommand, so
            // a delete click on a row runs the container's command.
            this.Bind(controller, "deleteCommand", "deleteSessionCommand").ApplyValue();

            return controller;
        }

        /// <summary>
        /// Builds and binds CustomHolidayViewController.
        /// </summary>
        /// <param name="arg">Binding context.</param>
        /// <returns><see cref="CustomHolidayViewController"/>.</returns>
        private CustomHolidayViewController CreateCustomHolidayController(object arg = null)
        {
            var controller = new CustomHolidayViewController(this.browser);
            controller.Initialize();
            controller.Populate();
            controller.Localize();
            if (arg is IBindableEntity entity)
            {
                controller.BindingContext = entity;
            }

            // The row's deleteCommand is bound to the container context's deleteHolidayCommand, so
            // deletes are handled by the container.
            this.Bind(controller, "deleteCommand", "deleteHolidayCommand").ApplyValue();

            return controller;
        }
    }
}
