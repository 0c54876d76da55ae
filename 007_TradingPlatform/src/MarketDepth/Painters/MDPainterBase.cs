using System.Drawing;
using Platform.Renderers.LadderView.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using 난;

namespace MarketDepth.Painters;

internal abstract class MDPainterBase: 난냓, IThemeChanged
{
    private const byte MinFill = 150;
    private const byte BeginFill = 25;
    private const byte DiapazonFill = 230;
    private const float MaxAlpha = 255;

    public abstract System.Collections.Generic.IList<SettingItem> GetSettings(SettingItemRelation relation);
    public abstract void SetSettings(SettingsHolder settings);
    public abstract void OnThemeChanged();
    public abstract (Color fill, Color edge) GetFilledMDOrderColors(MDOrderSide side, double order_size, double max_level_size, double offsetPercent);

    /// <summary>
    /// Scales the edge alpha with the given sizes and then multiplies it by the base colour's own
    /// alpha. A negative max_level_size always gives MinFill. A NaN proportion, such as 0/0, gives
    /// BeginFill. Otherwise the alpha is BeginFill + 230 * proportion, capped at MinFill and
    /// floored at 0. For example, a proportion of 0.5 gives 25 + 115 = 140, and with a base alpha
    /// of 128 that becomes 140 * 128 / 255 ≈ 70.
    /// </summary>
    protected Color GetFillMDOrderColor(Color a, double order_size, double max_level_size, double offsetPercent)
    {
        var proportion = (offsetPercent - order_size) / max_level_size;


        int alpha;

        // This is checked before the proportion is used, so a negative divisor never reaches the
        // linear formula.
        if (max_level_size < 0)
        {
            alpha = MinFill;
        }
        else if (double.IsNaN(proportion))
        {
            alpha = BeginFill;
        }
        else
        {
            alpha = BeginFill + (int)(DiapazonFill * proportion);
            
            // Caps the alpha at MinFill (150), so only proportions up to about 0.54 still change
            // the result.
            if (alpha > MinFill)
            {
                alpha = MinFill;
            }
            else if (alpha < 0)
            {
                alpha = 0;
            }
        }

        // Keeps the base colour's own transparency. A fully opaque base (A = 255) leaves the
        // computed alpha unchanged.
        alpha = (int)(((double)a.A / MaxAlpha) * alpha);

        return Color.FromArgb(alpha, a);
    }
}
