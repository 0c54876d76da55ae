using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance
{
    /// <summary>
    /// Font buy or sell volumes in clusters
    /// </summary>
    public class ImbalanceLevelFontItem
    {
        /// <summary>
        /// Font is enabled
        /// </summary>
        public bool Enabled { get; set; }

        /// <summary>
        /// Raw font
        /// </summary>
        public Font Font { get; set; }

        /// <summary>
        /// Defauld values
        /// </summary>
        public ImbalanceLevelFontItem()
        {
            this.Enabled = false;
            // Default 7-point Arial; the item starts disabled.
            this.Font    = new Font("Arial", 7);
        }

    }

}
