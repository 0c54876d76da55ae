/*
 * Pairs a TPO chart item with the Rectangle it is drawn in; the constructor assigns both through
 * the public setters, which store values without any checks.
 */
using System.Drawing;
using 너;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public class TPOChartRendereDisplayedProfile
    {
        private Rectangle rectangle;

        private TPOChartItem profile;

        public Rectangle Rectangle
        {
            get
            {
                return this.rectangle;
            }
            set
            {
                this.rectangle = value;
            }
        }
        public TPOChartItem Profile
        {
            get
            {
                return this.profile;
            }
            set
            {
                this.profile = value;
            }
        }

        /// <summary>
        /// Rectangle is a struct, so the caller's value is stored as a copy, while profile is kept
        /// as given and may be null because nothing checks it.
        /// </summary>
        public TPOChartRendereDisplayedProfile(TPOChartItem profile, Rectangle rectangle)
        {
            this.Rectangle = rectangle;
            this.Profile = profile;
        }
    }
}
