/*
 * Shows a collapsible block holding the settings of a customizable object and writes any edited
 * setting back to that object. OnInitialize creates the settings container and subscribes to its
 * two change events, and OnPopulate fills the container from the current settings. Both events
 * feed SettingItemValueChanged. Subclasses can point the block at another object through the
 * protected Customizable setter.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins;

namespace BacktestOptimizePanel.ViewControllers
{
    internal class SettingsCollapserViewController : CollapserViewController
    {
        private SettingItemContainerViewController settingsContainer;
        private ICustomizable customizable;

        protected ICustomizable Customizable { set => customizable = value; }

        public SettingsCollapserViewController(IHtmlBindable bindedObject, string elementId, ICustomizable customizable) : base(bindedObject, elementId)
        {
            this.customizable = customizable;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            settingsContainer = new SettingItemContainerViewController(BindedObject, ElementId + ":settings_container");
            settingsContainer.SettingItemValueChangedByRelation += SettingItemValueChanged;
            settingsContainer.ValueChanged += Container_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Populate can run before Initialize has created the container, or with no
            // customizable set; in either case it does nothing.
            if (settingsContainer != null && customizable != null)
            {
                var settings = customizable.Settings;

                // Settings is assigned null first and then the fresh list, and
                // AllAvailableSettings receives that same list.
                settingsContainer.Settings = null;
                settingsContainer.Settings = settings;

                settingsContainer.AllAvailableSettings = settings;
            }
        }

        /// <summary>
        /// settingsContainer is assigned only in OnInitialize, so Dispose expects initialization to
        /// have run.
        /// </summary>
        public override void Dispose()
        {
            settingsContainer.SettingItemValueChangedByRelation -= SettingItemValueChanged;
            settingsContainer.ValueChanged -= Container_ValueChanged;

            base.Dispose();
        }

        private void SettingItemValueChanged(SettingItem item)
        {
            // Restores the item's group nesting and sends back a one-element list, so only the
            // changed setting is applied to the customizable.
            var settingItem = item.RestoreGroupsNesting();
            customizable.Settings = new List<SettingItem>() { settingItem };
        }

        private void Container_ValueChanged(ViewController viewController)
        {
            // Only value changes coming from setting item views are forwarded; other controllers
            // are ignored.
            if (viewController is SettingItemViewController view)
            {
                SettingItemValueChanged(view.SettingItem);
            }
        }
    }
}
