using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance
{
    /// <summary>
    /// Class for storing imbalance level instance style setting
    /// </summary>
    public class ImbalanceLevelStyle
    {

        #region Fields

        private bool                 useTextColor;
        private Color                buyTextColor;
        private Color                sellTextColor;
        /// <summary>
        /// Brushes for stacked cells; the shown code does not assign them.
        /// </summary>
        private ImbalanceLevelMultiBrush multiBrush;
        private bool                 useScalingFont;
        private EnhancedFont         fontManager;

        #endregion

        #region Properties

        /// <summary>
        /// Use text color for buy and sell text
        /// </summary>
        public bool UseTextColor
        {
            get => this.useTextColor;
            internal set => this.useTextColor = value;
        }

        /// <summary>
        /// Buy text color
        /// </summary>
        public Color BuyTextColor
        {
            get => this.buyTextColor;
            internal set => this.buyTextColor = value;
        }

        /// <summary>
        /// Sell text color
        /// </summary>
        public Color SellTextColor
        {
            get => this.sellTextColor;
            internal set => this.sellTextColor = value;
        }

        /// <summary>
        /// Stacked cell brushes
        /// </summary>
        public ImbalanceLevelMultiBrush MultiBrush
        {
            get => this.multiBrush;
            internal set => this.multiBrush = value;
        }

        /// <summary>
        /// Scacaling text font size
        /// </summary>
        public bool UseScalingFont
        {
            get => this.useScalingFont;
            internal set => this.useScalingFont = value;
        }

        /// <summary>
        /// Font text manager for scaling
        /// </summary>
        internal EnhancedFont FontManager
        {
            get => this.fontManager;
            set => this.fontManager = value;
        }

        #endregion

    }

    /// <summary>
    /// Calsse that holds brushes for sell and buy imbalances and each buy and sell wick
    /// </summary>
    public class ImbalanceLevelMultiBrush
    {

        /// <summary>
        /// The brush to use
        /// </summary>
        public SolidBrush BuyBrush { get; set; }

        /// <summary>
        /// The brush to use
        /// </summary>
        public SolidBrush WickBuyBrush { get; set; }

        /// <summary>
        /// The brush to use
        /// </summary>
        public SolidBrush SellBrush { get; set; }

        /// <summary>
        /// The brush to use
        /// </summary>
        public SolidBrush WickSellBrush { get; set; }

        /// <summary>
        /// Settingsg for rendere. Can be changed if we want to show imbalance color instead of buy wick color. In that case buy and wick brush is set same
        /// </summary>
        public bool UseWickBuyColor { get; set; }

        /// <summary>
        /// Default costructor
        /// </summary>
        public ImbalanceLevelMultiBrush()
        {
            // Buy and sell start as Color.Empty, which is fully transparent, so nothing is drawn
            // until real colours are assigned.
            BuyBrush       = new SolidBrush(Color.Empty);
            // Wick brushes default to gray at alpha 50 out of 255, about 20% opacity.
            WickBuyBrush   = new SolidBrush(Color.FromArgb(50, Color.Gray));
            SellBrush      = new SolidBrush(Color.Empty);
            WickSellBrush  = new SolidBrush(Color.FromArgb(50, Color.Gray));
        }

    }

}
