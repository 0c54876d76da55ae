/*
 * Shows the time remaining until the next bar, taken from the main series' cash item, as a
 * draggable text on the chart window. The position is stored as two fractions, xPos and yPos, of
 * the largest allowed text coordinates. Draw recomputes those maxima from the window and text size
 * and then shifts the text clear of a docked info window. The mouse handlers use the rectangle and
 * maxima saved by the last Draw to hit-test, start, track and end a left-button drag. The Settings
 * property exposes and restores position, visibility, font and colour.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View;
    using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

    public class ChartTimeToNextBarRenderer : ChartBaseRenderer
    {
        private const int CLOSE_RECTANGLE_WIDTH = 5;
        /// <summary>
        /// Pixels kept free between the text's right edge and the window's right edge when
        /// computing maxTextX.
        /// </summary>
        private const int RIGHT_PADDING = 27;

        /// <summary>
        /// Horizontal and vertical position as fractions 0..1 of maxTextX / maxTextY; both start at
        /// 1.0, the bottom-right extreme.
        /// </summary>
        double xPos;
        double yPos;
        /// <summary>
        /// Both null until ThemeChanged or the Settings setter assigns them.
        /// </summary>
        Font font;
        SolidBrush brush;
        Chart chart;
        /// <summary>
        /// Bounds of the text as last drawn; every mouse hit test uses it, so it stays empty and
        /// matches nothing until the first successful Draw.
        /// </summary>
        Rectangle textRecangle;
        MoveTypeEnum currentMove;
        Point prevPoint;
        Point currentPoint;
        /// <summary>
        /// Largest text origin coordinates, recomputed in Draw and reused by ProcessMouseMove to
        /// turn pixels back into fractions.
        /// </summary>
        int maxTextX;
        int maxTextY;


        public ChartTimeToNextBarRenderer(Chart chart) : base()
        {
            this.chart = chart;
            this.xPos = 1.0;
            this.yPos = 1.0;
        }

        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);

            this.font = Resources.Fonts.Bold12F;
            // Creates a new brush from the theme's primary text colour, replacing any colour
            // chosen through Settings.
            this.brush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            var drawingParams = advParams as ChartRendererDrawingAdvancedParams;
            
            // Without drawing params or a main price renderer whose series is a
            // ChartCashItemSeries, nothing is drawn and textRecangle keeps its previous value.
            if (drawingParams == null || drawingParams.MainPriceRenderer == null)
                return;

            ChartCashItemSeries series = drawingParams.MainPriceRenderer.Series as ChartCashItemSeries;
            
            if (series == null)
                return;

            if (Visible)
            {
                try
                {
                    // An empty or null countdown draws nothing this frame.
                    string timeToNext = series.CashItem.GetTimeToNext();
                    if (!string.IsNullOrEmpty(timeToNext))
                    {
                        var rect = window.ClientRectangle;
                        gr.SetClip(rect);
                        var smoothingMode = gr.SmoothingMode;
                        gr.SmoothingMode = SmoothingMode.HighQuality;
                        var fontSize  = gr.MeasureString(timeToNext, this.font);

                        int textWidth = (int)Math.Round(fontSize.Width) + 1;

                        // For example, Right = 1000 and a text width of 61 give maxTextX = 1000 -
                        // 61 - 27 = 912, so xPos = 0.5 puts the text at x = 456.
                        this.maxTextX = rect.Right - textWidth - RIGHT_PADDING;
                        this.maxTextY = rect.Bottom - this.font.Height - 5;

                        int textX = (int)(this.xPos * this.maxTextX);
                        int textY = (int)(this.yPos * this.maxTextY);

                        if (drawingParams.EvnorixChart.InfoWindowRenderer.Docked == InfoWindowDockingType.Bottom)
                        {
                            // When a bottom-docked info window reaches this far right and the text
                            // would overlap its band, the text is lifted by the info window's
                            // height above the normal bottom limit.
                            if (drawingParams.EvnorixChart.InfoWindowRenderer.LastBounds.Right >= textX)
                            {
                                if (rect.Height - drawingParams.EvnorixChart.InfoWindowRenderer.LastBounds.Height - this.font.Height <= textY)
                                {
                                    textY = this.maxTextY - drawingParams.EvnorixChart.InfoWindowRenderer.LastBounds.Height;
                                }
                            }
                        }
                        if (drawingParams.EvnorixChart.InfoWindowRenderer.Docked == InfoWindowDockingType.Top)
                        {
                            if (drawingParams.EvnorixChart.InfoWindowRenderer.LastBounds.Right >= textX)
                            {
                                // When a top-docked info window reaches this far right and covers
                                // the text's y, the text moves to 2 pixels below it.
                                if (drawingParams.EvnorixChart.InfoWindowRenderer.LastBounds.Height >= textY)
                                {
                                    textY = drawingParams.EvnorixChart.InfoWindowRenderer.LastBounds.Height + 2;
                                }
                            }
                        }

                        textRecangle = new Rectangle(textX, textY, textWidth, this.font.Height);

                        // Any exception while measuring or drawing is swallowed by the catch
                        // below, so that frame shows no text and the rest of the chart still
                        // renders.
                        gr.DrawString(timeToNext, this.font, this.brush, textRecangle, Utils.StringFormatCenterCenter);

                        gr.SmoothingMode = smoothingMode;
                        gr.ResetClip();
                    }
                }
                catch
                {
                    // ignored
                }
            }
        }

        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            if (!this.Visible)
                return false;

            this.currentPoint = e.Location;

            bool result = false;
            if (this.currentMove == MoveTypeEnum.MoveText)
            {
                // Converts the stored fraction back to pixels, adds the mouse delta since the last
                // move, and divides by the maximum again. For example, 0.5 * 912 = 456, and a
                // 10-pixel drag right gives 466 / 912 ≈ 0.511.
                this.xPos = (double)((int)(this.xPos * this.maxTextX) - this.prevPoint.X + this.currentPoint.X) / this.maxTextX;
                this.yPos = (double)((int)(this.yPos * this.maxTextY) - this.prevPoint.Y + this.currentPoint.Y) / this.maxTextY;
                // Clamps both fractions to 0..1 so the text cannot be dragged outside the area
                // computed in Draw.
                if (this.xPos > 1.0)
                    this.xPos = 1.0;
                if (this.xPos < 0)
                    this.xPos = 0;
                if (this.yPos > 1.0)
                    this.yPos = 1.0;
                if (this.yPos < 0)
                    this.yPos = 0;
                result = true;
                e.NeedRedraw = true;
            }

            // Tracked on every move, not only while dragging, so each delta is measured from the
            // most recent pointer position.
            this.prevPoint = e.Location;

            return result || base.ProcessMouseMove(e);
        }

        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            if (e.Button != MouseButtons.Left || !this.Visible)
                return base.ProcessMouseDown(e);

            // Any left press first cancels a drag; a new drag starts only when the press lands
            // inside the last drawn text bounds.
            this.currentMove = MoveTypeEnum.NoMove;
            
            if (this.textRecangle.Contains(e.Location))
            {
                this.prevPoint = e.Location;
                this.currentMove = MoveTypeEnum.MoveText;
                // Asks for mouse capture so move events keep arriving if the pointer leaves the
                // window mid-drag.
                e.NeedMouseCapture = true;

                return true;
            }
            return base.ProcessMouseDown(e);
        }

        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            if (e.Button != MouseButtons.Left || !this.Visible)
                return base.ProcessMouseUp(e);

            // Releasing the left button always ends a drag, wherever the pointer is.
            this.currentMove = MoveTypeEnum.NoMove;
            
            return base.ProcessMouseUp(e);
        }

        public override bool ProcessMouseDoubleClick(ChartMouseNativeEventArgs e)
        {
            // Double-clicks on the text are consumed so they are not passed to the base handling.
            if (this.textRecangle.Contains(e.Location))
            {
                return true;
            }
            return base.ProcessMouseDoubleClick(e);
        }

        internal override NativeCursors GetCursor(ChartMouseNativeEventArgs e)
        {
            if (this.textRecangle.Contains(e.Location))
            {
                return NativeCursors.SizeAll;
            }
            return base.GetCursor(e);
        }

        /// <summary>
        /// Returns an empty list when the show command is not visible; otherwise returns the hidden
        /// X/Y fractions, the visibility flag, and font and colour only when they are non-null.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = new List<SettingItem>();

                var showTimeToNextBarChartCommand = new ShowTimeToNextBarChartCommand(this);
                // The group's ItemsEnabilitySettingName ties the enabled state of its items to the
                // VISIBLE setting.
                var group = new SettingItemSeparatorGroup(
                                loc._(showTimeToNextBarChartCommand.VisualName, locKey:LocalizationKeys.SHOW_ITEM),
                                30
                            )
                            {
                                ItemsEnabilitySettingName = LocalizationKeys.VISIBLE
                            };

                if (showTimeToNextBarChartCommand.Visible)
                {
                    settings.Add(
                        new SettingItemDouble(LocalizationKeys.X_POS, this.xPos)
                        {
                            VisibilityMode = VisibilityMode.HideItem
                        }
                    );

                    settings.Add(
                        new SettingItemDouble(LocalizationKeys.Y_POS, this.yPos)
                        {
                            VisibilityMode = VisibilityMode.HideItem
                        }
                    );

                    SettingItem item = new SettingItemBoolean(LocalizationKeys.VISIBLE, this.Visible)
                    {
                        Text = loc._(LocalizationKeys.SHOW, locKey:LocalizationKeys.SHOW_ITEM),
                        SeparatorGroup = group
                    };
                    settings.Add(item);

                    if (this.font != null)
                    {
                        item = new SettingItemFont(LocalizationKeys.FONT, this.font)
                        {
                            Text = loc._(LocalizationKeys.SETTINGS_FONT, locKey:LocalizationKeys.SHOW_ITEM),
                            SeparatorGroup = group
                        };
                        settings.Add(item);
                    }
                    if (this.brush != null)
                    {
                        item = new SettingItemColor(LocalizationKeys.BRUSH, this.brush.Color)
                        {
                            Text = loc._(LocalizationKeys.SETTINGS_TEXT_COLOR, locKey:LocalizationKeys.SHOW_ITEM),
                            SeparatorGroup = group
                        };
                        settings.Add(item);
                    }

                    
                }
                
                return settings;
            }

            set
            {
                // Each item is optional and applied only when present; the X/Y values are unboxed
                // as double, so they must be stored as doubles.
                var item = value.GetItemByName(LocalizationKeys.X_POS);
                if (item != null)
                    this.xPos = (double)item.Value;

                item = value.GetItemByName(LocalizationKeys.Y_POS);
                if (item != null)
                    this.yPos = (double)item.Value;

                var item2 = value.GetItemByName(LocalizationKeys.BRUSH) as SettingItemColor;
                if (item2 != null)
                    this.brush = new SolidBrush((Color)item2.Value);

                var item1 = value.GetItemByName(LocalizationKeys.FONT) as SettingItemFont;
                if (item1 != null)
                    this.font = (Font)item1.Value;

                var item3 = value.GetItemByName(LocalizationKeys.VISIBLE) as SettingItemBoolean;
                if (item3 != null)
                    this.Visible = (bool)item3.Value;
            }
        }

        public override void Dispose()
        {
            // Drops the chart reference before base disposal.
            chart = null;
            base.Dispose();
        }
    }
}
