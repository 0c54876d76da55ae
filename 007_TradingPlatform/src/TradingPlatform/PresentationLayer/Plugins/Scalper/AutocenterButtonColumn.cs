/*
 * Draws a small arrow button, centered across the column, when the DOM model reports an autocenter
 * direction, and resets the ladder scale when it is clicked. Draw recomputes the button rectangle
 * on each pass from the model's CenterDirection, and the click and move handlers hit-test against
 * that stored rectangle, so the mouse only reacts to the button as last drawn. Draw fills and
 * writes with the brushes, font and format that OnThemeChanged builds, so a theme must be applied
 * before the first draw.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper
{
    internal class AutocenterButtonColumn : LadderElementBase
    {
        /// <summary>
        /// Button size in pixels, and its gap from the top or bottom edge of the column.
        /// </summary>
        private const int ButtonWidth = 25;
        private const int ButtonHeight = 20;
        private const int ButtonMargin = 20;

        private Font iconFont;
        private Brush backBrush;
        private Brush hoverBackBrush;
        private Brush textBrush;
        private Brush hoverTextBrush;
        private StringFormat iconFormat;
        private bool isHovered;
        /// <summary>
        /// Button area from the last Draw; Empty when no arrow is shown, and an Empty rectangle
        /// contains no point, so the mouse handlers then report nothing handled.
        /// </summary>
        private Rectangle buttonRectangle;
        private readonly DOMDataModelBase domModel;

        public AutocenterButtonColumn(Level2ModelBase level2Model)
            : base(level2Model)
        {
            // Draw reads CenterDirection from this field without a null check, so the column needs
            // a model of type DOMDataModelBase.
            domModel = model as DOMDataModelBase;
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            var theme = Application.Instance.Themes.SelectedTheme;
            iconFont = Resources.Fonts.IconsFont10;
            backBrush = new SolidBrush(theme.AccentColor);
            hoverBackBrush = new SolidBrush(theme.AccentHoverColor);
            textBrush = new SolidBrush(theme.AccentTextColor);
            hoverTextBrush = new SolidBrush(theme.AccentTextColor);
            iconFormat = new StringFormat
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center
            };
        }

        public override void Draw(Graphics gr)
        {
            base.Draw(gr);

            // Cleared before the switch so a direction not listed below keeps no rectangle from
            // the previous pass.
            buttonRectangle = System.Drawing.Rectangle.Empty;
            string icon = string.Empty;

            switch (domModel.CenterDirection)
            {
                case ScalperAutocenterDirection.None:
                    buttonRectangle = System.Drawing.Rectangle.Empty;
                    // Returning here leaves the rectangle empty, so ProcessMouseClick and
                    // ProcessMouseMove ignore the mouse until an arrow is drawn again.
                    return;

                case ScalperAutocenterDirection.Up:
                    icon = LocalStrings.ArrowUpIcon();
                    // Centered with integer division: for a column at X = 100 and width 60 the
                    // button starts at 100 + (60 - 25) / 2 = 117, and its top is 20 pixels below
                    // the column top.
                    buttonRectangle = new Rectangle(Rectangle.X + (Rectangle.Width - ButtonWidth) / 2, Rectangle.Y + ButtonMargin, ButtonWidth, ButtonHeight);
                    break;

                case ScalperAutocenterDirection.Down:
                    icon = LocalStrings.ArrowDownIcon();
                    // The bottom edge sits ButtonMargin above the column bottom: for Bottom = 500
                    // the top is 500 - 20 - 20 = 460.
                    buttonRectangle = new Rectangle(Rectangle.X + (Rectangle.Width - ButtonWidth) / 2, Rectangle.Bottom - ButtonMargin - ButtonHeight, ButtonWidth, ButtonHeight);
                    break;
            }

            Brush foreBrush = isHovered ? hoverTextBrush : textBrush;
            Brush fillBrush = isHovered ? hoverBackBrush : backBrush;

            gr.FillRectangle(fillBrush, buttonRectangle);
            gr.DrawString(icon, iconFont, foreBrush, buttonRectangle, iconFormat);
        }

        public override bool ProcessMouseClick(ScalperMouseNativeEventArgs e)
        {
            if (buttonRectangle.Contains(e.Location))
            {
                // Asks the caller to rebuild the ladder items after the scale reset; returning
                // true marks the click as handled.
                e.NeedRecalculateItems = true;
                model.ResetScale();
                return true;
            }

            return false;
        }

        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            if (buttonRectangle.Contains(e.Location))
            {
                // The hover flag only changes which brushes the next Draw picks.
                isHovered = true;
                return true;
            }

            isHovered = false;
            return false;
        }

        public override bool ProcessMouseLeave(EventArgs e)
        {
            return base.ProcessMouseLeave(e);
        }

        public override bool ProcessKeyDown(NativeKeyEventArgs e)
        {
            return base.ProcessKeyDown(e);
        }
    }
}
