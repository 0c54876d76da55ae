/*
 * Models a wave pattern drawing anchored on exactly seven points. For each leg it gives the move's
 * size relative to the previous leg, as a percentage label, and it exposes the font and the text
 * and billet colors as settings.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

internal class WavePatternDataCacheTool : DataCacheTool
{
    public override DrawingType Type => DrawingType.WAVE_PATTERN;

    public WavePatternDataCacheTool()
    {
        InitPoints(7);
    }

    public override int MinPointsCount => 7;

    public override int MaxPointsCount => 7;

    /// <summary>
    /// Divides the absolute change in Points[i][1] from index to index + 1 by the change from index
    /// - 1 to index. For values 100, 110 and 104 at index 1, the result is 6 / 10 = 0.6, shown as a
    /// one-decimal percentage. The result is empty for index 0 or when the earlier leg is flat.
    /// Index + 1 must exist, so index can be at most 5.
    /// </summary>
    internal string GetRatioText(int index)
    {
        if (index < 1)
        {
            return string.Empty;
        }

        double num = Points[index][1] - Points[index - 1][1];
        if (num == 0.0)
        {
            return string.Empty;
        }

        return (Math.Abs(Points[index + 1][1] - Points[index][1]) / Math.Abs(num)).ToString("P1");
    }

    public override IList<SettingItem> Settings
    {
        get
        {
            IList<SettingItem> settings = base.Settings;
            settings.Add(new SettingItemFont("chart.drawing.font", Font, 2)
            {
                Text = loc._("Font")
            });
            // In the pair, the first color is FontColor and the second is BilletColor, and the
            // setter unpacks them in that order.
            settings.Add(new SettingItemPairColor("TextColor", new PairColor(FontColor, BilletColor, loc._("Text"), loc._("Color")), 2)
            {
                Text = loc._("Color")
            });
            return settings;
        }
        set
        {
            base.Settings = value;
            SettingsHolder settingsHolder = new SettingsHolder(value);
            // Items are matched by both name and type, so a missing or differently typed item
            // leaves the current value unchanged.
            if (value.GetItemByName("chart.drawing.font") is SettingItemFont settingItemFont)
            {
                Font = (Font)settingItemFont.Value;
            }

            if (value.GetItemByName("TextColor") is SettingItemPairColor settingItemPairColor)
            {
                PairColor pairColor = (PairColor)settingItemPairColor.Value;
                FontColor = pairColor.Color1;
                BilletColor = pairColor.Color2;
            }
        }
    }
}
