/*
 * Shows a pop-up list of favorite time zones. The user can pick one as the application's selected
 * time zone or open the list for editing. The plugin creates one TimeZoneFavoriteViewController
 * per zone passed in the parameters and listens to each controller's TimeZoneSelected event. A
 * selection stores the zone in Core.Instance.TimeUtils, runs the caller's update action and closes
 * the window. The edit button runs the caller's settings callback and closes the window instead.
 * Populate and Dispose both unsubscribe and dispose the existing row controllers first.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;


namespace TimeZoneFavoritePlugin
{
    public sealed class TimeZoneFavoritePlugin : Plugin
    {
        #region Fields
        /// <summary>
        /// One controller per favorite row. It is created in the constructor and only emptied,
        /// never replaced, so ClearTimeZoneFavorite always has the live list to walk.
        /// </summary>
        private readonly IList<TimeZoneFavoriteViewController> timeZoneFavoriteControllers;
        /// <summary>
        /// Action supplied by the caller, run after a newly chosen time zone has been stored.
        /// </summary>
        private Action updateSelectedTimeZone;
        private List<TimeZone> favoriteTimeZones;
        /// <summary>
        /// Action supplied by the caller, run when the edit button is clicked.
        /// </summary>
        private Action callGeneralSettings;
        private ButtonViewController editController;
        #endregion

        #region Methods
        public static new PluginInfo GetInfo() => new()
        {
            Name = "TimeZoneFavoritePlugin",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                CachingBehavior = CachingBehavior.CacheWhenClosed,
                PluginType = PluginType.OverlapWindow,
                WindowBehavior = NativeWindowBehavior.OwnedByApplicationWindow,
                AllowsTransparency = true,
                ResizeMode = NativeResizeMode.NoResize,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.FromConfigDialog,
                WindowDefaultSizeType = NativeWindowDefaultSizeType.Auto,
            }
        };

        public override Size DefaultSize => new(210, 445);

        public TimeZoneFavoritePlugin() : base()
        {
            this.timeZoneFavoriteControllers = new List<TimeZoneFavoriteViewController>();
        }

        public override void Initialize()
        {
            base.Initialize();

            this.editController = new ButtonViewController(this.Window.Browser, "edit-favorites");
            this.editController.Initialize();
            this.editController.Click += this.OnEditFavoriteListClick;
        }

        public override void Populate(PluginParameters args = null)
        {
            // Old rows are released before the parameter check. A call with null args therefore
            // leaves the list empty and skips base.Populate.
            this.ClearTimeZoneFavorite();

            if (args is not PluginParameters param)
                return;

            base.Populate(args);

            this.Window.Browser.UpdateHtml("favorite-time-zones", HtmlAction.Clear, String.Empty);
            this.updateSelectedTimeZone = param.GetParam("UPDATE_ACTION") as Action;
            this.callGeneralSettings = param.GetParam("CALLBACK") as Action;
            // A missing or differently typed PARAMETER gives an empty list, so no rows are
            // created.
            this.favoriteTimeZones = param.GetParam("PARAMETER") as List<TimeZone> ?? new List<TimeZone>();

            foreach (var timeZone in this.favoriteTimeZones)
            {
                TimeZoneFavoriteViewController controller = new(base.Window.Browser, "time-zone", timeZone);
                // Each row reports clicks through TimeZoneSelected; ClearTimeZoneFavorite removes
                // this handler again before disposing the row.
                controller.TimeZoneSelected += this.OnTimeZoneSelected;
                controller.Initialize();
                controller.Populate();
                this.timeZoneFavoriteControllers.Add(controller);
            }
        }

        public override void Localize()
        {
            base.Localize();

            this.editController.Tooltip = loc._("Configure timezones");
        }

        public override void Dispose()
        {
            // Rows are released first, then the edit button is unsubscribed and disposed, and only
            // then does the base plugin dispose.
            this.ClearTimeZoneFavorite();

            if (this.editController != null)
            {
                this.editController.Click -= this.OnEditFavoriteListClick;
                this.editController.Dispose();
            }

            base.Dispose();
        }

        private void ClearTimeZoneFavorite()
        {
            if (this.timeZoneFavoriteControllers != null)
            {
                foreach (var controller in this.timeZoneFavoriteControllers)
                {
                    controller.TimeZoneSelected -= this.OnTimeZoneSelected;
                    controller.Dispose();
                }

                this.timeZoneFavoriteControllers.Clear();
            }
        }

        private void OnTimeZoneSelected(TimeZone timeZone)
        {
            // The application-wide selected time zone is changed before the caller's update action
            // runs, so that action sees the new value.
            Core.Instance.TimeUtils.SelectedTimeZone = timeZone;
            this.updateSelectedTimeZone?.Invoke();
            this.Window.Close(PluginClosingContext.UserInitiated);
        }

        private void OnEditFavoriteListClick(object sender, EventArgs args)
        {
            this.callGeneralSettings?.Invoke();
            this.Window.Close(PluginClosingContext.UserInitiated);
        }
        #endregion
    }

    /// <summary>
    /// Renders one favorite row from the time-zone template and turns a click on that row into a
    /// TimeZoneSelected event carrying its zone.
    /// </summary>
    internal sealed class TimeZoneFavoriteViewController : TemplateViewController
    {
        #region event handlers
        public event Action<TimeZone> TimeZoneSelected;
        #endregion

        #region Fields
        private readonly TimeZone timeZone;
        #endregion

        #region Methods
        public TimeZoneFavoriteViewController(IHtmlBindable bindedObject, string templateName, TimeZone timeZone) :
            base(bindedObject, templateName, null)
        {
            this.timeZone = timeZone;
        }

        #region ViewController implementation
        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Row sub-elements are addressed by the row's ElementId plus a suffix. The name
            // element shows ShortName, and the cities element shows the text from TimeZone.Cities.
            this.BindedObject.UpdateHtml($"{this.ElementId}:time-zone-name", HtmlAction.Clear, this.timeZone.ShortName);
            this.BindedObject.UpdateHtml($"{this.ElementId}:time-zone-cities", HtmlAction.Clear, TimeZone.Cities(this.timeZone));

            // The row of the currently selected zone gets the active class; zones are compared
            // with ==.
            if (this.timeZone == Core.Instance.TimeUtils.SelectedTimeZone)
                this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.AddClass, "active");
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.BindedObject.AddEventHandler(this.ElementId, HtmlEvents.Click, this.OnTimeZoneSelected, true, "value");
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.BindedObject.RemoveEventHandler(this.ElementId, HtmlEvents.Click, this.OnTimeZoneSelected);
        }
        #endregion

        /// <summary>
        /// The element id and arguments are ignored, so the event always carries the zone this row
        /// was built for.
        /// </summary>
        private void OnTimeZoneSelected(string elementId, object args = null)
        {
            this.TimeZoneSelected?.Invoke(this.timeZone);
        }
        #endregion
    }
}
