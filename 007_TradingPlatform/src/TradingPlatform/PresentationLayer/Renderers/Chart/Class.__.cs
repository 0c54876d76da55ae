/*
 * MeasureText returns a 50 by 20 Size for any text and font.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class TextRenderer
{
    public static Size MeasureText(string text, Font font)
    {
        // 简化实现 - 返回固定大小的Size
        return new Size(50, 20);
    }
}
