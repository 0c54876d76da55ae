// VWAP (h/vwap, wave 4): the forward-extension lines of a VWAP range (난.VwapArea makes them, 너.VwapForwardExtensions
// ends them at the first bar that touches them, VwapDataRenderer draws them) and the band price calculator; absent from
// the repository. The renderer names them VwapChartPlotPoint/VwapChartPlotDeviation/VWAPPlotStyle (joined in VwapJoins.cs).
using System;
using TradingPlatform.BusinessLayer.Abstractions;

namespace 난
{
    /// <summary>What a forward line carries: the VWAP, a deviation band or a permissible-deviation band.</summary>
    internal enum 난낭
    {
        VwapForwardExtension,
        DeviationForwardExtension,
        MpdForwardExtension,
        낒냬냑 = VwapForwardExtension,
        낒냬나 = DeviationForwardExtension,
        낒냬넍 = MpdForwardExtension,
    }

    /// <summary>A horizontal line at a price from a time; open (to the right edge) until a bar touches it.</summary>
    internal class 난낒
    {
        public double Price { get; set; }

        public long StartTimeTicks { get; set; }

        /// <summary>DateTime.MaxValue ticks: not ended.</summary>
        public long EndTimeTicks { get; set; } = DateTime.MaxValue.Ticks;

        public bool IsClosed { get; set; }

        public 난낭 Type { get; set; }
    }

    /// <summary>The price of a VWAP band.</summary>
    internal static class 난낣
    {
        /// <summary>The VWAP value moved by the band's offset.</summary>
        public static double 낿(IVwapHistoryItem item, double offset) => item.Value + offset;

        /// <summary>The permissible-deviation band of the step: the VWAP moved by value × step × the item's MPD coefficient.</summary>
        public static double 낿(IVwapHistoryItem item, double value, int step) => item.Value + value * step * item.MPDCoefficient;
    }
}

namespace 냣
{
    /// <summary>
    /// The upper line of a deviation band (its id is the deviation's); it links its own lower line and the previous
    /// band's two lines, which the renderer fills up to.
    /// </summary>
    internal class 냣냕 : 난.난낒
    {
        public 냣냕(int id) => this.낒냼낞 = id;

        public int 낒냼낞 { get; }

        /// <summary>The previous band's upper line.</summary>
        public 냣냕 낒냼낮 { get; set; }

        /// <summary>The previous band's lower line.</summary>
        public 난.난낒 낒넄낒 { get; set; }

        /// <summary>This band's lower line.</summary>
        public 난.난낒 낒넄낿 { get; set; }

        /// <summary>A band inside another: its area is filled up to the previous band only.</summary>
        public bool IsLimited { get; set; }

        // the renderer's names
        public int Id => this.낒냼낞;
        public 냣냕 PreviousDeviation => this.낒냼낮;
        public 난.난낒 PreviousBottomDeviation => this.낒넄낒;
        public 난.난낒 NextDeviation => this.낒넄낿;
    }
}
