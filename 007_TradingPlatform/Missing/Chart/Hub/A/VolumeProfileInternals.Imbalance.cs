// Chart centre (h/chartA): the volume-profile renderer's imbalance colouring data (namespace VolumeProfileInternals),
// absent from the repository; written from the renderer's and the cluster chart's calls.
using System.Collections.Generic;
using System.Drawing;
using ImbalanceZones;
using TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance;

namespace VolumeProfileInternals
{
    /// <summary>Per bar (by its left time) the zero and unfinished-auction marks and imbalance labels, with the text
    /// brushes and pens of the zero and unfinished cells (null: not drawn).</summary>
    internal class ImbalanceZoneColorInfo
    {
        public ImbalanceZoneColorInfo(Brush zerosTextBrush, Pen zerosPen, Brush unfinishedActionTextBrush, Pen unfinishedActionPen)
        {
            ZerosTextBrush = zerosTextBrush;
            ZerosPen = zerosPen;
            UnfinishedActionTextBrush = unfinishedActionTextBrush;
            UnfinishedActionPen = unfinishedActionPen;
        }

        public Brush ZerosTextBrush { get; }

        public Pen ZerosPen { get; }

        public Brush UnfinishedActionTextBrush { get; }

        public Pen UnfinishedActionPen { get; }

        public Dictionary<long, RatioInfo> FORMULAS_BY_KEY_TIME { get; } = new Dictionary<long, RatioInfo>();

        public Dictionary<long, RatioInfo> ZeroAndUnfinishedImbalances => FORMULAS_BY_KEY_TIME;
    }

    /// <summary>One bar's marks: unfinished auctions and zero prints at its top and bottom, and its imbalance labels.</summary>
    internal class RatioInfo
    {
        public bool HasTopUnfinishedAuction { get; set; }

        public bool HasBottomUnfinishedAuction { get; set; }

        public ZeroPrintType TopZero { get; set; }

        public ZeroPrintType BottomZero { get; set; }

        public List<ImbalanceLabelData> BarZones { get; } = new List<ImbalanceLabelData>();

        public List<ImbalanceLabelData> LIST => BarZones;
    }

    /// <summary>An imbalance of a bar between two prices, with the text colour and font of its cells.</summary>
    internal class ImbalanceLabelData
    {
        public ImbalanceLabelData(ImbalanceZoneType type, double minPrice, double maxPrice, Color color, bool useScalingFont, EnhancedFont fontManager, bool useTextColor)
        {
            Type = type;
            MinPrice = minPrice;
            MaxPrice = maxPrice;
            Color = color;
            UseScalingFont = useScalingFont;
            FontManager = fontManager;
            UseTextColor = useTextColor;
        }

        public ImbalanceZoneType Type { get; }

        public double MinPrice { get; }

        public double MaxPrice { get; }

        public Color Color { get; }

        public bool UseScalingFont { get; }

        public EnhancedFont FontManager { get; }

        public bool UseTextColor { get; }
    }
}
