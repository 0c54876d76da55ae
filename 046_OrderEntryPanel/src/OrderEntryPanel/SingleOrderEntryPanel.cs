/*
 * Concrete single-order entry panel built on the regular order entry base. GetInfo registers it as
 * a resizable panel in the trading operations group that accepts drops. The static GeneralSettings
 * property moves state shared by all panels in and out of settings: the template cache, the
 * local-orders flag and, when one exists, the default template. SettingsForSymbolCache forwards to
 * a static cache on the view model, so every instance sees the same per-symbol settings.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using OrderEntryPanel.Business;
using OrderEntryPanel.Models;
using OrderEntryPanel.ViewModels;
using OrderEntryPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace OrderEntryPanel
{
    public class SingleOrderEntryPanel : RegularOrderEntryPanel<SingleOrderEntryViewModel, SingleOrderEntryView>
    {
        public static PluginInfo GetInfo()
        {
            // The custom properties mark the panel as a symbol provider that can be created
            // manually. Symbol and account may be saved to a template, while AllowSaveTemplates
            // below returns false.
            return new PluginInfo
                    {
                        Name = "SingleOrderEntryPanel",
                        FolderName = "OrderEntryPanel",
                        Title = loc.key("Order entry"),
                        ShortName = "OE",
                        TemplateName = "layoutRegular.html",
                        Group = PluginGroup.TradingOperations,
                        SortIndex = 10,
                        AllowSettings = true,
                        HelpURL = "https://help.mitano.com/trading-panels/order-entry",
                        WindowParameters =
                            new NativeWindowParameters(NativeWindowParameters.Panel)
                            {
                                AllowsTransparency = false,
                                ResizeMode = NativeResizeMode.CanResize,
                                AllowDrop = true,
                                StickingEnabled = StickyWindowBehavior.Both,
                                BindingBehaviour = BindingBehaviour.Independent,
                                HeaderVisible = true,
                                WindowDefaultPositionType = NativeWindowDefaultPositionType.ByCursor,
                                AllowFullScreenButton = false,
                            },
                        CustomProperties = new Dictionary<string, object>(){{"SYMBOL_PROVIDER", true }, {"ALLOW_MANUAL_CREATION", true }},
                        AllowSaveSymbolAndAccountToTemplate = true
                    };
        }

        /// <summary>
        /// Each side takes the larger of a fixed minimum and a multiple of UnitSize. For example, a
        /// UnitSize of 100×200 gives a width of max(315, 100) = 315 and a height of max(600, 550) =
        /// 600.
        /// </summary>
        public override Size DefaultSize => new Size(Math.Max(315, UnitSize.Width), Math.Max(UnitSize.Height * 3, 550));
        
        public override bool AllowSaveTemplates => false; // don't allow to save template for SYMBOL + ACCOUNT settings because it is used everywhere
        
        public static IList<SettingItem> GeneralSettings
        {
            get
            {
                // The getter builds a new list on every read from the current static state. All
                // items are marked SkipOnSave.
                var result = new List<SettingItem>
                {
                    new SettingItemGroup("OrderEntryTemplateCache", OrderEntryTemplateCache.Instance.Settings) { VisibilityMode = VisibilityMode.SkipOnSave },
                    new SettingItemBoolean("localOrdersApplied", OrderEntryViewModel.LocalOrdersApplied) { VisibilityMode = VisibilityMode.SkipOnSave },
                };

                // The default template is written only when one exists, so the setter finds
                // "DefaultOrderRequest" only in settings saved after a default was set.
                if (OrderEntryViewModel.IsDefaultTemplateExists)
                    result.Add(new SettingItemGroup("DefaultOrderRequest", OrderEntryViewModel.GetDefaultTemplate().Settings) { VisibilityMode = VisibilityMode.SkipOnSave });

                return result;
            }
            set
            {
                // A missing "OrderEntryTemplateCache" group leaves the existing cache unchanged
                // rather than clearing it.
                if (value.TryGetValue("OrderEntryTemplateCache", out IList<SettingItem> templates))
                {
                    OrderEntryTemplateCache.Instance.Settings = templates;
                }

                if (value.TryGetValue("DefaultOrderRequest", out IList<SettingItem> defaultTemplate))
                {
                    OrderEntryViewModel.SetDefaultTemplate(new OrderEntryTemplate { Settings = defaultTemplate });
                }

                // The current flag is passed as the fallback, so a missing "localOrdersApplied"
                // entry leaves it unchanged.
                OrderEntryViewModel.LocalOrdersApplied = value.GetValueOrDefault(OrderEntryViewModel.LocalOrdersApplied, "localOrdersApplied");
            }
        }
        
        public static IDictionary<Symbol, IList<SettingItem>> SettingsForSymbolCache
        {
            // The cache is static on the view model, so any assignment replaces it for every panel
            // instance.
            get => SingleOrderEntryViewModel.SettingsForSymbolCache;
            set => SingleOrderEntryViewModel.SettingsForSymbolCache = value;
        }
    }
}
