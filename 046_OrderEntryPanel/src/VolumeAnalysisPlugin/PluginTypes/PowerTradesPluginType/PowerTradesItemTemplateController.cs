/*
 * Binds one power-trades settings item to an HTML list element made of a visibility checkbox, a
 * templates button and two numeric fields for total volume and time interval. OnInitialize creates
 * each child view controller from the element id plus a suffix from ID, seeds it from the settings
 * and subscribes both to the controls and to the settings' update event, so edits move in both
 * directions. Numeric edits are written back by replacing Settings with a group that holds only
 * the changed item. A visibility edit is not applied here; it is raised as OnVisibilityChanged
 * with the item's index.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.SessionVolumeProfileRenderer;

namespace VolumeAnalysisPlugin.PluginTypes.PowerTradesPluginType
{
    class PowerTradesItemTemplateController : TemplateViewController
    {
        /// <summary>
        /// Carries renderSettings.Index, and is raised only when the checkbox state differs from
        /// the current Enabled value.
        /// </summary>
        internal event Action<int> OnVisibilityChanged;

        /// <summary>
        /// Template name handed to the base controller to build this row's markup under parentId.
        /// </summary>
        private const string TEMPLATE_ITEM = "power_trades_list_element";

        private readonly PowerTradesRendererItemSettings renderSettings;
        private readonly IHTMLNativeControl browser;

        private CheckBoxViewController visibleCheckBox;
        private ButtonViewController templatesButton;
        private NumericViewController volumeController;
        private NumericViewController timeIntervalController;

        /// <summary>
        /// Only stores references; the child controllers stay null until OnInitialize runs, which
        /// is why Dispose reaches them through null-conditional calls.
        /// </summary>
        public PowerTradesItemTemplateController(PowerTradesRendererItemSettings renderSettings, IHTMLNativeControl browser, string parentId) : base(browser, TEMPLATE_ITEM, parentId)
        {
            this.renderSettings = renderSettings;
            this.browser = browser;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // Keeps the controls in step when the settings change elsewhere; the subscription is
            // removed in Dispose, not in UnsubscribeEvents.
            this.renderSettings.OnPowerTradesSettingsUpdated += this.RenderSettings_OnPowerTradesSettingsUpdated;

            // Child ids join the row's ElementId and an ID suffix with a colon, so an ElementId of
            // "row1" gives "row1:visible".
            visibleCheckBox = new CheckBoxViewController(browser, ElementId + ":" + ID.VISIBLE);
            visibleCheckBox.Initialize();
            visibleCheckBox.ValueChanged += Visible_ValueChanged;
            // The handler is attached before Checked is seeded; if that assignment raises
            // ValueChanged, the guard in Visible_ValueChanged returns because both values already
            // match.
            visibleCheckBox.Checked = renderSettings.Enabled;
            visibleCheckBox.Label = renderSettings.Name;

            templatesButton = new ButtonViewController(browser, ElementId + ":" + ID.TEMPLATE);
            templatesButton.Initialize();
            templatesButton.Populate();
            templatesButton.Click += TemplatesButtonController_Clicked;

            volumeController = new NumericViewController(browser, ElementId + ":" + ID.TOTAL_VOLUME);
            volumeController.Initialize();
            // Volume steps by 0.001 with three decimals and cannot go below 0.001; the stored
            // double is converted to decimal for display.
            volumeController.Increment = 0.001m;
            volumeController.DecimalPlaces = 3;
            volumeController.Minimum = 0.001m;
            volumeController.Value = (decimal)renderSettings.TotalVolume;
            volumeController.ValueChanged += VolumeValueNumericController_ValueChanged;

            timeIntervalController = new NumericViewController(browser, ElementId + ":" + ID.TIME_INTERVAL);
            timeIntervalController.Initialize();
            // Time interval uses a coarser grid: steps of 0.01, two decimals and a minimum of
            // 0.01.
            timeIntervalController.Increment = 0.01m;
            timeIntervalController.DecimalPlaces = 2;
            timeIntervalController.Minimum = 0.01m;
            timeIntervalController.Value = (decimal)renderSettings.TimeInterval;
            timeIntervalController.ValueChanged += TimeIntervalValueNumericController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            // The checkbox is populated here, while the templates button was already populated
            // during initialization.
            visibleCheckBox.Populate();
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            visibleCheckBox.ValueChanged -= Visible_ValueChanged;
            volumeController.ValueChanged -= VolumeValueNumericController_ValueChanged;
            timeIntervalController.ValueChanged -= TimeIntervalValueNumericController_ValueChanged;
            templatesButton.Click -= TemplatesButtonController_Clicked;
        }

        public override void Dispose()
        {
            base.Dispose();
            this.renderSettings.OnPowerTradesSettingsUpdated -= this.RenderSettings_OnPowerTradesSettingsUpdated;
            visibleCheckBox?.Dispose();
            templatesButton?.Dispose();
            volumeController?.Dispose();
            timeIntervalController?.Dispose();
        }

        /// <summary>
        /// Copies Enabled, TimeInterval and TotalVolume back into the controls; the checkbox label
        /// set from Name is not refreshed here.
        /// </summary>
        private void RenderSettings_OnPowerTradesSettingsUpdated()
        {
            visibleCheckBox.Checked = this.renderSettings.Enabled;
            timeIntervalController.Value = (decimal)this.renderSettings.TimeInterval;
            volumeController.Value = (decimal)this.renderSettings.TotalVolume;
        }

        private void Visible_ValueChanged(ViewController viewController)
        {
            // Stops the event when the checkbox already matches Enabled, for example when the
            // state was just pushed in from the settings.
            if (renderSettings.Enabled.Equals(visibleCheckBox.Checked))
                return;

            OnVisibilityChanged?.Invoke(renderSettings.Index);
        }

        private void VolumeValueNumericController_ValueChanged(ViewController viewController)
        {
            // Finds the group named after this item, then the TotalVolume entry inside it; if
            // either lookup fails the edit is dropped without any feedback.
            if(this.renderSettings.Settings.TryGetItemByName(this.renderSettings.Name, out var item))
            {
                var groups = item.Value as IList<SettingItem>;
                if (groups != null && groups.TryGetItemByName(nameof(PowerTradesRendererItemSettings.TotalVolume), out var group))
                {
                    // The control's decimal is cast to double, and Settings is then reassigned
                    // with a new group holding only this one entry under the item's name.
                    group.Value = (double)volumeController.Value;
                    this.renderSettings.Settings = new List<SettingItem>()
                    {
                        new SettingItemGroup(item.Name, new List<SettingItem>() { group } )
                    };
                }
            }
            
        }

        private void TimeIntervalValueNumericController_ValueChanged(ViewController viewController)
        {
            // Same write-back path as the volume handler, but it targets the TimeInterval entry
            // and reads the time interval control.
            if (this.renderSettings.Settings.TryGetItemByName(this.renderSettings.Name, out var item))
            {
                var groups = item.Value as IList<SettingItem>;
                if (groups != null && groups.TryGetItemByName(nameof(PowerTradesRendererItemSettings.TimeInterval), out var group))
                {
                    group.Value = (double)this.timeIntervalController.Value;
                    this.renderSettings.Settings = new List<SettingItem>()
                    {
                        new SettingItemGroup(item.Name, new List<SettingItem>() { group } )
                    };
                }
            }
        }

        private void TemplatesButtonController_Clicked(object sender, EventArgs e)
        {
            // The button does nothing unless the settings object is ICustomizable.
            var item = renderSettings as ICustomizable;

            if (item == null)
                return;

            var saveAsTemplate = item as ISaveAsTemplate;

            var setAsDefault = item as ISetAsDefault;

            // Without template support no menu is shown: a click calls SetAsDefault directly, or
            // does nothing if that is unsupported too.
            if (saveAsTemplate == null)
            {
                if (setAsDefault == null)
                    return;
                else
                    setAsDefault.SetAsDefault();
            }
            else
            {
                // The menu always begins with the two fixed actions; the lambdas capture the cast
                // interfaces, so they act on this row's settings.
                var menu = new NativeContextMenu() { Items = new List<NativeMenuItem>() 
                    { 
                        new NativeMenuItem() { Text = loc._("Set as default" ),
                            Action = (i) => setAsDefault.SetAsDefault() },

                        new NativeMenuItem() { Text = loc._("Save as template" ),
                            Action = (i) => saveAsTemplate.SaveAsTemplate() },
                    } 
                };

                // Each saved template gets a separator-led submenu with Apply, Rename and Remove;
                // the template travels in Tag and each action re-checks its type before use.
                if (saveAsTemplate.AvailableTemplates.Length > 0)
                {
                    menu.Items.Add(new NativeMenuSeparator());
                    foreach (var template in saveAsTemplate.AvailableTemplates)
                    {
                        menu.Items.Add(
                        new NativeMenuItem() { Text = template.Name, Items = new List<NativeMenuItem>()
                            {
                                new NativeMenuItem() { Text = loc._("Apply" ),
                                    Tag = (object)template,
                                    Action = (i) => { if (i.Tag is IChartObjectTemplate t) saveAsTemplate.ApplyTemplate(t); } },

                                new NativeMenuItem() { Text = loc._("Rename" ),
                                    Tag = (object)template,
                                    Action = (i) => { if (i.Tag is IChartObjectTemplate t) saveAsTemplate.RenameTemplate(t); } },

                                new NativeMenuItem() { Text = loc._("Remove" ),
                                    Tag = (object)template,
                                    Action = (i) => { if (i.Tag is IChartObjectTemplate t) saveAsTemplate.RemoveTemplate(t); } },
                            }
                        });
                    }
                }

                // The menu is shown by opening the context-menu plugin, which receives the menu
                // under PARAMETER and its position under POSITION.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "ContextMenuPlugin",
                    Parameters = new PluginParameters("PARAMETER", menu)
                        .Add("POSITION", menu.Position)
                });
            }

        }
    }

    /// <summary>
    /// Suffixes that are appended after a colon to a row's ElementId to address its child elements.
    /// </summary>
    public static class ID
    {
        public static string SETTINGS = "settingsPowerTrades";
        public static string WINDOW = "powerTrades";
        public static string VISIBLE = "visible";
        public static string TOTAL_VOLUME = "totalVolume";
        public static string TIME_INTERVAL = "timeInterval";
        public static string TEMPLATE = "template";
        public static string VIEW_MODE = "view_mode";
    }
}
