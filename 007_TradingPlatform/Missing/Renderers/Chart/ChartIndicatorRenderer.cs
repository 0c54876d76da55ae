// Absent from the repository: the renderer of one indicator on the chart, written from its callers (the chart's
// indicator methods, the indicator storage renderer, plates, commands, the object manager).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>The window values of the indicator's legend (window) selector besides a window's number.</summary>
public static class IndicatorPosition
{
    /// <summary>Where the indicator says (its SeparateWindow): the main window or a new one.</summary>
    public const int Default = -2;

    /// <summary>A new window below the others.</summary>
    public const int AddWindowFormat = -1;

    public const int MainWindow = 0;
}

/// <summary>The names of the items of the indicator renderer's settings group (<see cref="Indicator.WindowSettingName"/>).</summary>
public static class IndicatorRendererSettingNames
{
    /// <summary>The window the indicator is drawn in (an <see cref="IndicatorPosition"/> value or a window's number).</summary>
    public const string Legend = "Legend";
    public const string Visible = "Visible";
    public const string UseInAutoScale = "UseInAutoScale";
}

/// <summary>
/// Draws an indicator's visible lines from its buffers through the window's points converter, gives its range to the
/// window's auto scale and keeps the window it is drawn in.
/// </summary>
public class ChartIndicatorRenderer : ChartBaseRenderer, ISetAsDefault
{
    private readonly Chart chart;
    private bool useInAutoScale = true;

    public ChartIndicatorRenderer(Indicator indicator, Chart chart)
    {
        this.Indicator = indicator;
        this.chart = chart;
        this.WindowsNumber = indicator != null && indicator.SeparateWindow ? this.NewWindowNumber() : 0;
    }

    public Indicator Indicator { get; private set; }

    public string Name => this.Indicator?.Name;

    /// <summary>False when the licence's indicator limit leaves this one out: it is kept but not drawn.</summary>
    public bool Allowed { get; set; } = true;

    /// <summary>The chart window (0: main) the indicator is drawn in.</summary>
    public int WindowsNumber { get; set; }

    /// <summary>Hovered on its plate.</summary>
    public bool Selected { get; set; }

    public bool IsBackGround => this.Indicator?.OnBackGround ?? false;

    public bool AllowDuplicate => this.Indicator != null;

    public bool IsVisibleOnCurrentTimeFrame { get; set; } = true;

    public override bool UseInAutoScale
    {
        get => this.useInAutoScale;
        set => this.useInAutoScale = value;
    }

    /// <summary>Puts a recreated indicator (same script, same settings) in place of the old one.</summary>
    public void ReplaceIndicator(Indicator indicator) => this.Indicator = indicator;

    public bool TryGetIndicatorWrapper(Indicator indicator, out IndicatorWrapper wrapper)
    {
        wrapper = null;
        return indicator?.HistoricalData != null && indicator.HistoricalData.TryGetIndicatorWrapper(indicator, out wrapper);
    }

    /// <summary>
    /// Makes the indicator's settings, with this renderer's window group, the defaults of new indicators of its name
    /// (the chart's AddIndicator reads them back).
    /// </summary>
    public void SetAsDefault()
    {
        var indicator = this.Indicator;
        if (indicator == null)
            return;
        var settings = indicator.Settings?.Where(s => s.Name != Indicator.WindowSettingName).ToList() ?? new List<SettingItem>();
        settings.AddRange(this.Settings);
        Application.Instance.Settings.SetSettingsAsDefault(TemplateType.Indicator, indicator.Name, settings);
    }

    /// <summary>Makes the indicator's plate (its legend entry).</summary>
    internal PlateIndicator 냯() => new PlateIndicator(this);

