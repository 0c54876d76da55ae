/*
 * Where a drawing's billet is placed: fixed or floating at the left or right, at the level, or
 * automatically. Only the first four members have Description text.
 */
using System.ComponentModel;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum DrawingBilletPosition
    {
        [Description("Fixed left")]
        FixedLeft, 
       
        [Description("Fixed right")]
        FixedRight, 

        [Description("Floating left")]
        FloatingLeft, 
       
        [Description("Floating right")]
        FloatingRight,
        Level,
        Auto
    }
}
