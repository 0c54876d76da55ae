/*
 * Renders a small "move to beginning" button near the bottom-right corner of a chart window and
 * runs a chart command when it is clicked. Draw places the button, lifting it above a
 * bottom-docked info window, and DrawState paints it in hover or normal colours. Mouse moves
 * update the hover flag, and a left or other press inside the enabled button sends the command to
 * the chart's command processor and then creates a fresh command. Subclasses can swap the command,
 * the painting and the chart-type filter through virtual methods, and the Settings property
 * exposes the two colour pairs.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System.Collections.Generic;
    using System.Drawing;
    using BusinessLayer;
    using BusinessLayer.Chart;
    using Commands.General;
    using Plugins;

    public class ChartToBeginRenderer : ChartBaseRenderer
    {
        public Rectangle tobeginRect; // Размещение контрола

        /// <summary>
        /// Set by ProcessMouseMove and read by DrawState to choose the hover colour.
        /// </summary>
        protected bool IsHover = false;


        /// <summary>
        /// Supplies the Visible and Enabled checks, and is replaced with a new instance after every
        /// execution.
        /// </summary>
        private IChartCommand moveCommand;
        protected readonly Chart Chart;
        private const int TO_BEGIN_WIDTH = 25, TO_BEGIN_HEIGHT = 20;
        protected Color ContentColor;
        protected Color ContentColorHover;
        protected Color BackgroungColor;
        protected Color BorderColor;
        /// <summary>
        /// Centres the button glyph both ways inside tobeginRect.
        /// </summary>
        protected StringFormat stringFormat;

        public ChartToBeginRenderer(Chart chart)
            : base()
        {
            this.Chart = chart;
            this.stringFormat = new StringFormat();
            this.stringFormat.Alignment = StringAlignment.Center;
            this.stringFormat.LineAlignment = StringAlignment.Center;

            moveCommand = this.CreateChartCommand();
        }

        protected virtual IChartCommand CreateChartCommand()
        {
            return new MoveToBeginChartCommand(this.Chart);
        }

        public override void ThemeChanged(bool applyToTable)
        {
            this.BackgroungColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            // An empty border colour makes DrawState pass no pen.
            this.BorderColor = Color.Empty;
            this.ContentColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
            this.ContentColorHover = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!this.Visible || !moveCommand.Visible)
                return;
            // A direct cast, so advParams must be a ChartRendererDrawingAdvancedParams; null or
            // another type throws here.
            var drawingParams = (ChartRendererDrawingAdvancedParams)advParams;

            if (!this.IsAllowedForCurrentChartType(drawingParams.EvnorixChart)) return;

            // Anchors the button 3 pixels in from the window's bottom-right corner, at a fixed
            // 25x20 size.
            this.tobeginRect = new Rectangle(
                window.ClientRectangle.Right - this.tobeginRect.Width - 3,
                window.ClientRectangle.Bottom - this.tobeginRect.Height - 3,
                ChartToBeginRenderer.TO_BEGIN_WIDTH,
                ChartToBeginRenderer.TO_BEGIN_HEIGHT
            );
            if (drawingParams.EvnorixChart.InfoWindowRenderer.Docked == InfoWindow.InfoWindowDockingType.Bottom)
            {
                // Lifts the button by the info window's height when a bottom-docked info window
                // extends to or past the button's left edge.
                if (drawingParams.EvnorixChart.InfoWindowRenderer.LastBounds.Right >= this.tobeginRect.X)
                {
                    this.tobeginRect.Y -= drawingParams.EvnorixChart.InfoWindowRenderer.LastBounds.Height;
                }
            }

            this.DrawState(gr);
        }

        protected virtual void DrawState(Graphics gr)
        {
            Color curColor = this.IsHover ? this.ContentColorHover : this.ContentColor;
            // Empty colours become null brush or pen, so the helper receives no fill or border
            // object.
            var brush = this.BackgroungColor.IsEmpty ? null : new SolidBrush(this.BackgroungColor);
            Pen borderPen = this.BorderColor.IsEmpty ? null : new Pen(this.BorderColor);
            ChartVisualHelper.DrawRoundedRectangle(gr, this.tobeginRect, 9, LocalizationKeys.MOVE_TO_BEGIN, brush, curColor, borderPen, stringFormat: this.stringFormat, font: Resources.Fonts.ChartIconsFont12);
        }

        protected virtual bool IsAllowedForCurrentChartType(Chart chart)
        {
            return true;
        }

        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            // Requests a redraw on every move, inside or outside, so the hover colour always
            // follows the pointer; the event is consumed only while over the button.
            if (this.tobeginRect.Contains(e.Location))
            {
                this.IsHover = true;
                e.NeedRedraw = true;
                return true;
            }
            this.IsHover = false;
            e.NeedRedraw = true;
            return false;
        }

        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            if (!Visible)
            {
                return false;
            }

            // Reacts to any mouse button; the press is consumed only when it is inside the button
            // and the command is enabled.
            bool result = this.tobeginRect.Contains(e.Location) && this.moveCommand.Enabled;
            if (result)
            {
                this.Chart.CommandProcessor.ExecuteCommand(moveCommand);
                // Each click therefore executes a separate command instance.
                this.moveCommand = this.CreateChartCommand();
            }
            return result;
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var result = new List<SettingItem>();

                // Subclasses that reject the current chart type get no settings at all.
                if (this.IsAllowedForCurrentChartType(this.Chart))
                {
                    var group = new SettingItemSeparatorGroup(
                        loc._(LocalizationKeys.GROUP_MOVED_BUTTON, locKey: LocalizationKeys.SHOW_ITEMS_GROUP),
                        40
                    );

                    // The pair holds normal (Color1) and hover (Color2) glyph colours, matching
                    // the order the setter reads back.
                    result.Add(new SettingItemPairColor(LocalizationKeys.COLOR, new PairColor(this.ContentColor, this.ContentColorHover, LocalizationKeys.COLOR_MAIN, LocalizationKeys.COLOR_ALTERNATIVE))
                    {
                        Text = loc._(LocalizationKeys.OTHER_ICON_COLOR, locKey: LocalizationKeys.SHOW_ITEMS_GROUP),
                        SeparatorGroup = group
                    });

                    result.Add(new SettingItemPairColor(LocalizationKeys.BKGRND_BDR, new PairColor(this.BackgroungColor, this.BorderColor, LocalizationKeys.BACKGROUND, LocalizationKeys.BORDER))
                    {
                        Text = loc._(LocalizationKeys.BACKGROUND_BDR, locKey: LocalizationKeys.SHOW_ITEMS_GROUP),
                        SeparatorGroup = group
                    });
                }

                return result;
            }

            set
            {
                // Each pair is optional. The content pair maps to normal and hover colours, and
                // the background pair maps to background and border colours.
                var item = value.GetItemByName(LocalizationKeys.COLOR) as SettingItemPairColor;
                if (item != null)
                {
                    this.ContentColor = ((PairColor)item.Value).Color1;
                    this.ContentColorHover = ((PairColor)item.Value).Color2;
                }

                item = value.GetItemByName(LocalizationKeys.BKGRND_BDR) as SettingItemPairColor;
                if (item != null)
                {
                    this.BackgroungColor = ((PairColor)item.Value).Color1;
                    this.BorderColor = ((PairColor)item.Value).Color2;
                }
            }
        }
    }
}
