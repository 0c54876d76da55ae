/*
 * Renders a text label tool, drawn as a box holding the tool's text centred above the first
 * anchor, with corner brackets when selected and not locked. TextAreaOptions holds the offsets,
 * padding, corner margins and radius used for layout, and subclasses override GetTextArea to
 * reshape the box. The text size is measured through Graphics and cached, and is measured again
 * after the tool's OnTextChanged event fires. For a fixed tool the anchors live in screen
 * coordinates: moves change the screen points directly, and UpdateScreenPointsALL clamps them into
 * the window and derives data points from them. In both modes the screen points are copied back
 * into the tool, and the constructor restores them for fixed tools.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class TextToolView : ToolView
    {
        public override string Title => g.qf.냔();
        /// <summary>
        /// Defaults are offset 7/5/5/5, radius 2, padding 5, corner margin 5 and corner line width
        /// 6; view constructors then override some of them.
        /// </summary>
        internal class TextAreaOptions
        {
            #region Fields

            public class CornerSettings
            {
                public Indents Margin { get; internal set; }
                public int LineWidth { get; internal set; }
            }

            public class Indents
            {
                private int all;
                private int top;
                private int bottom;
                private int left;
                private int right;

                /// <summary>
                /// Setting All assigns the same value to top, bottom, left and right.
                /// </summary>
                public int All
                {
                    get => this.all;
                    set
                    {
                        this.Top = this.Bottom = value;
                        this.Right = this.Left = value;
                    }
                }

                public int Top { get => this.top; set => this.top = value; }
                public int Bottom { get => this.bottom; set => this.bottom = value; }
                public int Left { get => this.left; internal set => this.left = value; }
                public int Right { get => this.right; internal set => this.right = value; }
            }

            #endregion Fields

            private Indents offset;
            private int padding;
            private CornerSettings corner;
            private int textAreaRadius;

            public Indents Offset { get => this.offset; internal set => this.offset = value; }
            /// <summary>
            /// Minimum gap from the window edge; the note view uses it when deciding whether to
            /// flip its bubble.
            /// </summary>
            public int Padding { get => this.padding; internal set => this.padding = value; }

            public CornerSettings Corner { get => this.corner; internal set => this.corner = value; }

            public int TextAreaRadius { get => this.textAreaRadius; internal set => this.textAreaRadius = value; }

            public TextAreaOptions()
            {
                Offset = new Indents() { Top = 7, Bottom = 5, Left = 5, Right = 5 };
                TextAreaRadius = 2;
                Padding = 5;

                Corner = new CornerSettings() { Margin = new Indents() { All = 5 }, LineWidth = 6 };
            }
        }

        #region Properties
        internal TextAreaOptions Options { get => this.options; set => this.options = value; }
        internal RectangleF TextArea { get => this.textArea; set => this.textArea = value; }
        internal RectangleF SelectedArea { get => this.selectedArea; set => this.selectedArea = value; }
        internal bool IsHovered { get => this.isHovered; set => this.isHovered = value; }
        internal SizeF TextSize { get => this.textSize; set => this.textSize = value; }

        #endregion Properties
        private TextAreaOptions options;
        private RectangleF textArea;
        private RectangleF selectedArea;
        private bool isHovered;
        private SizeF textSize;
        private bool isTextChanged;
        private TextDataCacheTool textTool;
        /// <summary>
        /// This view uses rectangular boxes (radius 0) with 7 px corner strokes. An empty TextSize
        /// forces measurement on the first draw. The tool is used as a TextDataCacheTool
        /// throughout, and its change event marks the text for remeasuring.
        /// </summary>
        public TextToolView(DataCacheTool dcTool) : base(dcTool)
        {
            this.Options = new TextAreaOptions();
            this.Options.Corner.Margin.All = 5;
            this.Options.Corner.LineWidth = 7;
            this.Options.TextAreaRadius = 0;
            this.TextSize = SizeF.Empty;
            this.textTool = dcTool as TextDataCacheTool;
            this.textTool.OnTextChanged += this.TextTool_OnTextChanged;
            // A fixed tool keeps the screen position saved by an earlier view instead of one
            // derived from data points.
            if (this.textTool.IsFixed && this.textTool.ScreenPoints != null)
                this.screenPoints = this.textTool.ScreenPoints;
        }

        private void TextTool_OnTextChanged()
        {
            this.isTextChanged = true;
        }

        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // Hovering counts over the box's selection area or wherever the base hit test reports
            // a hit.
            this.IsHovered = this.SelectedArea.Contains((float)x, (float)y) || base.IsSelectCheck(x, y, screenRect);
            return this.IsHovered;
        }

        /// <summary>
        /// Draws in order: corners, fill, border, then text, so the text ends up on top of the
        /// background.
        /// </summary>
        internal void DrawTextArea(Graphics gr, RectangleF textRect, RectangleF selectedRect)
        {
            this.UpdateTextSize(gr);

            if (this.Selection.CurrentState == SelectionState.Selected && !this.Locked)
                this.DrawCorners(gr, selectedRect, this.IsHovered);

            var path = this.GetTextArea(textRect);

            gr.FillPath(this.textTool.BackGroundBrush, path);
            gr.DrawPath(this.textTool.BorderPen, path);

            StringAlignment align;
            // The tool's alignment maps to horizontal string alignment; unknown values fall back
            // to centred.
            switch (this.textTool.Alignment)
            {
                case BusinessLayer.NativeAlignment.Left:
                    align = StringAlignment.Near;
                    break;

                case BusinessLayer.NativeAlignment.Center:
                    align = StringAlignment.Center;
                    break;

                case BusinessLayer.NativeAlignment.Right:
                    align = StringAlignment.Far;
                    break;

                default:
                    align = StringAlignment.Center;
                    break;
            }

            // The text is drawn inside textRect and centred vertically.
            gr.DrawString(textTool.Text, textTool.Font, textTool.FontBrush, textRect, new StringFormat() { Alignment = align, LineAlignment = StringAlignment.Center });
        }



        /// <summary>
        /// SelectedArea grows TextArea by the corner margins on each side. For example, 40×14 text
        /// at (80,30) with margin 5 gives (75,25,50,24).
        /// </summary>
        internal void SetTextAreas(float x, float y)
        {
            TextArea = new RectangleF(x, y, TextSize.Width, TextSize.Height);
            SelectedArea = new RectangleF(TextArea.X - Options.Corner.Margin.Left, TextArea.Y - Options.Corner.Margin.Top, TextArea.Width + Options.Corner.Margin.Left + Options.Corner.Margin.Right, TextArea.Height + Options.Corner.Margin.Bottom + Options.Corner.Margin.Top);
        }

        /// <summary>
        /// Measures when the text was flagged as changed or when no size exists yet.
        /// </summary>
        internal void UpdateTextSize(Graphics gr)
        {
            if (this.isTextChanged || this.TextSize == SizeF.Empty)
            {
                this.TextSize = this.GetTextSize(gr);
                this.isTextChanged = true;
            }
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            base.Draw(gr, ww, param);
            // The font colour is synced to the tool colour on every draw.
            this.textTool.FontColor = this.textTool.Color;
            this.UpdateTextSize(gr);

            // The box is centred on the anchor X, with its bottom one margin above the anchor Y.
            // For example, anchor (100,60), size 40×14 and margin 5 give x = 80 and y = 41.
            var x = this.screenPoints[0][0] - this.TextSize.Width / 2;
            var y = this.screenPoints[0][1] - this.TextSize.Height - this.Options.Corner.Margin.Bottom;

            this.SetTextAreas(x, y);

            this.DrawTextArea(gr, this.TextArea, this.SelectedArea);

            if (this.Selection.CurrentState == SelectionState.Selected)
                this.DrawAllPoints(gr, ww);
        }

        public override void UpdateScreenPointsALL(ChartWindow ww, ChartCashItemSeries cashItemSeries = null, bool onlyPointLevel = false)
        {
            if (this.textTool.IsFixed)
            {
                // Outside the main window, or without series settings, the type falls back to the
                // enum's zero value.
                var type = ww.IsMainWindow && cashItemSeries != null && cashItemSeries.settings != null ? cashItemSeries.settings.DataType : 0;
                var num = onlyPointLevel ? this.dataCacheTool.PointLevel : this.dataCacheTool.Points.Length;

                // If any point lies past the right edge, every point is shifted left by the
                // largest overshoot, which keeps their spacing. For example, with right edge 500,
                // points at 480 and 530 move to 450 and 500.
                if (this.screenPoints.Any(o => o[0] > ww.ClientRectangle.Right))
                {
                    var maxX = this.screenPoints.Max(o => o[0]) - ww.ClientRectangle.Right;
                    for (var i = 0; i < this.screenPoints.Length; i++)
                        this.screenPoints[i][0] -= maxX;
                }

                if (this.screenPoints.Any(o => o[1] > ww.ClientRectangle.Bottom))
                {
                    var maxY = this.screenPoints.Max(o => o[1]) - ww.ClientRectangle.Bottom;
                    for (var i = 0; i < this.screenPoints.Length; i++)
                        this.screenPoints[i][1] -= maxY;
                }

                // Data points are rebuilt from the screen points; onlyPointLevel limits this to
                // the first PointLevel points. Relative and log values are reverted to raw prices.
                for (var i = 0; i < num; i++)
                {
                    this.dataCacheTool.Points[i][0] = ww.PointsConverter.GetDataX(this.screenPoints[i][0]);
                    switch (type)
                    {
                        case ChartCashItemSeriesDataType.Absolute:
                            this.dataCacheTool.Points[i][1] = ww.PointsConverter.GetDataY(this.screenPoints[i][1]);
                            break;

                        case ChartCashItemSeriesDataType.Relative:
                            this.dataCacheTool.Points[i][1] = cashItemSeries.settings.relativeDataConverter.Revert(ww.PointsConverter.GetDataY(this.screenPoints[i][1]));
                            break;

                        case ChartCashItemSeriesDataType.Log:
                            this.dataCacheTool.Points[i][1] = cashItemSeries.settings.logDataConverter.Revert(ww.PointsConverter.GetDataY(this.screenPoints[i][1]));
                            break;
                    }
                }
            }
            else
                base.UpdateScreenPointsALL(ww, cashItemSeries, onlyPointLevel);

            // The tool keeps a copy of the current screen points so that a later view of a fixed
            // tool can restore them.
            this.textTool.ScreenPoints = this.CopyScreenPoints();
        }

        /// <summary>
        /// For a fixed tool the moved point is stored directly in screen pixels, truncated to int.
        /// OnMoveTool is then called whatever the two flags say.
        /// </summary>
        protected override void MoveScreenPoints(ChartWindow ww, int pointNo, double newX, double newY, ChartCashItemSeries cashItemSeries = null, bool callFireUpdate = true, bool callUpdateAdditionalPoints = true)
        {
            if (this.textTool.IsFixed)
            {
                screenPoints[pointNo][0] = (int)newX;
                screenPoints[pointNo][1] = (int)newY;
                if (callUpdateAdditionalPoints)
                    this.UpdateAdditionalPoints(ww, pointNo, cashItemSeries);
                if (callFireUpdate)
                    this.FireUpdate();
                this.dataCacheTool.OnMoveTool(this.ChartID);
            }
            else
                base.MoveScreenPoints(ww, pointNo, newX, newY, cashItemSeries, callFireUpdate, callUpdateAdditionalPoints);
        }

        /// <summary>
        /// Draws an L-shaped bracket of lineWidth length at each corner, using the highlighted pen
        /// when hovered. Each vertical stroke extends 1 px past the edge so it meets its horizontal
        /// stroke.
        /// </summary>
        private void DrawCorners(Graphics gr, RectangleF rect, bool highlighted)
        {
            var pen = highlighted ? this.textTool.CornerHighlightedPen : this.textTool.CornerPen;
            var lineWidth = this.Options.Corner.LineWidth;

            // Draw the corners
            // left top
            gr.DrawLine(pen, rect.X, rect.Y + lineWidth, rect.X, rect.Y - 1);
            gr.DrawLine(pen, rect.X, rect.Y, rect.X + lineWidth, rect.Y);

            // right top
            gr.DrawLine(pen, rect.Right, rect.Y + lineWidth, rect.Right, rect.Y - 1);
            gr.DrawLine(pen, rect.Right, rect.Y, rect.Right - lineWidth, rect.Y);

            // left bottom
            gr.DrawLine(pen, rect.X, rect.Bottom - lineWidth, rect.X, rect.Bottom + 1);
            gr.DrawLine(pen, rect.X, rect.Bottom, rect.X + lineWidth, rect.Bottom);

            // right bottom
            gr.DrawLine(pen, rect.Right, rect.Bottom - lineWidth, rect.Right, rect.Bottom + 1);
            gr.DrawLine(pen, rect.Right, rect.Bottom, rect.Right - lineWidth, rect.Bottom);
        }

        /// <summary>
        /// Builds a rounded rectangle from four quarter arcs of diameter 2×radius, going clockwise
        /// from the top-left corner (180°). A zero radius gives a plain rectangle.
        /// </summary>
        public virtual GraphicsPath GetTextArea(RectangleF textArea)
        {
            var radius = this.Options.TextAreaRadius * 2;
            var r = new Size(radius, radius);
            var arcRect = new RectangleF(textArea.Location, r);
            var path = new GraphicsPath();

            if (this.Options.TextAreaRadius == 0)
            {
                path.AddRectangle(textArea);
                return path;
            }

            path.AddArc(arcRect, 180, 90);

            arcRect.X = textArea.Right - radius;
            path.AddArc(arcRect, 270, 90);

            arcRect.Y = textArea.Bottom - radius;
            path.AddArc(arcRect, 0, 90);

            arcRect.X = textArea.Left;
            path.AddArc(arcRect, 90, 90);
            path.CloseFigure();

            return path;
        }

        protected SizeF GetTextSize(Graphics gr)
        {
            // The text is measured in the tool's font after one substring is replaced by another.
            return gr.MeasureString(this.textTool.Text.Replace(g.qf.냝(), g.qf.난낤()), this.textTool.Font);
        }
    }
}
