/*
 * Bit flags for TPO letter roles that combine with bitwise OR; for example, OpenOfBar | Halfback
 * is 17.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    [Flags]
    public enum TPOChartLetterType
    {
        None = 0,
        OpenOfBar = 1,
        CloseOfBar = 2,
        OpenOfProfile = 4,
        CloseOfProfile = 8,
        Halfback = 16
    }
}
