/*
 * Merges a plugin's own settings list with extra groups built from properties named in its
 * PluginInfo, and splits them apart again when settings are assigned. The getter starts from
 * Plugin.Settings and appends a general settings group and, when hotkeys are declared, a hotkeys
 * group that holds a single hotkey list item. The setter finds those groups by the same names,
 * removes them, and writes the general values back through reflection. It also updates the
 * existing Hotkey objects, fills the plugin's custom hotkey container, and hands what remains to
 * Plugin.Settings. Visual group processing is passed straight to the plugin.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;


namespace TradingPlatform.PresentationLayer.Plugins;

public class PluginSettingsMerger(Plugin plugin) : ICustomizable, ICustomizableVisualGroups
{
    public readonly Plugin Plugin = plugin;

    /// <summary>
    /// The property descriptors are read once from PluginInfo at construction and any of them may
    /// be null; the getter checks generalSettingsProperty and hotkeysProperty and skips the
    /// matching group when one is null.
    /// </summary>
    private readonly PropertyInfo generalSettingsProperty = plugin.PluginInfo.GeneralSettingsProperty;
    private readonly PropertyInfo hotkeysProperty = plugin.PluginInfo.HotkeysProperty;
    private readonly PropertyInfo customHotkeyContainerProperty = plugin.PluginInfo.CustomHotkeyContainerProperty;
    private readonly PropertyInfo settingsForSymbolCacheProperty = plugin.PluginInfo.SettingsForSymbolCacheProperty;

    public IList<SettingItem> Settings
    {
        get
        {
            // The extra groups are appended to the list returned by the plugin's own Settings.
            var settings = Plugin.Settings;

            if (generalSettingsProperty != null)
            {
                var generalGroup = generalSettingsProperty.GetValue(Plugin) as IList<SettingItem>;
                settings.Add(new SettingItemGroup(g.qf.냶냫(), generalGroup, 0));
            }

            if (hotkeysProperty != null)
            {
                var hotkeysVisualGroup = new SettingItemVisualGroup(loc._(g.qf.냶넀(), null, g.qf.냶냹()), 1000);

                var hotkeys = hotkeysProperty.GetValue(Plugin) as List<Hotkey>;
                // The container is read with a null target, as a static property; when that
                // property is absent the hotkey list item is built with a null container.
                var customHotkeys = customHotkeyContainerProperty?.GetValue(null) as CustomHotkeysContainer;
                // The group holds exactly one item, a hotkey list made from each hotkey's
                // Information; the setter relies on this by reading only the first item.
                settings.Add(
                    new SettingItemGroup(
                        g.qf.냶넀(),
                        [
                            new SettingItemHotkeyList(
                                g.qf.냶넉(),
                                hotkeys.Select(static a => a.Information).ToList(),
                                customHotkeys)
                                { VisualGroup = hotkeysVisualGroup }
                        ])
                );
            }

            return settings;
        }
        set
        {
            // A null assignment is ignored and leaves Plugin.Settings as it was.
            if (value == null)
            {
                return;
            }


            // Each group is extracted in its own try block, so a failure in one is logged without
            // stopping the other or the final assignment.
            try
            {
                // The group is removed before the list reaches Plugin.Settings, so it is not
                // passed on to the plugin as an ordinary setting.
                if (value.GetItemByName(g.qf.냶냫()) is SettingItemGroup generalGroupItem)
                {
                    value.Remove(generalGroupItem);
                    generalSettingsProperty?.SetValue(Plugin, generalGroupItem.Value);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, g.qf.냶낥());
            }

            try
            {
                if (value.GetItemByName(g.qf.냶넀()) is SettingItemGroup hotkeysGroupItem)
                {
                    value.Remove(hotkeysGroupItem);
                    var settingItems = hotkeysGroupItem.Value as List<SettingItem>;
                    // Only the first item is inspected, which matches the single hotkey list the
                    // getter creates; an empty group changes nothing.
                    if (settingItems.Count > 0)
                    {
                        if (settingItems[0].Value is List<HotkeyInformation> hotkeysInformation)
                        {
                            (hotkeysProperty.GetValue(Plugin) as List<Hotkey>)?.UpdateHotkeys(hotkeysInformation);
                        }

                        // Separately from the hotkey update, a hotkey list that carries a custom
                        // container has its hotkeys copied into the plugin's own container.
                        if (settingItems[0] is SettingItemHotkeyList csettingItem && csettingItem.CustomHotkeysContainer != null)
                        {
                            (customHotkeyContainerProperty?.GetValue(Plugin) as CustomHotkeysContainer)?.Populate(csettingItem.CustomHotkeysContainer.CustomHotkeys);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, g.qf.냶낼());
            }

            // This is whatever remains after the removals, or the fuller list if an exception came
            // before Remove.
            Plugin.Settings = value;
        }
    }

    /// <summary>
    /// The null-conditional call makes this do nothing when Plugin is null.
    /// </summary>
    public void ProcessSettingsVisualGroups(IList<SettingItem> settings)
    {
        Plugin?.ProcessSettingsVisualGroups(settings);
    }
}
