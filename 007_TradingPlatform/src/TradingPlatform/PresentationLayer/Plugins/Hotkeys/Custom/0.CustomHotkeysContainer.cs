using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom
{
    /// <summary>
    /// Holds the user's custom hotkeys, caps how many can exist and filters loaded hotkeys down to
    /// the types this host supports.
    /// </summary>
    public partial class CustomHotkeysContainer
    {
        public CustomHotkeysType[] SupportedCustomHotkeys { get; set; }
        public List<CustomHotkey> CustomHotkeys { get; set; }
        public int HotkeysMaxCount { get; set; }
        /// <summary>
        /// Uses &lt;= rather than == so a list that was populated past the cap still counts as
        /// full.
        /// </summary>
        public bool IsFull => HotkeysMaxCount <= this.CustomHotkeys.Count;
        public bool IsEmpty => this.CustomHotkeys.Count == 0;

        public event Action<CustomHotkey> OnCustomHotkeyAdded;
        public event Action<CustomHotkey> OnCustomHotkeyRemoved;

        public CustomHotkeysContainer()
        {
            // Starts empty, so every type is unsupported and Populate keeps nothing until this
            // array is assigned.
            this.SupportedCustomHotkeys = [];
            this.CustomHotkeys = [];
            this.HotkeysMaxCount = 100;
        }
        /// <summary>
        /// Creates a hotkey of the given type with a fresh id and default name, appends it and
        /// raises OnCustomHotkeyAdded. Returns null without adding or raising anything when the
        /// container is full.
        /// </summary>
        internal CustomHotkeyInformation AddCustomHotkey(CustomHotkeysType hotkeyType)
        {
            if (this.HotkeysMaxCount <= this.CustomHotkeys.Count)
            {
                return null;
            }

            var hotkey = CreateCustomHotkey(hotkeyType);
            this.CustomHotkeys.Add(hotkey);

            this.OnCustomHotkeyAdded?.Invoke(hotkey);
            return hotkey.CustomHotkeyInfo;
        }
        /// <summary>
        /// Matches by Id, not by reference, so an information object rebuilt from storage still
        /// removes its hotkey. Returns false for a null argument or an unknown id, and only the
        /// first match is removed.
        /// </summary>
        internal bool RemoveCustomHotkey(CustomHotkeyInformation hotkeyInfo)
        {
            if (hotkeyInfo is null)
            {
                return false;
            }

            var hotkey = this.CustomHotkeys.FirstOrDefault(x => x.CustomHotkeyInfo.Id == hotkeyInfo.Id);
            if (hotkey is null)
            {
                return false;
            }

            this.CustomHotkeys.Remove(hotkey);
            this.OnCustomHotkeyRemoved?.Invoke(hotkey);
            return true;
        }

        /// <summary>
        /// Replaces the whole list and raises no add events. The cap is not applied here, so a
        /// stored list longer than HotkeysMaxCount is kept whole.
        /// </summary>
        public void Populate(List<CustomHotkey> customHotkeys)
        {
            var filteredHotkeys = customHotkeys.Where(IsHotkeyTypeSupported);
            this.CustomHotkeys = filteredHotkeys.ToList();
        }

        /// <summary>
        /// Builds the hotkey and its information object for a type. A null id gets a new GUID
        /// string and a null name gets the type's description; key and modifier default to zero.
        /// </summary>
        public static CustomHotkey CreateCustomHotkey(
            CustomHotkeysType type,
            NativeKey nativeKey = 0, NativeModifierKeys nativeModifier = 0,
            string name = null, string id = null)
        {
            string hotkeyId = id ?? CreateCustomHotkeyId();
            string hotkeyName = name ?? CreateCustomHotkeyName(type);

            // Every type passed in must have an arm below; an unlisted type reaches the last arm
            // and throws ArgumentException.
            return type switch
            {
                CustomHotkeysType.PlaceCustomOrder =>
                    new PlaceOrderCustomHotkey(new PlaceOrderCustomHotkeyInformation(nativeKey, nativeModifier, hotkeyName, hotkeyId)),
                CustomHotkeysType.ChangeSymbol =>
                    new ChangeSymbolCustomHotkey(new ChangeSymbolCustomHotkeyInformation(nativeKey, nativeModifier, hotkeyName, hotkeyId)),
                CustomHotkeysType.RunStrategy =>
                    new RunStrategyCustomHotkey(new RunStrategyCustomHotkeyInformation(nativeKey, nativeModifier, hotkeyName, hotkeyId)),
                CustomHotkeysType.OpenTemplate =>
                    new OpenTemplateCustomHotkey(new OpenTemplateCustomHotkeyInformation(nativeKey, nativeModifier, hotkeyName, hotkeyId)),
                CustomHotkeysType.AddIndicator =>
                    new AddIndicatorCustomHotkey(new AddIndicatorCustomHotkeyInformation(nativeKey, nativeModifier, hotkeyName, hotkeyId)),
                CustomHotkeysType.ApplySymbolList =>
                    new ApplySymbolListCustomHotkey(new ApplySymbolListCustomHotkeyInformation(nativeKey, nativeModifier, hotkeyName, hotkeyId)),
                CustomHotkeysType.OpenPlugin =>
                    new OpenPluginCustomHotkey(new OpenPluginCustomHotkeyInformation(nativeKey, nativeModifier,
                        hotkeyName, hotkeyId), null),
                CustomHotkeysType.OpenBuyOEPlugin =>
                    new OpenPluginCustomHotkey(new OpenPluginCustomHotkeyInformation(StaticLocalizer.BuyOEPluginName,
                            nativeKey, nativeModifier, CustomHotkeysType.OpenBuyOEPlugin, hotkeyName, hotkeyId),
                        new PluginParameters(StaticLocalizer.BuyOEPluginName, (object)new PlaceOrderRequestParameters
                        {
                            AdditionalParameters =
                            [
                                new SettingItemRadioLocalized(StaticLocalizer.SideName,
                                    new SelectItem(StaticLocalizer.BuyName, Side.Buy), null)
                            ]
                        }
                        )),
                CustomHotkeysType.OpenSellOEPlugin =>
                    new OpenPluginCustomHotkey(new OpenPluginCustomHotkeyInformation(StaticLocalizer.BuyOEPluginName,
                            nativeKey, nativeModifier, CustomHotkeysType.OpenSellOEPlugin, hotkeyName, hotkeyId),
                        new PluginParameters(StaticLocalizer.BuyOEPluginName, (object)new PlaceOrderRequestParameters
                        {
                            AdditionalParameters =
                            [
                                new SettingItemRadioLocalized(StaticLocalizer.SideName,
                                    new SelectItem(StaticLocalizer.SellName, Side.Sell), null)
                            ]
                        }
                        )),
                CustomHotkeysType.ApplyAggregation =>
                    new ApplyAggregationCustomHotkey(new ApplyAggregationCustomHotkeyInformation(nativeKey, nativeModifier,
                        hotkeyName, hotkeyId)),
#if AREA_CHART // the drawing tools (chart area) are not in the build yet
                CustomHotkeysType.ApplyDrawingTool =>
                    new ApplyDrawingToolCustomHotkey(new ApplyDrawingToolCustomHotkeyInformation(nativeKey, nativeModifier,
                        hotkeyName, hotkeyId)),
#endif
                CustomHotkeysType.SwitchWorkspace =>
                    new SwitchWorkspaceCustomHotkey(new SwitchWorkspaceCustomHotkeyInformation(nativeKey, nativeModifier,
                        hotkeyName, hotkeyId)),
                _ => throw new ArgumentException($"{StaticLocalizer.UnknownHotkeyTypeName}: {type}")
            };
        }
        /// <summary>
        /// Shortcut for an OpenPlugin hotkey aimed at a named plugin with no preset parameters; the
        /// same id and name defaults apply.
        /// </summary>
        public static OpenPluginCustomHotkey CreateOpenPluginHotkey(
            string pluginName,
            NativeKey nativeKey = 0, NativeModifierKeys nativeModifier = 0,
            string name = null, string id = null)
        {
            string hotkeyId = id ?? CreateCustomHotkeyId();
            string hotkeyName = name ?? CreateCustomHotkeyName(CustomHotkeysType.OpenPlugin);
            return new OpenPluginCustomHotkey(new OpenPluginCustomHotkeyInformation(pluginName, nativeKey, nativeModifier,
                hotkeyName, hotkeyId), parameters: null);
        }
        /// <summary>
        /// Aggregation must not be null here, because the information constructor reads its
        /// DefaultRange.
        /// </summary>
        public static ApplyAggregationCustomHotkey CreateApplyAggregationHotkey(
            HistoryAggregation aggregation,
            NativeKey nativeKey = 0, NativeModifierKeys nativeModifier = 0,
            string name = null, string id = null)
        {
            string hotkeyId = id ?? CreateCustomHotkeyId();
            string hotkeyName = name ?? CreateCustomHotkeyName(CustomHotkeysType.ApplyAggregation);
            return new ApplyAggregationCustomHotkey(new ApplyAggregationCustomHotkeyInformation(aggregation, nativeKey, nativeModifier,
                hotkeyName, hotkeyId));
        }
#if AREA_CHART
        public static ApplyDrawingToolCustomHotkey CreateDrawingToolHotkey(
            BusinessLayer.Chart.DrawingType toolType,
            IList<TradingPlatform.BusinessLayer.SettingItem> settings,
            NativeKey nativeKey = 0, NativeModifierKeys nativeModifier = 0,
            string name = null, string id = null)
        {
            string hotkeyId = id ?? CreateCustomHotkeyId();
            string hotkeyName = name ?? CreateCustomHotkeyName(CustomHotkeysType.ApplyDrawingTool);
            return new ApplyDrawingToolCustomHotkey(new ApplyDrawingToolCustomHotkeyInformation(toolType, settings,
                nativeKey, nativeModifier, hotkeyName, hotkeyId));
        }
#endif

        private static string CreateCustomHotkeyId()
        {
            return Guid.NewGuid().ToString();
        }

        private static string CreateCustomHotkeyName(CustomHotkeysType type)
        {
            return type.GetDescription();
        }

        /// <summary>
        /// The Buy and Sell order-entry types have no support entry of their own and are kept
        /// whenever OpenPlugin is supported.
        /// </summary>
        private bool IsHotkeyTypeSupported(CustomHotkey hotkey)
        {
            switch (hotkey.HotkeyType)
            {
                case CustomHotkeysType.OpenBuyOEPlugin:
                    return SupportedCustomHotkeys.Contains(CustomHotkeysType.OpenPlugin);
                case CustomHotkeysType.OpenSellOEPlugin:
                    return SupportedCustomHotkeys.Contains(CustomHotkeysType.OpenPlugin);
                default:
                    return SupportedCustomHotkeys.Contains(hotkey.HotkeyType);
            }
        }
    }
}
