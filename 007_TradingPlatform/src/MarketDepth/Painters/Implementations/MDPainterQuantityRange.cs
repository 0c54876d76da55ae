/*
 * Picks the fill and edge colours for sell and buy order cells. The edge alpha fades against a
 * user-set size limit, not against the level maximum the caller passes. The colours and the limit
 * round-trip through GetSettings and SetSettings under the same keys, and OnThemeChanged replaces
 * all four colours from the selected theme.
 */
using System.Drawing;
using Platform.Renderers.LadderView.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace MarketDepth.Painters.Implementations;

internal class MDPainterQuantityRange: MDPainterBase
{
    /// <summary>
    /// Used as the divisor for the edge alpha in place of max_level_size. It defaults to 200, and
    /// GetSettings declares a minimum of 1 for it, so a value set through that editor is positive
    /// and never hits the helper's negative-maximum branch.
    /// </summary>
    public double MaxUserSize { get; private set; }

    public Color SellPaintColor = Color.White;
    public Color SellPaintEdgeColor = Color.FromArgb(235, 96, 47);
    public Color BuyPaintColor = Color.White;
    public Color BuyPaintEdgeColor = Color.FromArgb(112, 255, 228);

    public MDPainterQuantityRange()
    {
        MaxUserSize = 200;
    }

    /// <summary>
    /// Offer takes the sell pair and every other side takes the buy pair; only the edge is faded,
    /// and max_level_size is ignored. Example with MaxUserSize 200: if offsetPercent minus
    /// order_size is 50, the proportion is 0.25, the alpha is 25 + 57 = 82, and the opaque default
    /// edge keeps 82.
    /// </summary>
    public override (Color fill, Color edge) GetFilledMDOrderColors(MDOrderSide side, double order_size, double max_level_size, double offsetPercent)
    {
        var fill = side == MDOrderSide.Offer ? SellPaintColor : BuyPaintColor;
        var edge = GetFillMDOrderColor(side == MDOrderSide.Offer ? SellPaintEdgeColor : BuyPaintEdgeColor, order_size, MaxUserSize, offsetPercent);

        return (fill, edge);
    }

    public override System.Collections.Generic.IList<SettingItem> GetSettings(SettingItemRelation relation)
    {
        var settings = new System.Collections.Generic.List<SettingItem>
        {
            new SettingItemPairColor(offerRangePcolorName, new PairColor(SellPaintColor, SellPaintEdgeColor, loc._("Background"), loc._("Edge")), 0)
            {
                Text = loc._("Sell"),
                SortIndex = 7,
                Relation = relation,
            },

            new SettingItemPairColor(bidRangePValueName, new PairColor(BuyPaintColor, BuyPaintEdgeColor, loc._("Background"), loc._("Edge")), 0)
            {
                Text = loc._("Buy"),
                SortIndex = 8,
                Relation = relation,
            },
        };

        // Minimum 1 keeps the divisor used in GetFilledMDOrderColors above zero.
        settings.Add(new SettingItemDouble(MaxUserSizeName, MaxUserSize, 0)
        {
            Text = loc._("Max user size"),
            SortIndex = 30,
            Minimum = 1,
            Relation = relation
        });


        return settings;
    }


    /// <summary>
    /// Overwrites any user-chosen colours: both fills take the theme's primary text colour and the
    /// edges take its sell and buy colours.
    /// </summary>
    public override void OnThemeChanged()
    {
        SellPaintColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        SellPaintEdgeColor = Application.Instance.Themes.SelectedTheme.SellColor;
        BuyPaintColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        BuyPaintEdgeColor = Application.Instance.Themes.SelectedTheme.BuyColor;
    }

    /// <summary>
    /// Each key is optional, and a missing key leaves the current value. The casts require the
    /// values to be a PairColor and a double, as GetSettings creates them.
    /// </summary>
    public override void SetSettings(SettingsHolder settings)
    {
        SettingItem item;
        if (settings.TryGetValue(offerRangePcolorName, out item))
        {
            var value = (PairColor)item.Value;
            SellPaintColor = value.Color1;
            SellPaintEdgeColor = value.Color2;
        }

        if (settings.TryGetValue(bidRangePValueName, out item))
        {
            var value = (PairColor)item.Value;
            BuyPaintColor = value.Color1;
            BuyPaintEdgeColor = value.Color2;
        }

        if (settings.TryGetValue(MaxUserSizeName, out item))
        {
            this.MaxUserSize = (double)item.Value;
        }
    }
}
