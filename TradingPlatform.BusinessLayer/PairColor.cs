using System.Drawing;

namespace TradingPlatform.BusinessLayer;

/// <summary>Two colours edited together (e.g. fill and border), each with its caption.</summary>
public class PairColor
{
    public Color Color1 { get; set; }
    public Color Color2 { get; set; }
    public string Text1 { get; set; }
    public string Text2 { get; set; }

    public PairColor()
    { }

    public PairColor(Color color1, Color color2, string text1 = null, string text2 = null)
    {
        this.Color1 = color1;
        this.Color2 = color2;
        this.Text1 = text1;
        this.Text2 = text2;
    }
}
