/*
 * Implements a text toolbar button whose caption shows how many option series are selected out of
 * the total, together with the current strike filter. Clicking it opens the series popup just
 * below the button. It reads all its values from the IOptionAnalyticsData given to the
 * constructor, and the caption changes only when UpdateTextButton is called.
 */
namespace OptionAnalyticsPanel.Renderers
{
    using System;
    using System.Drawing;
    using System.Linq;

    using global::OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPopupScreen.Screens;
    using global::OptionAnalyticsPanel.Business;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    public class ToolBarSerieSelectorButtonItem : ToolBarRendererButtonItem
    {
        private const int PLUGIN_POSITION_X_CORRECTION_PX = 5;

        private readonly IOptionAnalyticsData deskRenderer;

        public ToolBarSerieSelectorButtonItem(IOptionAnalyticsData deskRenderer)
        {
            this.deskRenderer = deskRenderer;
            this.OnMouseClick += this.ToolBarSerieSelectorButtonItem_OnMouseClick;
            this.ContentType = ToolBarRendererButtonItemContentType.Text;
            this.TextCorrectionY = -2;
        }

        public double MinCorrectWidth
        {
            get
            {
                return this.textSize.Width;
            }
        }

        /// <summary>
        /// The popup position is the button's top-left corner in screen coordinates, moved 5 px
        /// right and one button height down, so the popup opens just below the button. For example,
        /// a button at screen (100, 40) with height 20 gives (105, 60). The data object and the
        /// Series screen type travel to the popup as parameters.
        /// </summary>
        private void ToolBarSerieSelectorButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            var pointToScreen = parentToolbar.PointToScreen(this.ClientRectangle.Location.X, this.ClientRectangle.Location.Y);
            var point = new Point(pointToScreen.X + PLUGIN_POSITION_X_CORRECTION_PX, pointToScreen.Y + this.ClientRectangle.Height);
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "OptionAnalyticsPopupScreen",
                Parameters = new PluginParameters("PARAMETER", new OptionAnalyticsPopupParameters()
                {
                    Parameter = this.deskRenderer,
                    ScreenType = OptionAnalyticsPopupScreenType.Series
                }).Add("POSITION", point)
            });
        }

        /// <summary>
        /// A null series list counts as 0. The strike filter shown is the first localized filter
        /// whose Value equals StrikesCount, or an empty string if none does. For example, 3 of 10
        /// series selected gives "3/10 SERIES, " followed by the upper-cased filter title, after
        /// which the parent toolbar is notified through BGisDirty.
        /// </summary>
        public void UpdateTextButton()
        {
            var totalSeries = this.deskRenderer.Series != null ? this.deskRenderer.Series.Count : 0;
            var seriesCount = this.deskRenderer.SelectedSeries != null ? this.deskRenderer.SelectedSeries.Count : 0;
            var strikesFilter = OptionAnalyticsUtils.GetLocalizedStrikeFilters().FirstOrDefault(c => c.Value.Equals(this.deskRenderer.StrikesCount));
            var text = string.Format(loc._("{0}/{1} Series, {2}").ToUpper(), seriesCount.ToString(), totalSeries.ToString(), strikesFilter != null ? strikesFilter.Title.ToUpper() : "");
            this.Text = text;
            this.parentToolbar.BGisDirty();
        }

        /// <summary>
        /// After the base calculation, the rectangle size is overwritten with this item's own Width
        /// and Height.
        /// </summary>
        public override void CalcClientRectangle(int x, int y, Graphics gr)
        {
            base.CalcClientRectangle(x, y, gr);
            this.ClientRectangle.Width = this.Width;
            this.ClientRectangle.Height = this.Height;
        }
    }
}
