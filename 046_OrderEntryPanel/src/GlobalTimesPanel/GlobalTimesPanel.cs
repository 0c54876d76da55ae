/*
 * Hosts a trading-platform panel that shows a set of clocks in an embedded browser view and lets
 * the user add, edit, clone, remove and reorder them. Clock data lives in a ClockManager whose
 * add, update and remove events are wired to a ClockViewer, and the viewer's own events are turned
 * here into script calls such as CreateClock, UpdateClock and RemoveClock on the page. Layout and
 * colour choices come from a ClocksContainerSettingsManager, whose change event rebuilds the CSS
 * class of the clocks container and pushes the style type and time format down to every clock.
 * Panel settings persist the toolbar flag, one group per clock and the container settings, and
 * restoring them rebuilds the clocks through ClockSettingsManager instances. Initialize must run
 * before anything else, because it creates every manager, view controller and subscription the
 * other members use.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Dynamic;
using System.Linq;
using System.Text.Json;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace GlobalTimesPanel
{
    /// <summary>
    /// Each field and subscription is created in Initialize rather than in the constructor, so the
    /// settings setter, the handlers and Dispose all expect Initialize to have run first.
    /// </summary>
    public sealed class GlobalTimesPanel : Plugin
    {
        private const string CLOCKSCOUNT_CONTAINER_ELEMENT_ID = "clockscont";
        private const string TOOLBARWRAPPER_ELEMENT_ID = "toolbarwrapper";
        private const string NOTFOUND_DIV_ELEMENT_ID = "notfound";

        private const string CLOCKSCOUNT_DEFAULT_CLASS = "clocksContainer";
        private const string CLOCKSCOUNT_SEPARATE_CLASS = "separate";
        private const string CLOCKSCOUNT_ABOVE_CLASS = "";
        private const string CLOCKSCOUNT_DIGITALINLINE_CLASS = "digitalInline";
        private const string CLOCKSCOUNT_LABELBELOW_CLASS = "labelBelow";
        private const string CLOCKSCOUNT_AUTO_NEW_LINE_CLASS = "breakline";
        private const string CLOCKSCOUNT_LEFT_CLASS = "";
        private const string CLOCKSCOUNT_CENTER_CLASS = "alignCenter";
        private const string CLOCKSCOUNT_RIGHT_CLASS = "alignRight";

        /// <summary>
        /// Reads and writes a member accessed through the ClocksContainerSettingsManager type name,
        /// so the value belongs to the type and is shared by every open panel of this kind rather
        /// than stored per instance.
        /// </summary>
        public override bool UseCloseConfirmation
        {
            get => ClocksContainerSettingsManager.ShowConfirmationOnClosePanel;
            set => ClocksContainerSettingsManager.ShowConfirmationOnClosePanel = value;
        }

        /// <summary>
        /// The getter appends three hidden entries to the base settings, so they are saved and
        /// restored with the panel but never appear in the settings screen; the setter reads the
        /// same three keys back by name, so the names must match in both directions.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;

                List<SettingItem> clockSettings = [];
                // Each clock is wrapped in a throwaway ClockSettingsManager only to produce its
                // setting items; unlike GetSettingsManager, no change handler is attached here.
                foreach (Clock clock in clockManager.Clocks)
                {
                    IList<SettingItem> clockListItems = new ClockSettingsManager(clock).Settings;
                    clockSettings.Add(new SettingItemGroup("clock", clockListItems));
                }

                settings.Add(new SettingItemBoolean("isToolbarShowed", isTooolbarShowed)
                {
                    VisibilityMode = VisibilityMode.Hidden,
                });
                settings.Add(new SettingItemGroup("clockList", clockSettings)
                {
                    VisibilityMode = VisibilityMode.Hidden,
                });
                settings.Add(new SettingItemGroup("containerSettings", clockContainerSettingsManager.Settings)
                {
                    VisibilityMode = VisibilityMode.Hidden,
                });

                return settings;
            }
            set
            {
                // Applies the restored values in a fixed order: close confirmation, then container
                // settings, then clocks, then the toolbar flag, and only then the base settings.
                SettingsHolder holder = new(value);

                // The close-confirmation value is only taken when the user changed it, so values
                // arriving for any other reason leave the shared flag as it is.
                if (holder.TryGetValue("ShowConfirmationOnClosePanel", out SettingItem showConfirmationOnClosePanelSetting)
                    && showConfirmationOnClosePanelSetting.ValueChangingReason is SettingItemValueChangingReason.User)
                        UseCloseConfirmation = (bool)showConfirmationOnClosePanelSetting.Value;

                // Container settings are applied before the clocks are rebuilt; their change
                // handler may then update the cached style type and time format.
                if (holder.TryGetValue("containerSettings", out SettingItem containerSettingsSetting))
                {
                    if (containerSettingsSetting.Value is List<SettingItem> containerSettings)
                        clockContainerSettingsManager.Settings = containerSettings;
                }

                if (holder.TryGetValue("clockList", out SettingItem clockSettings))
                {
                    if(clockSettings.Value is List<SettingItem> clockListSettings)
                    {
                        foreach (var clockSetting in clockListSettings)
                        {
                            // Each saved clock group is applied to a fresh default Clock through
                            // its settings manager before being added, so any value missing from
                            // the group keeps the Clock default; a group whose value is not a
                            // List<SettingItem> throws InvalidCastException at the cast.
                            ClockSettingsManager clockSettingsManager = new(new Clock());
                            clockSettingsManager.Settings = (List<SettingItem>)clockSetting.Value;
                            clockManager.AddNewClock(clockSettingsManager.Clock);
                            // Runs the same UI switch the viewer's added event runs, once per
                            // restored clock, so a restored non-empty list leaves the page in the
                            // has-clocks state.
                            SkipNoClockView();
                        }
                    }
                }

                // ShowHideToolbar toggles rather than sets, so this works only because the toolbar
                // flag starts as true; a saved false flips it once to hidden, and a saved true
                // needs no call.
                if(holder.TryGetValue("isToolbarShowed", out SettingItem isToolbarShowedSetting))
                {
                    if ((bool)isToolbarShowedSetting.Value is false)
                        ShowHideToolbar();
                }

                base.Settings = value;
            }
        }

        public static PluginInfo GetInfo()
        {
            return new()
            {
                Name = "GlobalTimesPanel",
                Title = loc.key("Global Times"),
                Group = PluginGroup.Panel,
                ShortName = "GT",
                AllowSettings = true,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowFullScreenButton = false
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "ALLOW_MANUAL_CREATION", true }
                }
            };
        }

        /// <summary>
        /// Ignores the group and object passed in and always opens the View group for the container
        /// settings manager, so every caller, including the toolbar button and context menu, lands
        /// on the same screen.
        /// </summary>
        protected override void ShowPanelSettings(string group = "View", ICustomizable customizable = null)
        {
            base.ShowPanelSettings("View", clockContainerSettingsManager);
        }

        /// <summary>
        /// Two unit widths by one and a half unit heights; Convert.ToInt32 rounds half to even, so
        /// a unit height of 101 gives 151.5 and becomes 152.
        /// </summary>
        public override Size DefaultSize => new Size(UnitSize.Width * 2, Convert.ToInt32(UnitSize.Height * 1.5));

        public override void Initialize()
        {
            base.Initialize();

            clockManager = new();
            clockViewer = new();
            clockContainerSettingsManager = new();
            // Caches the starting style type and time format so ClocksContainer_OnUpdate can tell
            // whether either actually changed before touching every clock.
            currentClockStyleType = clockContainerSettingsManager.ClockStyleType;
            currentTimeFormat = clockContainerSettingsManager.TimeFormat;

            // Registers a handler for right-clicks on the main element and one for the custom
            // onItemContextMenu event on the clocks container; the script call asks the page to
            // raise that custom event, which OnClockPanelClick reads as an object carrying
            // panelId.
            Window.Browser.AddEventHandler("main", "oncontextmenu", OnMainContextMenuClick, true);
            Window.Browser.AddEventHandler(CLOCKSCOUNT_CONTAINER_ELEMENT_ID, "onItemContextMenu", OnClockPanelClick, true);
            Window.Browser.UpdateHtml("", HtmlAction.Script, "Subscribe('clockscont', 'onItemContextMenu')");

            addClockButtonVC = new(Window.Browser, "addclock");
            addClockButtonVC.Initialize();
            addClockButtonVC.Click += AddClockButtonViewController_Click;
            // Only the toolbar add-clock button is populated here; the other three controllers are
            // initialized and given click handlers.
            addClockButtonVC.Populate();

            priorityButtonVC = new(Window.Browser, "priority");
            priorityButtonVC.Initialize();
            priorityButtonVC.Click += PriorityButtonViewController_Click;

            settingsButtonVC = new(Window.Browser, "settings");
            settingsButtonVC.Initialize();
            settingsButtonVC.Click += SettingsButtonViewController_Click;

            addClockButtonOnNotFoundVC = new(Window.Browser, "clocksetting_screen_onNF");
            addClockButtonOnNotFoundVC.Initialize();
            addClockButtonOnNotFoundVC.Click += AddClockButtonViewController_Click;

            clockContainerSettingsManager.OnClockContainerSettingsChanged += ClocksContainer_OnUpdate;
            clockViewer.OnAdded += ClockViewer_OnAdded;
            clockViewer.OnUpdated += ClockViewer_OnUpdated;
            clockViewer.OnRemoved += ClockViewer_OnRemoved;
            // Links the managers into a chain: a change in ClockManager reaches ClockViewer, whose
            // events reach the ClockViewer_ handlers below that update the page. Removal has a
            // second subscriber that checks whether the list became empty.
            clockManager.OnClockAdded += clockViewer.CreateViewPanel;
            clockManager.OnClockUpdated += clockViewer.UpdateViewPanel;
            clockManager.OnClockRemoved += clockViewer.RemoveViewPanel;
            clockManager.OnClockRemoved += ClockManager_OnRemoved; 
            // The panel starts with no clocks, so the empty-state view is shown until the first
            // clock is added or restored.
            ShowNoClockView();
        }

        /// <summary>
        /// Called whenever container settings change, and rebuilds the container's full class list
        /// each time instead of toggling single classes.
        /// </summary>
        private void ClocksContainer_OnUpdate(ClocksContainerSettingsManager manager)
        {
            // Style type and time format are pushed to the clocks only when they differ from the
            // cached values, which avoids updating every clock on unrelated changes such as a
            // colour change.
            if(clockContainerSettingsManager.ClockStyleType != currentClockStyleType)
            {
                currentClockStyleType = clockContainerSettingsManager.ClockStyleType;
                clockManager.ChangeClocksStyleType(currentClockStyleType);
            }

            if(clockContainerSettingsManager.TimeFormat != currentTimeFormat)
            {
                currentTimeFormat = clockContainerSettingsManager.TimeFormat;
                clockManager.ChangeTimeFormat(currentTimeFormat);
            }

            // Builds a space-separated class list. For example, separated items, auto new line,
            // Center and Below give "clocksContainer separate breakline alignCenter labelBelow".
            string htmlClass = CLOCKSCOUNT_DEFAULT_CLASS + " ";
            if (manager.IsItemsContainmentSeparated)
            {
                htmlClass += CLOCKSCOUNT_SEPARATE_CLASS + " ";
                Window.Browser.UpdateHtml(CLOCKSCOUNT_CONTAINER_ELEMENT_ID, HtmlAction.BackgroundColor, manager.ContainerColor.ColorToRGBAForCSS());
                Window.Browser.UpdateHtml(CLOCKSCOUNT_CONTAINER_ELEMENT_ID, HtmlAction.BackgroundColor, Application.Instance.Themes.SelectedTheme.WindowInternalBorderColor.ColorToRGBAForCSS());
                // The container colour is also passed to the page script as an RGBA CSS string
                // inside a quoted argument.
                Window.Browser.UpdateHtml("", HtmlAction.Script, "UpdateClocksContainerColor('"+ manager.ContainerColor.ColorToRGBAForCSS()+ "')");
            }
            else
            {
                Window.Browser.UpdateHtml(CLOCKSCOUNT_CONTAINER_ELEMENT_ID, HtmlAction.BackgroundColor, manager.ContainerColor.ColorToRGBAForCSS());
                Window.Browser.UpdateHtml("", HtmlAction.Script, "UpdateClocksContainerColor('" + manager.ContainerColor.ColorToRGBAForCSS() + "')");
            }

            if (manager.IsItemsOverflowAutoNewLine)
                htmlClass += CLOCKSCOUNT_AUTO_NEW_LINE_CLASS + " ";

            switch (manager.NativeAlignment)
            {
                case NativeAlignment.Left:
                    htmlClass += CLOCKSCOUNT_LEFT_CLASS + " ";
                    break;
                case NativeAlignment.Center:
                    htmlClass += CLOCKSCOUNT_CENTER_CLASS + " ";
                    break;
                case NativeAlignment.Right:
                    htmlClass += CLOCKSCOUNT_RIGHT_CLASS + " ";
                    break;
            }

            switch (manager.ItemLabelPlacment)
            {
                case ItemLabelPlacment.Above:
                    htmlClass += CLOCKSCOUNT_ABOVE_CLASS;
                    break;
                case ItemLabelPlacment.Below:
                    htmlClass += CLOCKSCOUNT_LABELBELOW_CLASS;
                    break;
                case ItemLabelPlacment.Inline:
                    htmlClass += CLOCKSCOUNT_DIGITALINLINE_CLASS;
                    break;
            }

            Window.Browser.UpdateHtml(CLOCKSCOUNT_CONTAINER_ELEMENT_ID, HtmlAction.Class, htmlClass);
        }

        /// <summary>
        /// Removal can leave the list empty, for example after the last clock is removed or while
        /// the priority callback clears the list, and then the empty-state view is shown again.
        /// </summary>
        private void ClockManager_OnRemoved(string id)
        {
            if(clockManager.IsEmpty())
            {
                ShowNoClockView(); 
            }
        }

        /// <summary>
        /// Shared by the toolbar button and the empty-state button: a new clock takes the current
        /// container style and time format, is added first so it shows at once, and then its
        /// settings screen opens with a handler that sends later edits back to the manager.
        /// </summary>
        private void AddClockButtonViewController_Click(object? sender, EventArgs args)
        {
            Clock clock = new Clock(currentClockStyleType, currentTimeFormat);
            clockManager.AddNewClock(clock);
            ClockSettingsManager clockSettingsManager = GetSettingsManager(clock);
            ShowClockSettings(clockSettingsManager); 
        }

        private void PriorityButtonViewController_Click(object? sender, EventArgs args)
        {
            ShowPriorityManager();
        }

        private void SettingsButtonViewController_Click(object? sender, EventArgs args)
        {
            ShowPanelSettings(); 
        }

        /// <summary>
        /// Builds the panel-wide context menu and hands it to the platform's ContextMenuPlugin; the
        /// element id and arguments are not used.
        /// </summary>
        private void OnMainContextMenuClick(string elementId, object? args)
        {
            NativeContextMenu contextMenu = new NativeContextMenu()
            {
                Items = new()
                {
                    new NativeMenuItem()
                    {
                        Text = loc._("Add clock"),
                        Action = (item) =>
                        {
                            // Same steps as AddClockButtonViewController_Click: add with the
                            // current style and format, then open its settings.
                            Clock clock = new Clock(currentClockStyleType, currentTimeFormat);
                            clockManager.AddNewClock(clock);
                            ClockSettingsManager clockSettingsManager = GetSettingsManager(clock);
                            ShowClockSettings(clockSettingsManager);
                            return;
                        },
                    },
                    new NativeMenuItem()
                    {
                        Text = loc._("Priority manager"),
                        Action = (item) =>
                        {
                            ShowPriorityManager();
                            return;
                        }
                    },
                    new NativeMenuItem()
                    {
                        Text = loc._("Show/hide toolbar"),
                        Action = (item) =>
                        {
                            ShowHideToolbar();
                            return;
                        }
                    },
                    new NativeMenuItem()
                    {
                        Text = loc._("Settings"),
                        Action = (item) =>
                        {
                            ShowPanelSettings(); 
                            return;
                        }
                    }
                }
            };

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters("PARAMETER", contextMenu)
            });
        }

        /// <summary>
        /// Only handles arguments delivered as an ExpandoObject; anything else is ignored. The
        /// panelId read from it is captured by all three menu actions, so each acts on the clock
        /// that was right-clicked.
        /// </summary>
        private void OnClockPanelClick(string elementId, object? args)
        {
            if(args is not ExpandoObject embededArgs) 
                return;

            dynamic dynArgs = embededArgs;
            string panelId = dynArgs.panelId;
            NativeContextMenu contextMenu = new NativeContextMenu()
            {
                Items = new()
                {
                    new NativeMenuItem()
                    {
                        Text = loc._("Edit clock"),
                        Action = (item) =>
                        {
                            ClockSettingsManager clockSettingsManager = GetSettingsManager(clockManager.GetClock(panelId));
                            ShowClockSettings(clockSettingsManager);
                            return;
                        },
                    },
                    new NativeMenuItem()
                    {
                        Text = loc._("Clone clock"),
                        Action = (item) =>
                        {
                            // The clone is added as its own clock and its settings screen opens at
                            // once, so the user edits the copy and the source stays unchanged.
                            Clock clone = clockManager.GetCloneById(panelId);
                            clockManager.AddNewClock(clone);
                            ClockSettingsManager clockSettingsManager = GetSettingsManager(clone);
                            ShowClockSettings(clockSettingsManager);
                            return;
                        }
                    },
                    new NativeMenuItem()
                    {
                        Text = loc._("Remove clock"),
                        Action = (item) =>
                        {
                            // Removal flows through ClockManager's event to the viewer and to
                            // ClockManager_OnRemoved, which restores the empty-state view if this
                            // was the last clock.
                            clockManager.RemoveById(panelId);
                            return;
                        }
                    }
                }
            };

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "ContextMenuPlugin",
                Parameters = new PluginParameters("PARAMETER", contextMenu)
            });
        }

        /// <summary>
        /// Fired by the viewer after a clock is added: leaves the empty-state view, then sends the
        /// clock view to the page script as JSON inside a quoted argument.
        /// </summary>
        private void ClockViewer_OnAdded(ClockView clock)
        {
            SkipNoClockView();
            Window.Browser.UpdateHtml("", HtmlAction.Script, "CreateClock('" + JsonSerializer.Serialize(clock) + "')");
        }

        private void ClockViewer_OnUpdated(ClockView clock)
        {
            Window.Browser.UpdateHtml("", HtmlAction.Script, "UpdateClock('" + JsonSerializer.Serialize(clock) + "')");
        }

        /// <summary>
        /// Only the id is sent, so the page script removes the element by id.
        /// </summary>
        private void ClockViewer_OnRemoved(string clockId)
        {
            Window.Browser.UpdateHtml("", HtmlAction.Script, "RemoveClock('" + clockId.ToString() + "')");
        }

        /// <summary>
        /// Opens the platform settings screen for one clock, marked with that clock's id and titled
        /// with the localized manager title.
        /// </summary>
        private void ShowClockSettings(ClockSettingsManager clockSettingsManager)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "SettingsScreenPlugin",
                Marker = clockSettingsManager.Clock.Id,
                Parameters = new PluginParameters("ICUSTOMIZABLE", clockSettingsManager).Add("TITLE", loc._(clockSettingsManager.Title))
            });
        }

        private void ShowPriorityManager()
        {
            // A null output ends the callback with the clocks unchanged. Otherwise every clock is
            // removed and the returned clocks are added back in the order given, which is how the
            // new priority order is applied; the removal can briefly show the empty-state view
            // before the first add hides it again.
            Action<IEnumerable<IVisualPriority>> callback = (IEnumerable<IVisualPriority>? output) =>
            {
                if (output is null)
                    return;
                var clocks = output.Cast<Clock>().ToList();
                clockManager.RemoveAll();
                clocks.ForEach(c => clockManager.AddNewClock(c));
            };

            // The priority plugin gets clones, so reordering or editing there leaves the live
            // clocks untouched until the callback replaces them.
            List<Clock> clonedClocks = new(clockManager.Clocks.Count);
            clockManager.Clocks.ForEach(clock => clonedClocks.Add((Clock)clock.Clone()));

            PluginParameters parameters = new PluginParameters().Add("CALLBACK", callback).Add("PARAMETER", clonedClocks);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "PriorityPlugin",
                Marker = ID,
                Owner = this,
                Parameters = parameters,
            });
        }

        /// <summary>
        /// Every settings screen opened by this panel gets a manager built here, so its changes
        /// reach UpdateClock and, through ClockManager, the page.
        /// </summary>
        private ClockSettingsManager GetSettingsManager(Clock clock)
        {
            ClockSettingsManager clockSettingsManager = new(clock);
            clockSettingsManager.ClockSettingsChanged += UpdateClock;
            return clockSettingsManager;
        }

        /// <summary>
        /// Passes the edited clock to ClockManager.Update, which raises the updated event that ends
        /// in an UpdateClock script call.
        /// </summary>
        private void UpdateClock(ClockSettingsManager manager)
        {
            Clock newClock = manager.Clock;
            clockManager.Update(newClock);
        }

        /// <summary>
        /// Holds the toolbar state that is persisted in Settings; it starts true, and the restore
        /// logic relies on that.
        /// </summary>
        private bool isTooolbarShowed = true;
        private void ShowHideToolbar()
        {
            isTooolbarShowed = !isTooolbarShowed;
            var html = isTooolbarShowed ? HtmlAction.Show : HtmlAction.Hide;
            // Applies the show or hide action with the withToolbar value to the panel element.
            Window.Browser.UpdateHtml("panel", html, "withToolbar");
        }

        /// <summary>
        /// Enables the add button inside the empty-state area; this runs at startup and when the
        /// last clock is removed.
        /// </summary>
        private void ShowNoClockView()
        {
            addClockButtonOnNotFoundVC.Enabled = true;
            Window.Browser.UpdateHtml(NOTFOUND_DIV_ELEMENT_ID, HtmlAction.Hide, "none");
        }

        /// <summary>
        /// Disables the empty-state add button and sets the toolbar wrapper's opacity to inherit;
        /// it runs on every clock addition, so repeated calls must be harmless.
        /// </summary>
        private void SkipNoClockView()
        {
            addClockButtonOnNotFoundVC.Enabled = false;
            Window.Browser.UpdateHtml(NOTFOUND_DIV_ELEMENT_ID, HtmlAction.Show, "none");
            Window.Browser.UpdateHtml(TOOLBARWRAPPER_ELEMENT_ID, HtmlAction.Opacity, "inherit");
        }

        private ClockStyleType currentClockStyleType;
        private TimeFormat currentTimeFormat;
        private ClockManager clockManager;
        private ClockViewer clockViewer;
        private ClocksContainerSettingsManager clockContainerSettingsManager;
        
        private ButtonViewController addClockButtonVC;
        private ButtonViewController settingsButtonVC;
        private ButtonViewController priorityButtonVC;
        private ButtonViewController addClockButtonOnNotFoundVC;

        /// <summary>
        /// The timer can fire before Initialize assigns clockManager, hence the null-conditional
        /// call; each tick lets the manager refresh its clocks.
        /// </summary>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            clockManager?.OnTimerTick();
        }

        /// <summary>
        /// Undoes, handler by handler, the subscriptions made in Initialize before disposing the
        /// view controllers' base, so no event from the managers or controllers reaches a disposed
        /// panel.
        /// </summary>
        public override void Dispose()
        {
            addClockButtonVC.Click -= AddClockButtonViewController_Click;
            priorityButtonVC.Click -= PriorityButtonViewController_Click;
            settingsButtonVC.Click -= SettingsButtonViewController_Click;
            addClockButtonOnNotFoundVC.Click -= AddClockButtonViewController_Click;

            addClockButtonVC.Dispose();
            priorityButtonVC.Dispose();
            settingsButtonVC.Dispose();
            addClockButtonOnNotFoundVC.Dispose();

            clockContainerSettingsManager.OnClockContainerSettingsChanged -= ClocksContainer_OnUpdate;
            clockViewer.OnAdded -= ClockViewer_OnAdded;
            clockViewer.OnUpdated -= ClockViewer_OnUpdated;
            clockViewer.OnRemoved -= ClockViewer_OnRemoved;
            clockManager.OnClockAdded -= clockViewer.CreateViewPanel;
            clockManager.OnClockUpdated -= clockViewer.UpdateViewPanel;
            clockManager.OnClockRemoved -= clockViewer.RemoveViewPanel;
            clockManager.OnClockRemoved -= ClockManager_OnRemoved;
            base.Dispose();
        }
    }
}
