/*
 * Keeps two lazily created single instances of template logic, one for chart drawing tools and one
 * for indicators, each bound to its template type. Each turns a drawing or indicator into a string
 * key and passes that key to the inherited get, default, save and delete operations. The key is
 * the drawing type's description or the indicator's name. When a template has a non-empty
 * timeframe config but no interval value, applying it first adds disabled interval and pass ranges
 * to its settings. For drawings on a chart, the availability setting is also taken out and applied
 * to the chart's tool cache after the base apply.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Chart.ChartSessionsItems;
using TradingPlatform.BusinessLayer.StudyParameterInfo;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Plugins.GroupTabItems;

internal class DrawingsGL : GroupLogicTab
{
    private static DrawingsGL _instance;
    protected override string NotificationHeader => loc._("*Drawing Object* *Template* was saved", null, "Key_discussion");
    /// <summary>
    /// Created on first access and reused afterwards; the public constructor still allows separate
    /// instances.
    /// </summary>
    internal static DrawingsGL Instance => _instance ??= new DrawingsGL();

    public DrawingsGL() : base(TemplateType.Drawings) { }

    /// <summary>
    /// Templates for a drawing are looked up under the description text of its type, the same key
    /// used by the default, save and delete paths below.
    /// </summary>
    internal TemplateMenuItem[] GetTemplate(DrawingType type) => GetTemplate(type.GetDescription());

    internal void SetDefaultSetting(IDrawing drawing)
    {
        // Drawings that do not implement the interface are ignored without error.
        if (drawing is ISetAsDefault toolSetAsDefault)
            SetDefaultSetting(drawing.Type.GetDescription(), toolSetAsDefault.DefaultSetting);
    }

    internal void SaveAsTemplate(IDrawing drawing)
    {
        if (drawing is ISaveAsTemplate toolSaveAsTemplate)
            SaveAsTemplate(drawing.Type.GetDescription(), toolSaveAsTemplate.DefaultSetting);
    }

    protected override void DeleteTemplates(CancellationToken token)
    {
        // Every declared drawing type is visited, so templates are removed for all types, not just
        // those in use; cancellation stops before the next type and leaves later types untouched.
        foreach (var type in ((DrawingType[])Enum.GetValues(typeof(DrawingType))).ToArray())
        {
            if (token.IsCancellationRequested)
                break;

            DeleteTemplate(type.GetDescription(), token);
        }
    }

    internal override void ApplyTemplate(ICustomizable customizable, IList<SettingItem> settings, Chart chart = null)
    {
        // Padding runs only when no interval value setting is present, so a template that already
        // has one is applied unchanged here.
        if (!settings.IsAny(x => x.Name == Uid.IntervalsValue))
        {
            var config = settings.GetItemByName(Uid.ConfigFileAfterMinutes)?.Value as TimeFrameConfig;
            if (config != null && config.TFList.Count > 0)
            {
                // Copied first so the added items go into a new list and the caller's list is not
                // modified.
                settings = settings.ToList();
                // The interval items allow 1 to 9999 and the pass items 1 to 999 or 1 to 99, all
                // created disabled.
                settings.Add(new SettingItemIntegerRange(Uid.IntervalsValue, new NumberRange<int>(1, 9999) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.IntervalsStart, new NumberRange<int>(1, 9999) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.IntervalsEnd, new NumberRange<int>(1, 9999) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.PassesValue, new NumberRange<int>(1, 999) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.PassesStart, new NumberRange<int>(1, 99) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.PassesDestination, new NumberRange<int>(1, 99) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.PassesEnd, new NumberRange<int>(1, 99) { Enabled = false }));
            }
        }

        if (chart != null)
        {
            var enumSetting = settings.GetItemByName(Uid.Availability);
            if (enumSetting != null)
            {
                // Availability is removed before the base apply and set afterwards through the
                // tool cache; the early return keeps the base apply from running twice.
                settings = settings
                        .Where(x => x.Name != Uid.Availability)
                        .ToList();

                base.ApplyTemplate(customizable, settings, chart);

                // If the drawing does not support global availability, or the chart's drawings are
                // not a composite cache, the removed availability value is dropped.
                if (customizable is DataCacheTool drawing && drawing.SupportGlobalAvailability && chart.Drawings is CompositeToolsCache tools)
                    tools.SetDrawingAvailability(drawing, (DrawingAvailability)(int)enumSetting.Value);

                return;
            }
        }

        // Reached without a chart or without an availability setting; availability then stays in
        // the list for the base apply.
        base.ApplyTemplate(customizable, settings, chart);
    }
}

internal class IndicatorsGL : GroupLogicTab
{
    private static IndicatorsGL _instance;
    protected override string NotificationHeader => loc._("*Indicator* *Template* was saved", null, "Key_discussion");
    internal static IndicatorsGL Instance => _instance ??= new IndicatorsGL();

    public IndicatorsGL() : base(TemplateType.Indicators) { }

    /// <summary>
    /// A null renderer or one with an empty name yields an empty array instead of a lookup by name.
    /// </summary>
    internal TemplateMenuItem[] GetTemplate(ChartIndicatorRenderer chartIndicator) => string.IsNullOrEmpty(chartIndicator?.Name) ? Array.Empty<TemplateMenuItem>() : GetTemplate(chartIndicator.Name);

    internal void SetDefaultSetting(ChartIndicatorRenderer chartIndicator)
    {
        if (chartIndicator is ISetAsDefault toolSetAsDefault)
            SetDefaultSetting(chartIndicator.Name, toolSetAsDefault.DefaultSetting);
    }

    internal void SaveAsTemplate(ChartIndicatorRenderer chartIndicator)
    {
        if (chartIndicator is ISaveAsTemplate toolSaveAsTemplate)
            SaveAsTemplate(chartIndicator.Name, toolSaveAsTemplate.DefaultSetting);
    }

    protected override void DeleteTemplates(CancellationToken token)
    {
        // Names come from every indicator known to the core and are copied to an array before
        // deletion starts.
        foreach (var type in Core.Instance.Indicators.All.Select(x => x.Name).ToArray())
        {
            if (token.IsCancellationRequested)
                break;

            DeleteTemplate(type, token);
        }
    }

    internal override void ApplyTemplate(ICustomizable customizable, IList<SettingItem> settings, Chart chart = null)
    {
        // Same padding as for drawings; indicators have no availability handling, so the base
        // apply runs exactly once.
        if (!settings.IsAny(x => x.Name == Uid.IntervalsValue))
        {
            var config = settings.GetItemByName(Uid.ConfigFileAfterMinutes)?.Value as TimeFrameConfig;
            if (config != null && config.TFList.Count > 0)
            {
                settings = settings.ToList();
                settings.Add(new SettingItemIntegerRange(Uid.IntervalsValue, new NumberRange<int>(1, 9999) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.IntervalsStart, new NumberRange<int>(1, 9999) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.IntervalsEnd, new NumberRange<int>(1, 9999) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.PassesValue, new NumberRange<int>(1, 999) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.PassesStart, new NumberRange<int>(1, 99) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.PassesDestination, new NumberRange<int>(1, 99) { Enabled = false }));
                settings.Add(new SettingItemIntegerRange(Uid.PassesEnd, new NumberRange<int>(1, 99) { Enabled = false }));
            }
        }

        base.ApplyTemplate(customizable, settings, chart);
    }
}
