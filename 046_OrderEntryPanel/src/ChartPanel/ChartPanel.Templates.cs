/*
 * Filters the chart panel's settings on their way into and out of templates and applies them. On
 * save, it removes from the "ChartSettings" group the "Id" entry and every mouse-wheel-action
 * entry named below. On apply, it runs the base filter, drops the "Drawings" and "Overlays"
 * entries, and clears the chart's indicators. ApplyTemplate then hands the settings to the base
 * class with undo/redo switched off and refreshes the range controller afterwards. Both filters
 * edit the group's own item list in place, then rebuild the result from the holder's values.
 */
namespace ChartPanel;

using System;
using System.Collections.Generic;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Drawings;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

public partial class ChartPanel :
    Plugin,
    IGetOrderParameters,
    IIndicatorSupportedPlugin,
    IAggregationSupportedPlugin,
    IDrawingToolSupportedPlugin,
    ISymbolsMappingDependency,
    ILinkable,
    ILinkingArgumentProvider,
    ILinkingArgumentHandler,
    ISupportGlobalRefreshAndReloadHistory
{
    public override IList<SettingItem> FilterPluginSettingsBeforeSavingIntoTemplate(IList<SettingItem> settings)
    {
        SettingsHolder settingsHolder = new(settings);

        // All three checks must pass before anything is removed. If the group is missing, is not a
        // SettingItemGroup, or its Value is not a List<SettingItem>, the settings come back
        // unfiltered.
        if (settingsHolder.TryGetValue("ChartSettings", out SettingItem settingItem)
            && settingItem is SettingItemGroup group
            && group.Value is List<SettingItem> items)
        {
            // FirstOrDefault removes only the first "Id" entry, so any duplicate stays. Each
            // TryGetItemByName step below likewise removes at most one item per name.
            var id = items.FirstOrDefault(it => it.Name == "Id");
            if (id != null)
            {
                items.Remove(id);
            }

            // The string literal, not the local variable name, decides which entry goes. For
            // example, the Shift and ShiftCtrl bar-count steps look up "...ScrollBarsCount"
            // although their variables say "ScrollBarCount". Renaming a setting means updating the
            // matching literal here, or that entry will remain in saved templates.
            if (items.TryGetItemByName("MouseWheelAction", out SettingItem mouseWheelAction))
            {
                items.Remove(mouseWheelAction);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionScrollType", out SettingItem chartMouseWheelActionScrollType))
            {
                items.Remove(chartMouseWheelActionScrollType);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionScrollPercent", out SettingItem chartMouseWheelActionScrollPercent))
            {
                items.Remove(chartMouseWheelActionScrollPercent);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionScrollBarCount", out SettingItem chartMouseWheelActionScrollBarCount))
            {
                items.Remove(chartMouseWheelActionScrollBarCount);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionPriceScrollPercent", out SettingItem chartMouseWheelActionPriceScrollPercent))
            {
                items.Remove(chartMouseWheelActionPriceScrollPercent);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionCTRL", out SettingItem chartMouseWheelActionCTRL))
            {
                items.Remove(chartMouseWheelActionCTRL);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionCTRLScrollType", out SettingItem chartMouseWheelActionCTRLScrollType))
            {
                items.Remove(chartMouseWheelActionCTRLScrollType);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionCTRLScrollPercent", out SettingItem chartMouseWheelActionCTRLScrollPercent))
            {
                items.Remove(chartMouseWheelActionCTRLScrollPercent);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionCTRLScrollBarCount", out SettingItem chartMouseWheelActionCTRLScrollBarCount))
            {
                items.Remove(chartMouseWheelActionCTRLScrollBarCount);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionCTRLPriceScrollPercent", out SettingItem chartMouseWheelActionCTRLPriceScrollPercent))
            {
                items.Remove(chartMouseWheelActionCTRLPriceScrollPercent);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionShift", out SettingItem chartMouseWheelActionShift))
            {
                items.Remove(chartMouseWheelActionShift);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionShiftScrollType", out SettingItem chartMouseWheelActionShiftScrollType))
            {
                items.Remove(chartMouseWheelActionShiftScrollType);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionShiftScrollPercent", out SettingItem chartMouseWheelActionShiftScrollPercent))
            {
                items.Remove(chartMouseWheelActionShiftScrollPercent);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionShiftScrollBarsCount", out SettingItem chartMouseWheelActionShiftScrollBarCount))
            {
                items.Remove(chartMouseWheelActionShiftScrollBarCount);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionShiftPriceScrollPercent", out SettingItem chartMouseWheelActionShiftPriceScrollPercent))
            {
                items.Remove(chartMouseWheelActionShiftPriceScrollPercent);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionShiftCtrl", out SettingItem chartMouseWheelActionShiftCtrl))
            {
                items.Remove(chartMouseWheelActionShiftCtrl);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionShiftCtrlScrollType", out SettingItem chartMouseWheelActionShiftCtrlScrollType))
            {
                items.Remove(chartMouseWheelActionShiftCtrlScrollType);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionShiftCtrlScrollPercent", out SettingItem chartMouseWheelActionShiftCtrlScrollPercent))
            {
                items.Remove(chartMouseWheelActionShiftCtrlScrollPercent);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionShiftCtrlScrollBarsCount", out SettingItem chartMouseWheelActionShiftCtrlScrollBarCount))
            {
                items.Remove(chartMouseWheelActionShiftCtrlScrollBarCount);
            }

            if (items.TryGetItemByName("ChartMouseWheelActionShiftCtrlPriceScrollPercent", out SettingItem chartMouseWheelActionShiftCtrlPriceScrollPercent))
            {
                items.Remove(chartMouseWheelActionShiftCtrlPriceScrollPercent);
            }
        }

        // A new list is built from the holder, so the caller receives a list distinct from the one
        // it passed in.
        return settingsHolder.Values.ToList();
    }

    protected override IList<SettingItem> FilterSettingsBeforeApplyTemplate(IList<SettingItem> settings)
    {
        // The base filter runs first, so the removals below apply to its output rather than to the
        // raw input.
        settings = base.FilterSettingsBeforeApplyTemplate(settings);

        SettingsHolder settingsHolder = new(settings);
        try
        {
            if (settingsHolder.TryGetValue("ChartSettings", out SettingItem settingItem))
            {
                // Unlike the save path, this casts directly. A non-group item makes `as` yield
                // null, and a Value of another type fails the cast. Either exception is caught and
                // logged below, and the settings are returned with whatever was removed before the
                // failure.
                List<SettingItem> items = (List<SettingItem>)(settingItem as SettingItemGroup).Value;

                // remove drawings
                var drawingSetting = items.GetItemByName("Drawings");
                if (drawingSetting != null)
                {
                    items.Remove(drawingSetting);
                }

                // remove indicators
                var overlaySetting = items.GetItemByName("Overlays");
                if (overlaySetting != null)
                {
                    items.Remove(overlaySetting);
                }
            }
        }
        catch (Exception ex)
        {
            // The exception is logged and not rethrown, so applying continues with partly filtered
            // settings.
            Core.Instance.Loggers.Log(ex);
        }

        // This sits outside the try block, so indicators are cleared even when the filtering above
        // failed.
        this.chart.RemoveAllIndicators(true);

        return settingsHolder.Values.ToList();
    }


    protected override void ApplyTemplate(IList<SettingItem> settings)
    {
        try
        {
            // The finally block sets this back to true even if base.ApplyTemplate throws. It
            // always ends as true rather than restoring whatever value it had before.
            this.chart.CommandProcessor.IsUndoRedoAllowed = false;
            base.ApplyTemplate(settings);
            // This runs only after the base apply succeeds, so the range controller reflects the
            // newly applied settings; if the base call throws, this step is skipped.
            this.UpdateRangeControllerValue();
        }
        finally
        {
            this.chart.CommandProcessor.IsUndoRedoAllowed = true;
        }
    }
}
