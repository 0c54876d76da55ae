/*
 * Plain data holders. BuySellPaint stores one step's background colour, font colour and boxed
 * value. MDPaintSettings groups an enable flag, fill and edge colours for each side, and a maximum
 * size.
 */
using System.Drawing;

namespace MarketDepth.Painters.Models;

internal class BuySellPaint
{
    public Color BackGroundColor;
    public Color FontColor;
    /// <summary>
    /// Holds a boxed double or int; readers unbox it by exact type.
    /// </summary>
    public object ValueInfo;
    public BuySellPaint()
    {
    }
}

internal class MDPaintSettings
{
    public bool Enabled;
    public Color SellFillColor;
    public Color SellEdgeColor;
    public Color BuyFillColor;
    public Color BuyEdgeColor;
    public double MaxSize;
    public MDPaintSettings()
    {
    }
}
