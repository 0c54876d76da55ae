/*
 * Draws the current symbol's name, description and history aggregation as faint text centered in a
 * chart window. Draw shrinks the title font from 50 and the secondary font from 30 until the text
 * fits the window width or reaches size 7. The fitted fonts are cached until the window rectangle,
 * the title or the longest secondary text changes. The text brush is created by the FontColor
 * setter, which ThemeChanged feeds with the theme's primary text colour at low alpha.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Responsible for paint fading symbol description text in the center of chart
    /// </summary>
    public class SymbolDescriptionOnChartRenderer : ChartBaseRenderer, ICurrentSymbol
    {
        private Font _titleFont, _subFont;
        private readonly StringFormat _titleSF, _subSF, _subSFVertical;
        private Color _fontColor;
        private SolidBrush _fontBrush;
        private HistoryAggregation _aggregation;
        private Rectangle _boundsRect;
        /// <summary>
        /// Title and longest secondary text used for the last font fitting, compared on each Draw
        /// to decide whether to refit.
        /// </summary>
        private string _oldTitle, _oldSubtitle;
        private Symbol _currentSymbol;

        private const int MAX_FONT_SIZE_TITLE = 50;
        private const int MAX_FONT_SIZE_SUB = 30;
        private const int MIN_FONT_SIZE = 7;

        /// <summary>
        /// Initializes a new instance of the SymbolDescriptionOnChartRenderer class
        /// </summary>
        public SymbolDescriptionOnChartRenderer()
            : base()
        {
            // The three formats stack the lines around one anchor point. The title sits above it,
            // the description is centered on it, and the aggregation text starts below.
            this._titleSF = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Far };
            this._subSF = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center };
            this._subSFVertical = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Near };
        }

        /// <summary>
        /// Draw symbol description with fading on passed graphics
        /// </summary>
        /// <param name="gr">graphics for drawing</param>
        /// <param name="window">window graphics container</param>
        /// <param name="windowsContainer">container for all graphics containers</param>
        /// <param name="advParams">additional draw parameters</param>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!Visible)
                return;
            var title = this.CurrentSymbol?.Name ?? string.Empty;
            var descriptionForFont = this.CurrentSymbol?.Description ?? string.Empty;
            var subtitle = this.Aggregation?.ToString() ?? string.Empty;
            // The longer string is chosen by character count rather than measured width, and the
            // aggregation text wins a tie.
            var longestText = descriptionForFont.Length > subtitle.Length ? descriptionForFont : subtitle;
            var rect = window.ClientRectangle;
            // Fonts are refitted only when the window rectangle, title or longest text changes, or
            // on the first draw.
            if (rect != this._boundsRect || this._titleFont == null || title != this._oldTitle || longestText != this._oldSubtitle)
            {
                var size = MAX_FONT_SIZE_TITLE;
                this._titleFont?.Dispose();
                this._titleFont = new Font(FontProvider.GetDefaultFontFamily(), size);
                if (!string.IsNullOrEmpty(title))
                {
                    // Sizes step down by 2 while above 12, then by 1. A wide title goes 50, 48, …
                    // 14, 12, 11, … 7 and stops at 7 even if it still overflows.
                    while (size > MIN_FONT_SIZE &&
                           gr.MeasureString(title, this._titleFont).Width > rect.Width)
                    {
                        //decrease font size
                        size -= size > 12 ? 2 : 1;
                        this._titleFont.Dispose();
                        this._titleFont = new Font(FontProvider.GetDefaultFontFamily(), size);
                    }
                }

                // The secondary font is fitted the same way, starting from 30, and only against
                // the longest text. The description and aggregation share it.
                size = MAX_FONT_SIZE_SUB;
                this._subFont?.Dispose();
                this._subFont = new Font(FontProvider.GetDefaultFontFamily(), size);
                if (!string.IsNullOrEmpty(longestText))
                {
                    while (size > MIN_FONT_SIZE &&
                           gr.MeasureString(longestText, this._subFont).Width > rect.Width)
                    {
                        //decrease font size
                        size -= size > 12 ? 2 : 1;
                        this._subFont.Dispose();
                        this._subFont = new Font(FontProvider.GetDefaultFontFamily(), size);
                    }
                }
            }
            this._boundsRect = rect;
            this._oldTitle = title;
            this._oldSubtitle = longestText;

            // The caller's clip is saved so that it can be restored after drawing clipped to this
            // window.
            var clipBounds = gr.ClipBounds;
            gr.SetClip(rect);
            var mid = rect.X + rect.Width / 2;
            var vertMid = rect.Y + rect.Height / 2;
            // Half the description's height offsets the title above and the aggregation below the
            // vertical middle.
            var halfFontHeight = gr.MeasureString(descriptionForFont, this._subFont).Height / 2;
            gr.DrawString(title, this._titleFont, this._fontBrush, mid, vertMid - halfFontHeight, this._titleSF);
            gr.DrawString(descriptionForFont, this._subFont, this._fontBrush, mid, vertMid, this._subSF);
            gr.DrawString(subtitle, this._subFont, this._fontBrush, mid, vertMid + halfFontHeight, this._subSFVertical);

            gr.SetClip(clipBounds);
        }

        /// <summary>
        /// Handle changes when theme was changed
        /// </summary>
        /// <param name="applyToTable">Refresh all symbols</param>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);

            // An alpha of 0x19 (25 of 255) makes the text about ten percent opaque.
            this.FontColor = Color.FromArgb(0x19, Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        }

        /// <summary>
        /// Clean all used resources
        /// </summary>
        public override void Dispose()
        {
            // The brush is disposed without a null check, so FontColor must have been set before
            // Dispose.
            this._fontBrush.Dispose();
            this._subFont?.Dispose();
            this._titleFont?.Dispose();
            this._subSFVertical.Dispose();
            this._subSF.Dispose();
            this._titleSF.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// Font color of title and history aggregation
        /// </summary>
        public Color FontColor
        {
            get => this._fontColor;
            set
            {
                // The brush is recreated only when the colour actually changes.
                if (this._fontColor.Equals(value))
                    return;
                this._fontColor = value;
                this._fontBrush = new SolidBrush(this._fontColor);
            }
        }

        /// <summary>
        /// Aggregation of currently displayed symbol
        /// </summary>
        public HistoryAggregation Aggregation
        {
            get => this._aggregation;
            set => this._aggregation = value;
        }

        /// <summary>
        /// Currently displayed symbol
        /// </summary>
        public Symbol CurrentSymbol
        {
            get => this._currentSymbol;
            set => this._currentSymbol = value;
        }
    }
}
