namespace VolumeIndicators;

using System;
using System.Drawing;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

/// <summary>
/// Minimum Volume Indicator (Custom Price-Volume Analysis)
///
/// Logic: Compare volume at bar[1] with bars at [2] and [0].
/// If volume[1] < volume[2] AND volume[1] < volume[0]:
///    Record close[2] on the scale.
/// Otherwise propagate previous value.
/// </summary>
public class IndicatorMinVolume : Indicator
{
    /// <summary>
    /// Holds the last marked close between updates. It starts at 0, so the line plots 0 until the
    /// first low-volume bar is found.
    /// </summary>
    private double polusClose = 0;
    private Color markerColor = Color.Green;

    public IndicatorMinVolume() : base()
    {
        this.Name = "Min Volume";
        this.AddLineSeries("line1", Color.CadetBlue, 1, TradingPlatform.BusinessLayer.LineStyle.Solid);
        this.SeparateWindow = false;
    }

    protected override void OnInit()
    {
    }

    protected override void OnUpdate(UpdateArgs args)
    {
        // Need enough bars for the comparison
        if (this.Count <= 3)
        {
            // Bars before the fourth get no value at all.
            return;
        }

        // Get volumes
        var volumecoffset1 = Volume(1);
        var isCorrect = false;
        var volumecoffset2 = Volume(2);
        var volumecoffset0 = Volume(0);

        // Check conditions
        if (volumecoffset1 < volumecoffset2 && volumecoffset1 < volumecoffset0)
        {
            isCorrect = true;
        }
        else
        {
            isCorrect = false;
        }

        // Record close[2] on the scale if conditions are met
        if (isCorrect)
        {
            // Both comparisons are strict, so a middle bar that ties either neighbour marks
            // nothing. Close(2) is the bar before the low-volume one. The SetValue below writes at
            // offset 1, so it plots on the middle bar.
            polusClose = Close(2);
        }

        // Set indicator value
        SetValue(polusClose, 0, 1);
    }

    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = base.Settings;

            settings.Add(
                new SettingItemColor("MarkerColor", this.markerColor)
                {
                    Text = "Marker Color"
                }
            );

            return settings;
        }
        set
        {
            base.Settings = value;

            if (value.TryGetValue("MarkerColor", out Color markerColor))
            {
                this.markerColor = markerColor;
            }

            base.OnSettingsUpdated();
        }
    }
}