    public override IList<SettingItem> Settings
    {
        get
        {
            int position = this.WindowsNumber;
            var positions = new List<SelectItem>
            {
                new SelectItem(nameof(IndicatorPosition.MainWindow), IndicatorPosition.MainWindow),
                new SelectItem(nameof(IndicatorPosition.AddWindowFormat), IndicatorPosition.AddWindowFormat),
                new SelectItem(nameof(IndicatorPosition.Default), IndicatorPosition.Default),
            };
            int windows = this.chart?.windowsContainer?.Windows.Count ?? 1;
            for (int i = 1; i < windows; i++)
                positions.Add(new SelectItem(i.ToString(), i));
            var selected = positions.FirstOrDefault(p => p.Value is int v && v == position) ?? positions[0];

            return new List<SettingItem>
            {
                new SettingItemGroup(Indicator.WindowSettingName, new List<SettingItem>
                {
                    new SettingItemSelectorLocalized(IndicatorRendererSettingNames.Legend, selected, positions, 0),
                    new SettingItemBoolean(IndicatorRendererSettingNames.Visible, this.Visible, 1),
                    new SettingItemBoolean(IndicatorRendererSettingNames.UseInAutoScale, this.UseInAutoScale, 2),
                })
            };
        }
        set
        {
            if (value?.GetItemByName(Indicator.WindowSettingName)?.Value is not IList<SettingItem> items)
                return;

            if (items.GetItemByName(IndicatorRendererSettingNames.Visible)?.Value is bool visible)
                this.Visible = visible;
            if (items.GetItemByName(IndicatorRendererSettingNames.UseInAutoScale)?.Value is bool autoScale)
                this.UseInAutoScale = autoScale;

            var legend = items.GetItemByName(IndicatorRendererSettingNames.Legend)?.Value;
            int position = legend is SelectItem select ? Convert.ToInt32(select.Value) : legend is int i ? i : this.WindowsNumber;
            this.WindowsNumber = position switch
            {
                IndicatorPosition.AddWindowFormat => this.NewWindowNumber(),
                IndicatorPosition.Default => this.Indicator != null && this.Indicator.SeparateWindow ? this.NewWindowNumber() : 0,
                < 0 => 0,
                _ => position,
            };
        }
    }

    /// <summary>The number a new window below the chart's windows gets (the chart adds it when it corrects its windows).</summary>
    private int NewWindowNumber() => Math.Max(1, this.chart?.windowsContainer?.Windows.Count ?? 1);

    public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
    {
        var indicator = this.Indicator;
        var converter = window?.PointsConverter;
        if (!this.Visible || !this.Allowed || !this.IsVisibleOnCurrentTimeFrame || indicator == null || converter == null)
            return;

        if (!this.VisibleRange(window, out int first, out int last))
            return;

        foreach (var line in indicator.LinesSeries)
        {
            if (!line.Visible || line.Color.IsEmpty || line.Color == Color.Transparent)
                continue;

            using var pen = new Pen(line.Color, Math.Max(1, line.Width)) { DashStyle = ToDashStyle(line.Style) };
            int end = Math.Min(last, line.Count - 1);
            var points = new List<PointF>();
            for (int i = first; i <= end; i++)
            {
                double value = line[i];
                if (double.IsNaN(value) || double.IsInfinity(value))
                {
                    DrawSegment(gr, pen, points);
                    continue;
                }
                points.Add(new PointF((float)converter.GetScreenX(i), (float)converter.GetScreenY(value)));
            }
            DrawSegment(gr, pen, points);
        }
    }

    public override bool FindMinMax(out double min, out double max, ChartWindow window)
    {
        min = double.MaxValue;
        max = double.MinValue;
        var indicator = this.Indicator;
        if (!this.Visible || !this.Allowed || indicator == null || !this.VisibleRange(window, out int first, out int last))
            return false;

        bool found = false;
        foreach (var line in indicator.LinesSeries.Where(l => l.Visible))
        {
            int end = Math.Min(last, line.Count - 1);
            for (int i = first; i <= end; i++)
            {
                double value = line[i];
                if (double.IsNaN(value) || double.IsInfinity(value))
                    continue;
                min = Math.Min(min, value);
                max = Math.Max(max, value);
                found = true;
            }
        }
        return found;
    }

    public override void Dispose()
    {
        this.Indicator = null;
        base.Dispose();
    }

    /// <summary>The bars (from the oldest) the window shows, one more on each side so the lines reach the edges.</summary>
    private bool VisibleRange(ChartWindow window, out int first, out int last)
    {
        first = last = -1;
        var converter = window?.PointsConverter;
        if (converter == null)
            return false;
        var rect = window.ClientRectangle;
        double left = converter.GetBarIndexByScreenX(rect.Left);
        double right = converter.GetBarIndexByScreenX(rect.Right);
        if (double.IsNaN(left) || double.IsNaN(right))
            return false;
        first = Math.Max(0, (int)Math.Floor(Math.Min(left, right)) - 1);
        last = (int)Math.Ceiling(Math.Max(left, right)) + 1;
        return last >= first;
    }

    private static void DrawSegment(Graphics gr, Pen pen, List<PointF> points)
    {
        if (points.Count > 1)
            gr.DrawLines(pen, points.ToArray());
        else if (points.Count == 1)
            gr.DrawEllipse(pen, points[0].X - 1, points[0].Y - 1, 2, 2);
        points.Clear();
    }

    private static DashStyle ToDashStyle(LineStyle style) => style switch
    {
        LineStyle.Dash => DashStyle.Dash,
        LineStyle.Dot => DashStyle.Dot,
        LineStyle.DashDot => DashStyle.DashDot,
        _ => DashStyle.Solid,
    };
}
