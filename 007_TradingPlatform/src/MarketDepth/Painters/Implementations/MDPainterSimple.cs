/*
 * Picks the fill and edge colours for sell and buy order cells, fading the edge alpha by the
 * order's share of the level maximum the caller passes. The two colour pairs round-trip through
 * GetSettings and SetSettings under shared keys, and OnThemeChanged resets all four colours from
 * the selected theme.
 */
using System.Collections.Generic;
using System.Drawing;
using Platform.Renderers.LadderView.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace MarketDepth.Painters.Implementations;

internal class MDPainterSimple: MDPainterBase
{
	public Color SellBgColor = Color.White;
	public Color SellEdgeColor = Color.FromArgb(235, 96, 47);
	public Color BuyBgColor = Color.White;
	public Color BuyEdgeColor = Color.FromArgb(112, 255, 228);

    /// <summary>
    /// max_level_size is passed straight through, so the fading is relative to the caller's level
    /// maximum. A negative maximum gives alpha 150, scaled by the edge colour's own alpha. Offer
    /// uses the sell colours; any other side uses the buy colours.
    /// </summary>
    public override (Color fill, Color edge) GetFilledMDOrderColors(MDOrderSide side, double order_size, double max_level_size, double offsetPercent)
    {
        Color clr, edgeCrl;

        if (side == MDOrderSide.Offer)
        {
            clr = SellBgColor;
            edgeCrl = GetFillMDOrderColor(SellEdgeColor, order_size, max_level_size, offsetPercent);
        }
        else
        {
            clr = BuyBgColor;
            edgeCrl = GetFillMDOrderColor(BuyEdgeColor, order_size, max_level_size, offsetPercent);
        }

        return (clr, edgeCrl);
    }

    /// <summary>
    /// Only the two colour pairs are exposed; this painter has no size-limit setting.
    /// </summary>
    public override System.Collections.Generic.IList<SettingItem> GetSettings(SettingItemRelation relation)
    {
        var result = new List<SettingItem>
        {
            new SettingItemPairColor(offerRangePcolorName, new PairColor(SellBgColor, SellEdgeColor, loc._("Background"), loc._("Edge")), 0)
            {
                Text = loc._("Sell"),
                SortIndex = 7,
                Relation = relation,
            },

            new SettingItemPairColor(bidRangePValueName, new PairColor(BuyBgColor, BuyEdgeColor, loc._("Background"), loc._("Edge")), 0)
            {
                Text = loc._("Buy"),
                SortIndex = 8,
                Relation = relation,
            },
        };

        return result;
    }

    /// <summary>
    /// Replaces user-set colours: the backgrounds take the theme's primary text colour and the
    /// edges take its sell and buy colours.
    /// </summary>
    public override void OnThemeChanged()
    {
        this.SellBgColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        this.SellEdgeColor = Application.Instance.Themes.SelectedTheme.SellColor;
        this.BuyBgColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        this.BuyEdgeColor = Application.Instance.Themes.SelectedTheme.BuyColor;
    }

    /// <summary>
    /// Missing keys leave the current colours. Each stored value must be a PairColor, with Color1
    /// as the background and Color2 as the edge.
    /// </summary>
    public override void SetSettings(SettingsHolder settings)
    {
        SettingItem item;

        if (settings.TryGetValue(offerRangePcolorName, out item))
        {
            var value = (PairColor)item.Value;
            this.SellBgColor = value.Color1;
            this.SellEdgeColor = value.Color2;
        }
        if (settings.TryGetValue(bidRangePValueName, out item))
        {
            var value = (PairColor)item.Value;
            this.BuyBgColor = value.Color1;
            this.BuyEdgeColor = value.Color2;
        }
    }
}
