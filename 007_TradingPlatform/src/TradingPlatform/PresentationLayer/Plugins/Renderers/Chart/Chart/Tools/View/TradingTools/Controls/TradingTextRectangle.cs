/*
 * An info rectangle coloured by trade side. Setting IsBuy reapplies the theme at once, choosing
 * the buy or sell colours for the background and border. The text always uses the theme's
 * secondary back colour. IsHovered reads and writes the hover state of the inner textRectangle.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    public class TradingTextRectangle : InfoRectangleController
    {
		private bool isBuy;
		public bool IsBuy
		{ 
			get => isBuy;
			set
			{
				// There is no equality check, so every set, even to the same value, rebuilds all
				// brushes and pens.
				isBuy = value;
				OnThemeChanged();
            }
        }

		public bool IsHovered { get => textRectangle.IsHovered; set => textRectangle.IsHovered = value; }

		/// <summary>
		/// The constructor assigns through the property so the colours are applied right away,
		/// which needs textRectangle to already be set when this runs.
		/// </summary>
		public TradingTextRectangle(bool IsBuy) => this.IsBuy = IsBuy;

        /// <summary>
        /// Each call creates new brushes and pens for textRectangle only, and it does not call the
        /// base OnThemeChanged.
        /// </summary>
        public override void OnThemeChanged()
        {
            if (IsBuy)
            {
                textRectangle.BackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.BuyColor);
                textRectangle.BackBrushHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.BuyHoverColor);
                textRectangle.BorderPen = new Pen(Application.Instance.Themes.SelectedTheme.BuyColor);
                textRectangle.BorderPenHover = new Pen(Application.Instance.Themes.SelectedTheme.BuyHoverColor);
                textRectangle.TextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
                textRectangle.TextBrushHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            }
            else
            {
                textRectangle.BackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SellColor);
                textRectangle.BackBrushHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.SellHoverColor);
                textRectangle.BorderPen = new Pen(Application.Instance.Themes.SelectedTheme.SellColor);
                textRectangle.BorderPenHover = new Pen(Application.Instance.Themes.SelectedTheme.SellHoverColor);
                textRectangle.TextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
                textRectangle.TextBrushHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            }
        }
    }
}
