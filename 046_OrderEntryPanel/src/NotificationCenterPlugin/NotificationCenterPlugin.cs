/*
 * Collects trading activity as deal tickets and shows them in a docked side window with filtering
 * and read/clear controls. Core request, performed-request, order-history and trading-signal
 * events are turned into deal tickets and pushed back to the core. Each deal ticket then returns
 * through DealTicketReceived, where it is matched to a category, queued for Telegram or email, may
 * play a sound, and is stored as a view model. Stored view models are rendered through per-item
 * view controllers into the browser page. Initialize must run before Populate, because Populate
 * uses the collections and button controllers it creates. The static manager and the static filter
 * list are shared with the static GeneralSettings property, which saves and loads them.
 */
extern alias Host;
using NotificationCenterPlugin.Model;
using NotificationCenterPlugin.Model.DealTickets;
using NotificationCenterPlugin.ViewControllers;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Media.Messengers;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace NotificationCenterPlugin
{
    public sealed class NotificationCenterPlugin : Plugin
    {
        #region Constants

        /// <summary>
        /// Name of the settings group that holds the filtered category keys. Its children are named
        /// with this prefix plus their index, e.g. "filteredCategories_0", "filteredCategories_1".
        /// </summary>
        private const string SETTINGS_NAME_FILTERED_CATEGORIES = "filteredCategories";

        #endregion

        #region Variables
        /// <summary>
        /// Every stored notification, in arrival order. Only those passing the current filter get a
        /// view controller.
        /// </summary>
        private LimitedCollection<NotificationViewModel> notifications;
        /// <summary>
        /// Controllers now rendered in the page. They are disposed and cleared together with the
        /// container's HTML.
        /// </summary>
        List<NotificationViewController> currentDealTicketViewControllers;
        /// <summary>
        /// Mirrors native window visibility. While false, incoming notifications are stored but not
        /// rendered; they appear on the next Populate or filter change.
        /// </summary>
        bool cacheVisible = false;
        /// <summary>
        /// Static so the static GeneralSettings getter can read it without an instance. An empty
        /// saved key is kept here as null, the same value CategoryId has for default-category
        /// notifications.
        /// </summary>
        private static IEnumerable<string> filteredCategoriesForSave = Array.Empty<string>();
        private ButtonViewController showPopupButtonViewController;
        private ButtonViewController readAllButtonViewController;
        private ButtonViewController clearAllButtonViewController;
        private CategoriesFilterButtonViewController filterViewController;
        private ButtonViewController settingsButtonViewController;

        /// <summary>
        /// Filled by the deal ticket handler and drained in OnAsyncTimer, so messenger sends are
        /// not made inside the event handler.
        /// </summary>
        private ConcurrentQueue<MessengerMessage> dealTicketsToTelegram;
        private ConcurrentQueue<MessengerMessage> dealTicketsToEmail;

        /// <summary>
        /// Moment the window last became visible. Used when it hides to decide whether the
        /// notifications count as read.
        /// </summary>
        private DateTime windowDisplayedTime;
        #endregion

        #region Properties
        public override Size DefaultSize => new Size(210, 900);

        /// <summary>
        /// Computed on every read by scanning all stored notifications.
        /// </summary>
        [SharedMember]
        public int UnreadNotificationCount => notifications.Count(n => n.State == DealTicketState.Unread);

        /// <summary>
        /// Holds the notification settings, the custom and default categories and the popup flag
        /// for every instance and for the static settings property.
        /// </summary>
        internal static NotificationsManager NotificationsManager { get; } = new NotificationsManager();
        /// <summary>
        /// Last native visibility, readable without a plugin instance.
        /// </summary>
        internal static bool NotificationCenterPluginVisible { get; private set; } = false;
        #endregion

        #region Static

        /// <summary>
        /// The window is cached always, stays on top and fills the height at the application's
        /// right edge. "PopupClose" is the event raised each time the window hides.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "NotificationCenterPlugin",
                Title = "Notification center",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Always,
                    WindowBehavior = NativeWindowBehavior.TopMost,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.ApplicationRight,
                    WindowDefaultSizeType = NativeWindowDefaultSizeType.FillHeight,
                    ShowInTaskbar = false,
                    EnableAntiflickerSystem = false,
                },
                SupportedEvents = new[] { "PopupClose" }
            };
        }


        public static IList<SettingItem> GeneralSettings
        {
            get
            {
                // Returns the manager's settings plus one group of filtered keys. On an exception
                // it logs and returns whatever was collected before the failure, possibly without
                // the group.
                var settings = new List<SettingItem>();

                try
                {
                    settings.AddRange(NotificationsManager.Settings);

                    var settingFilteredCategories = new List<SettingItem>();
                    // Using the list's current count as the suffix gives consecutive names
                    // starting at 0.
                    foreach (var categoryUniqueKey in filteredCategoriesForSave)
                        settingFilteredCategories.Add(new SettingItemString(
                            $"{SETTINGS_NAME_FILTERED_CATEGORIES}_{settingFilteredCategories.Count}",
                            (string)categoryUniqueKey)
                        {
                            VisibilityMode = VisibilityMode.HideChildren
                        });

                    settings.Add(new SettingItemGroup(SETTINGS_NAME_FILTERED_CATEGORIES, settingFilteredCategories));
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }

                return settings;
            }
            set
            {
                try
                {
                    // Manager settings are applied first, so CustomCategories reflects the new
                    // values before the saved keys are checked against them.
                    NotificationsManager.Settings = value;

                    if (value.GetItemByName(SETTINGS_NAME_FILTERED_CATEGORIES) is SettingItemGroup settingFilteredCategories
                        && settingFilteredCategories.Value is List<SettingItem> settingCategories)
                    {
                        var availableCustomCategories = NotificationsManager.CustomCategories.Select(x => x.Id).ToHashSet();

                        var filteredCategories = new List<string>();
                        foreach (var settingCategory in settingCategories)
                        {
                            var uniqueKey = settingCategory.Value as string;

                            // Null or empty keys are kept as null rather than dropped. For
                            // example, saved ["a", "", "x"] with only category "a" existing yields
                            // ["a", null].
                            if (string.IsNullOrEmpty(uniqueKey))
                            {
                                filteredCategories.Add(null);
                            }
                            else
                            {
                                if (availableCustomCategories.Contains(uniqueKey)) // remove non existing categories
                                {
                                    filteredCategories.Add(uniqueKey);
                                }
                            }
                        }

                        // Replaced only when the group is present; otherwise the previous filter
                        // stays.
                        filteredCategoriesForSave = filteredCategories;
                    }
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            }
        }

        #endregion

        #region Methods

        public override void Initialize()
        {
            base.Initialize();

            // Collections are created before any core event is subscribed, because the handlers
            // use them at once.
            currentDealTicketViewControllers = new List<NotificationViewController>();
            notifications = new LimitedCollection<NotificationViewModel>(100);
            dealTicketsToTelegram = new();
            dealTicketsToEmail = new();

            Window.VisibleChangedNative += Window_VisibleChangedNative;

            // Window events may not fire before the first display, so the window is treated as
            // visible until told otherwise.
            cacheVisible = true;

            Core.Instance.DealTicketReceived += Instance_DealTicketReceived;
            Core.Instance.NewPerformedRequest += Instance_NewPerformedRequest;
            Core.Instance.NewRequest += Instance_NewRequest;
            Core.Instance.OrdersHistoryAdded += Instance_OrdersHistoryAdded;
            Core.Instance.TradingSignalUpdate += Instance_TradingSignalUpdate;
            NotificationsManager.OnCategorySettingsChanged += NotificationsManager_OnCategorySettingsChanged;

            showPopupButtonViewController = new(Window.Browser, "show_popup");
            showPopupButtonViewController.Initialize();
            showPopupButtonViewController.Behavior = ButtonViewControllerBehavior.Toggle;
            showPopupButtonViewController.Click += ShowPopupButtonViewController_Click;

            readAllButtonViewController = new(Window.Browser, "read_all");
            readAllButtonViewController.Initialize();
            readAllButtonViewController.Click += ReadAllButtonViewController_Click;

            clearAllButtonViewController = new(Window.Browser, "clear_all");
            clearAllButtonViewController.Initialize();
            clearAllButtonViewController.Click += ClearAllButtonViewController_Click;

            filterViewController = new CategoriesFilterButtonViewController(Window.Browser, "filter");
            filterViewController.Initialize();
            filterViewController.AplyFiltration += FilterViewController_AplyFiltration;
            filterViewController.OwnerPlugin = this;
            // Restores the filter from the statically saved keys, so settings loaded before
            // Initialize take effect.
            filterViewController.InitFiltrationCategories(filteredCategoriesForSave);

            settingsButtonViewController = new(Window.Browser, "settings");
            settingsButtonViewController.Initialize();
            settingsButtonViewController.Click += SettingsButtonViewController_Click;

            Host::TradingPlatform.PresentationLayer.Application.Instance.UpdatesManager.CheckUpdates();
        }

        /// <summary>
        /// Recolours stored view models when a category changes. For the default category the id
        /// stays null, which matches notifications stored with a null CategoryId. Rendered
        /// controllers are not rebuilt here.
        /// </summary>
        private void NotificationsManager_OnCategorySettingsChanged(object sender, NotificationCategoryBase e)
        {
            string notificationId = null;
            if(e is NotificationCustomCategory)
            {
                notificationId = ((NotificationCustomCategory)e).Id;
            }
            foreach(var viewModel in notifications)
            {
                if(viewModel.CategoryId == notificationId)
                {
                    viewModel.AccentColour = e.AccentColor;
                }
            }
        }

        /// <summary>
        /// Needs a parent Rectangle under "PARAMETER"; without one it returns before base.Populate
        /// and nothing is rendered. For a parent at Y=0 with Right=1920 and Height=1080, the window
        /// gets size 238×1029 at (1682, 51).
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            if (args == null)
                return;

            if (args.GetParam("PARAMETER") is not Rectangle prntRect)
            {
                return;
            }

            var size = new Size(238, prntRect.Height - 51);
            var location = new Point(prntRect.Right - size.Width, prntRect.Y + 51);

            Window.Bounds = new Rectangle(location, size);

            base.Populate(args);

            showPopupButtonViewController.Populate();
            // The toggle works inverted: checked means popups are off.
            showPopupButtonViewController.Checked = !NotificationsManager.ShowPopup;

            readAllButtonViewController.Populate();
            clearAllButtonViewController.Populate();
            filterViewController.Populate();
            settingsButtonViewController.Populate();

            // The list is rebuilt from scratch so the rendered items match the current filter and
            // collection.
            ClearNotificationControllers();
            PopulateNotificationControllers();

            UpdateEmptyState();
        }

        public override void Dispose()
        {
            Core.Instance.DealTicketReceived -= Instance_DealTicketReceived;
            Core.Instance.NewPerformedRequest -= Instance_NewPerformedRequest;
            Core.Instance.NewRequest -= Instance_NewRequest;
            Core.Instance.OrdersHistoryAdded -= Instance_OrdersHistoryAdded;
            Core.Instance.TradingSignalUpdate -= Instance_TradingSignalUpdate;
            NotificationsManager.OnCategorySettingsChanged -= NotificationsManager_OnCategorySettingsChanged;

            // Each button is unsubscribed before disposal, and the guard skips any button that was
            // never created.
            if (showPopupButtonViewController != null)
            {
                showPopupButtonViewController.Click -= ShowPopupButtonViewController_Click;
                showPopupButtonViewController.Dispose();
            }

            if (readAllButtonViewController != null)
            {
                readAllButtonViewController.Click -= ReadAllButtonViewController_Click;
                readAllButtonViewController.Dispose();
            }

            if (clearAllButtonViewController != null)
            {
                clearAllButtonViewController.Click -= ClearAllButtonViewController_Click;
                clearAllButtonViewController.Dispose();
            }

            if (filterViewController != null)
            {
                filterViewController.AplyFiltration -= FilterViewController_AplyFiltration;
                filterViewController.Dispose();
            }

            if (settingsButtonViewController != null)
            {
                settingsButtonViewController.Click -= SettingsButtonViewController_Click;
                settingsButtonViewController.Dispose();
            }

            ClearNotificationControllers();

            base.Dispose();
        }

        /// <summary>
        /// Each queued message is sent on its own. A failure is logged and the loop continues, so
        /// one bad send does not block the rest. If a messenger is null, its dequeued messages are
        /// dropped.
        /// </summary>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            while (dealTicketsToTelegram?.TryDequeue(out MessengerMessage message) == true)
            {
                try
                {
                    Core.Instance.Messengers.Telegram?.SendMessage(message, CancellationToken.None);
                }
                catch(Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            }

            while (dealTicketsToEmail?.TryDequeue(out MessengerMessage message) == true)
            {
                try
                {
                    Core.Instance.Messengers.Email?.SendMessage(message, CancellationToken.None);
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            }
        }
        #endregion

        #region Private methods
        /// <summary>
        /// Disposes every controller, then empties the container so no stale markup is left.
        /// </summary>
        private void ClearNotificationControllers()
        {
            foreach (var viewController in currentDealTicketViewControllers)
            {
                viewController.Dispose();
            }
            currentDealTicketViewControllers.Clear();
            Window.Browser.UpdateHtml("deal-tickets-container", HtmlAction.SetContent, string.Empty);
        }

        /// <summary>
        /// Chooses one of three states. If any item is unread, the empty screen is hidden and "read
        /// all" is shown. If all items are read, "clear all" is shown enabled. If there are no
        /// items, the empty screen is shown and "clear all" is visible but disabled.
        /// </summary>
        private void UpdateEmptyState()
        {
            if (notifications.Any(x => x.State == DealTicketState.Unread))
            {
                Window.Browser.UpdateHtml("empty-screen", HtmlAction.Details, $"none");
                readAllButtonViewController.Visible = true;
                clearAllButtonViewController.Visible = false;
            }
            else
                if (notifications.Any())
                {
                Window.Browser.UpdateHtml("empty-screen", HtmlAction.Details, $"none");
                readAllButtonViewController.Visible = false;
                clearAllButtonViewController.Visible = true;
                clearAllButtonViewController.Enabled = true;
            }
            else
            {
                Window.Browser.UpdateHtml("empty-screen", HtmlAction.Show, $"none");
                readAllButtonViewController.Visible = false;
                clearAllButtonViewController.Visible = true;
                clearAllButtonViewController.Enabled = false;
            }
        }

        private void PopulateNotificationControllers()
        {
            // An empty selection means no filter, so every notification is shown.
            var selectedCategories = filterViewController.FilteredCategories;

            foreach (var notification in notifications)
            {
                if (!selectedCategories.Any() || selectedCategories.Contains(notification.CategoryId))
                {
                    var controller = new NotificationViewController(Window.Browser, notification, OnNotificationRemove);
                    controller.Initialize();
                    controller.Populate();
                    currentDealTicketViewControllers.Add(controller);
                }
            }
        }

        /// <summary>
        /// Callback given to each controller. It removes the item from the model list, the page and
        /// the controller list before disposing the controller, then refreshes the button state.
        /// </summary>
        private void OnNotificationRemove(NotificationViewModel notification, NotificationViewController viewController)
        {
            notifications.Remove(notification);
            Window.Browser.UpdateHtml(viewController.ElementId, HtmlAction.Remove, string.Empty);
            this.currentDealTicketViewControllers.Remove(viewController);
            viewController.Dispose();
            UpdateEmptyState();
        }

        /// <summary>
        /// Picks the enabled custom category with the lowest SortIndex that accepts the ticket. If
        /// categories with SortIndex 2 and 1 both match, the one with 1 wins. With no match the
        /// default category is used. With no default, or with ShowInNotificationCenter off, the
        /// ticket is dropped before messengers, sound or storage.
        /// </summary>
        private void Instance_DealTicketReceived(DealTicket dealTicket)
        {
            if (!NotificationsManager.EnableNotifications)
                return;

            var category = NotificationsManager.CustomCategories
                .Where(x => x.Enable)
                .OrderBy(x => x.SortIndex)
                .FirstOrDefault(c => c.IsCategoryForNotification(dealTicket));

            var notificationCategory = (NotificationCategoryBase)category ?? NotificationsManager.DefaultCategory;

            if (notificationCategory == null)
                return;

            if (!notificationCategory.ShowInNotificationCenter)
                return;

            if (notificationCategory.SendToTelegram)
            {
                dealTicketsToTelegram.Enqueue(new MessengerMessage()
                {
                    Title = dealTicket.Header,
                    Text = dealTicket.Description,
                });
            }

            if (notificationCategory.SendToEmail)
            {
                dealTicketsToEmail.Enqueue(new MessengerMessage()
                {
                    Title = dealTicket.Header,
                    Text = dealTicket.Description,
                });
            }

            // Sound plays only while popups are on. A relative path is resolved under the sounds
            // folder.
            if (notificationCategory.PlaySound && NotificationsManager.ShowPopup)
            {
                Application.Instance.SendCommand(new ApplicationCommandPlaySound()
                {
                    SoundPath = Path.IsPathRooted(notificationCategory.SoundPath)
                        ? notificationCategory.SoundPath
                        : Path.Combine(FilesHelper.SoundsFolder, notificationCategory.SoundPath)
                });
            }

            var viewModel = new NotificationViewModel()
            {
                Title = dealTicket.Header,
                Message = dealTicket.Description,
                Time = dealTicket.CreationTime,
                AccentColour = notificationCategory.AccentColor,
                CategoryName = notificationCategory.Name,
                State = DealTicketState.Unread,
                CategoryId = category?.Id,
                DealTicket = dealTicket,
            };
            notifications.Add(viewModel);

            // While hidden, the notification is kept in the collection but not rendered.
            if (!cacheVisible)
                return;

            var viewController = new NotificationViewController(Window.Browser, viewModel, OnNotificationRemove);
            viewController.Initialize();
            viewController.Populate();
            currentDealTicketViewControllers.Add(viewController);
            UpdateEmptyState();
        }

        /// <summary>
        /// Only trading requests that have a trading result become deal tickets. Pushed tickets
        /// come back through DealTicketReceived.
        /// </summary>
        private void Instance_NewPerformedRequest(object sender, PerformedRequestEventArgs e)
        {
            if (e.RequestParameters is not TradingRequestParameters requestParameters)
                return;

            if (e.RequestResult is not TradingOperationResult operationResult)
                return;

            Core.Instance.PushDealTicket(new DealTicketTradingOperationResult(requestParameters, operationResult));
        }

        /// <summary>
        /// Non-trading requests are ignored.
        /// </summary>
        private void Instance_NewRequest(object sender, RequestEventArgs args)
        {
            if (args.RequestParameters is not TradingRequestParameters requestParameters)
                return;

            Core.Instance.PushDealTicket(new DealTicketTradingRequestParameters(requestParameters));
        }

        private void Instance_OrdersHistoryAdded(OrderHistory obj)
        {
            Core.Instance.PushDealTicket(new DealTicketOrderHistory(obj));
        }

        /// <summary>
        /// Signals with no connection or a connection that is not connected are ignored.
        /// </summary>
        private void Instance_TradingSignalUpdate(object sender, TradingSignalEventArgs e)
        {
            var connection = e.TradingSignal.Connection;
            if (connection != null && connection.State == ConnectionState.Connected)
            {
                Core.Instance.PushDealTicket(new DealTicketTradingSignal(e.TradingSignal));
            }
        }

        private void ShowPopupButtonViewController_Click(object sender, EventArgs e)
        {
            // Checked means popups off, so the stored flag is the inverse of the toggle.
            NotificationsManager.ShowPopup = !showPopupButtonViewController.Checked;
        }

        /// <summary>
        /// Marks only rendered controllers, so notifications hidden by the filter keep their unread
        /// state. Errors are logged, not thrown.
        /// </summary>
        private void ReadAllButtonViewController_Click(object sender, EventArgs e)
        {
            try
            {
                foreach (var controller in this.currentDealTicketViewControllers)
                {
                    controller.MarkAsRead();
                }
                UpdateEmptyState();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Models are cleared before the controllers so the empty-state check sees an empty
        /// collection.
        /// </summary>
        private void ClearAllButtonViewController_Click(object sender, EventArgs e)
        {
            notifications.Clear();
            ClearNotificationControllers();
            UpdateEmptyState();
        }

        /// <summary>
        /// Stores the new filter for the next settings save and rebuilds the list. The button state
        /// is not refreshed here.
        /// </summary>
        private void FilterViewController_AplyFiltration()
        {
            filteredCategoriesForSave = filterViewController.FilteredCategories;
            ClearNotificationControllers();
            PopulateNotificationControllers();
        }

        /// <summary>
        /// Opens the settings screen with the manager as the object being customised, starting on
        /// the "Filter" section.
        /// </summary>
        private void SettingsButtonViewController_Click(object sender, EventArgs e)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "SettingsScreenPlugin",
                Marker = ID,
                Owner = this,
                Parameters = new PluginParameters("ICUSTOMIZABLE", NotificationsManager)
                    .Add("TITLE", $"{PluginInfo.LocalizedTitle} settings")
                    .Add("PARAMETER", "Filter")
            });
        }

        /// <summary>
        /// When the window hides after more than one second of being shown, everything is marked
        /// read. For example, showing it and hiding it within 0.5 s keeps items unread. If the
        /// window was never shown, the time is still DateTime's default, so the gap is large.
        /// PopupClose is raised on every hide.
        /// </summary>
        private void Window_VisibleChangedNative(INativeWindow obj)
        {
            NotificationCenterPluginVisible = Window.IsVisibleNative;

            cacheVisible = Window.IsVisibleNative;

            if (cacheVisible)
            {
                windowDisplayedTime = DateTime.UtcNow;
            }
            else
            {
                if ((DateTime.UtcNow - windowDisplayedTime).TotalSeconds > 1)
                {
                    ReadAllButtonViewController_Click(null, null);
                }

                RizeEvent("PopupClose");
            }
        }
        #endregion
    }
}
