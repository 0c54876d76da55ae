/*
 * Extends the Fibonacci retracement view so a level can carry an extension: a shaded zone,
 * horizontal lines and a price or percent label, drawn after the base level info.
 * DrawFibLevelAdditionalInfo turns the level price and the extension price into screen Y through
 * the chart's absolute, relative or log scale. It places the zone between screen points 2 and 3,
 * and ends the lines at five times the spacing of points 0 and 1, or at the window's right edge if
 * that is closer. UpdateScreenPointsALL keeps points 2 and 3 at point 1's height, which is also
 * where the selection guide is drawn. The context menu adds show and hide toggles for extensions,
 * extension lines and base levels on all levels, and IsLevelVisible follows each level's
 * ShowBaseLevel flag.
 */
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace IxvevioFibonacciMoveUp
{
    internal class IxvevioFibonacciRetracementMoveUpToolView : FibonacciRetracementToolView
    {
        public override string Title => DrawingType.IxvevioFibonacciRetracementMoveUp.GetDescription();

        public IxvevioFibonacciRetracementMoveUpToolView(DataCacheTool cacheTool)
          : base(cacheTool)
        {
        }

        /// <summary>
        /// Draws nothing extra when the level is not an IxvevioFibonacciLevelOptions, when its
        /// ExtensionLevel is 0, or when both ShowExtension and ShowExtensionLine are off.
        /// </summary>
        protected override void DrawFibLevelAdditionalInfo(Graphics gr, ChartWindow ww,
            ChartRendererDrawingAdvancedParams param, FibonacciLevelOptions level)
        {
            base.DrawFibLevelAdditionalInfo(gr, ww, param, level);
            IxvevioFibonacciLevelOptions levelOption = level as IxvevioFibonacciLevelOptions;
            if (levelOption == null || levelOption.ExtensionLevel == 0)
                return;
            if (!levelOption.ShowExtension && !levelOption.ShowExtensionLine)
                return;
            // Points 2 and 3 are read below to place the zone horizontally, so fewer than four
            // screen points means nothing to anchor it to.
            if (screenPoints.Length < 4)
                return;

            SolidBrush extensionBrush = new SolidBrush(levelOption.ExtensionBackColor);
            Pen extensionPen = new Pen(levelOption.ExtensionBorderColor);

            FibonacciRetracementDataCacheTool fibonacciRetracementCache = dataCacheTool as FibonacciRetracementDataCacheTool;
            double[][] dataToolPoints = dataCacheTool.Points;
            // num1 is the price of the level itself and num2 the price of its extension level;
            // both come from the same cache, so they follow the tool's current points.
            double num1 = fibonacciRetracementCache.CalculatePriceByLevel(level.Level, false);
            double num2 = fibonacciRetracementCache.CalculatePriceByLevel(levelOption.ExtensionLevel, false);
            int num3 = 0;
            double num4 = 0;
            // Only the main window uses the chart series' data type; any other window treats
            // prices as absolute values.
            ChartCashItemSeriesDataType cashItemSeriesDataType = ww.IsMainWindow
                ? param.EvnorixChart.cashItemSeriesSettings.DataType
                : ChartCashItemSeriesDataType.Absolute;
            Rectangle clientRectangle = ww.ClientRectangle;

            // Example: if points 0 and 1 sit at x=160 and x=100, the step is 60, lines start at
            // 100 and end at min(400, right edge of the window).
            int fillStepX = Math.Abs(screenPoints[1][0] - screenPoints[0][0]);
            int firstPointX = Math.Min(screenPoints[0][0], screenPoints[1][0]);
            int maxX = Math.Min(fillStepX * 5 + firstPointX, clientRectangle.Right);

            // Relative and log series convert the price into the series' value space before
            // GetScreenY; a data type not listed here leaves both Y values at 0.
            switch (cashItemSeriesDataType)
            {
                case ChartCashItemSeriesDataType.Absolute:
                    num3 = (int)ww.PointsConverter.GetScreenY(num1);
                    num4 = (int)ww.PointsConverter.GetScreenY(num2);
                    break;
                case ChartCashItemSeriesDataType.Relative:
                    num3 = (int)ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(num1));
                    num4 = (int)ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(num2));
                    break;
                case ChartCashItemSeriesDataType.Log:
                    num3 = (int)ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.logDataConverter.Calculate(num1));
                    num4 = (int)ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.logDataConverter.Calculate(num2));
                    break;
            }

            // The zone runs between the x positions of points 2 and 3, whichever one is further
            // left.
            int x = Math.Min(screenPoints[2][0], screenPoints[3][0]);
            int width = Math.Max(screenPoints[2][0], screenPoints[3][0]) - x;

            if (levelOption.ShowExtension)
            {
                int height = (int)Math.Abs(num4 - num3);
                // When the extension price is below the level price, the top moves up by the
                // height, so the zone still spans from level to extension on an axis where lower
                // prices sit lower. Example: num3=200 and num4=300 give height 100 and top 200.
                Rectangle rect = new Rectangle(x, (int)num4 - (num2 < num1 ? height : 0), width, height);

                // An empty back color skips the fill, but the border is always drawn.
                if (!extensionBrush.Color.IsEmpty)
                    gr.FillRectangle(extensionBrush, rect);
                gr.DrawRectangle(extensionPen, rect);

                StringFormat stringFormat = new StringFormat()
                {
                    LineAlignment = StringAlignment.Center,
                    Alignment = StringAlignment.Far
                };
                Font font = new Font(Strings.ExtensionFontFamily(), 8f, FontStyle.Regular);
                // The extension label is right-aligned to the zone's right edge, 10 px below it;
                // the base level text uses the same height, right-aligned 10 px before maxX.
                gr.DrawString(levelOption.ExtensionLabel, font, extensionPen.Brush, (float)rect.Right, rect.Bottom + 10, stringFormat);
                if (levelOption.ShowBaseLevel && !string.IsNullOrEmpty(levelOption.BaseLevelText))
                    gr.DrawString(levelOption.BaseLevelText, font, extensionPen.Brush, (float)(maxX - 10), rect.Bottom + 10, stringFormat);
            }

            if (levelOption.ShowExtensionLine)
            {
                // Each line is drawn only when its Y lies strictly inside the client area. The
                // level line starts at firstPointX and the extension line at the zone's left edge;
                // both run to maxX.
                if (num3 > clientRectangle.Y && num3 < clientRectangle.Y + clientRectangle.Height)
                    ToolView.DrawLineWithRay(gr, ww, firstPointX, num3, maxX, num3, DrawingRayType.NoRay, extensionPen, extensionPen,
                        false, dataCacheTool.PenHalo);
                if (num4 > clientRectangle.Y && num4 < clientRectangle.Y + clientRectangle.Height)
                    ToolView.DrawLineWithRay(gr, ww, x, num4, maxX, num4, DrawingRayType.NoRay, extensionPen, extensionPen,
                        false, dataCacheTool.PenHalo);

                string text;
                string result = dataCacheTool.Symbol.FormatPrice(num2);
                // The label text follows the tool's display variant; an unknown variant gives an
                // empty string, which is still measured and drawn.
                switch ((fibonacciRetracementCache).displayVariants)
                {
                    case DataDisplayVariants.Price:
                        text = result;
                        break;
                    case DataDisplayVariants.Percent:
                        text = ToolView.FormatFibonacciText(levelOption.ExtensionLevel, dataToolPoints, dataCacheTool.Symbol.Name) + Strings.PercentSuffix();
                        break;
                    case DataDisplayVariants.PricePercent:
                        text = ToolView.FormatFibonacciText(levelOption.ExtensionLevel, dataToolPoints, dataCacheTool.Symbol.Name) + Strings.PriceSeparatorStart() + result + Strings.PriceSeparatorEnd();
                        break;
                    default:
                        text = string.Empty;
                        break;
                }

                Size size = Size.Round(gr.MeasureString(text, level.CaptionFont));
                // The label is placed left of firstPointX by its measured width plus 14 px, and 5
                // px below the extension line, so its right end sits just before the lines begin.
                Point point = new Point(firstPointX - size.Width - 14, (int)(num4 + 5.0));

                DrawFibonacciText(gr, ww, point.X, point.Y, text, level.CaptionFont, levelOption.ExtensionBorderColor);
            }

            // While the tool is selected, a guide is drawn between points 2 and 3 at point 1's Y,
            // where UpdateScreenPointsALL keeps them.
            if (selection != null && selection.CurrentState == SelectionState.Selected)
                ToolView.DrawLineWithRay(gr, ww, screenPoints[2][0], screenPoints[1][1], screenPoints[3][0], screenPoints[1][1], DrawingRayType.NoRay, extensionPen, extensionPen, false, dataCacheTool.PenHalo);
        }

        /// <summary>
        /// Levels with plain options are always visible; extended levels show only while
        /// ShowBaseLevel is set.
        /// </summary>
        protected override bool IsLevelVisible(FibonacciLevelOptions level)
        {
            IxvevioFibonacciLevelOptions levelOption = level as IxvevioFibonacciLevelOptions;
            if (levelOption == null)
                return true;
            return levelOption.ShowBaseLevel;
        }

        /// <summary>
        /// Adds three show/hide pairs after the base items. A Show item is enabled when at least
        /// one level has that flag off, and a Hide item when at least one has it on. Each action
        /// sets the flag on every level, working over a ToList snapshot of the options.
        /// </summary>
        internal override NativeContextMenu BuildContextMenu(NativeContextMenu menu)
        {
            NativeContextMenu nativeContextMenu = base.BuildContextMenu(menu);

            nativeContextMenu.Items.Add(new NativeMenuSeparator());

            nativeContextMenu.Items.Add(new NativeMenuItem()
            {
                Text = Strings.ShowAllExtensions(),
                Enabled = (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.Count(o => !(o as IxvevioFibonacciLevelOptions).ShowExtension) > 0,
                Action = (NativeMenuItem item) => (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.ToList().ForEach(o =>
                {
                    (o as IxvevioFibonacciLevelOptions).ShowExtension = true;
                })
            });

            nativeContextMenu.Items.Add(new NativeMenuItem()
            {
                Text = Strings.HideAllExtensions(),
                Enabled = (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.Count(o => (o as IxvevioFibonacciLevelOptions).ShowExtension) > 0,
                Action = (NativeMenuItem item) => (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.ToList().ForEach(o =>
                {
                    (o as IxvevioFibonacciLevelOptions).ShowExtension = false;
                })
            });

            nativeContextMenu.Items.Add(new NativeMenuSeparator());

            nativeContextMenu.Items.Add(new NativeMenuItem()
            {
                Text = Strings.ShowAllExtensionLines(),
                Enabled = (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.Count(o => !(o as IxvevioFibonacciLevelOptions).ShowExtensionLine) > 0,
                Action = (NativeMenuItem item) => (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.ToList().ForEach(o =>
                {
                    (o as IxvevioFibonacciLevelOptions).ShowExtensionLine = true;
                })
            });

            nativeContextMenu.Items.Add(new NativeMenuItem()
            {
                Text = Strings.HideAllExtensionLines(),
                Enabled = (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.Count(o => (o as IxvevioFibonacciLevelOptions).ShowExtensionLine) > 0,
                Action = (NativeMenuItem item) => (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.ToList().ForEach(o =>
                {
                    (o as IxvevioFibonacciLevelOptions).ShowExtensionLine = false;
                })
            });

            nativeContextMenu.Items.Add(new NativeMenuSeparator());

            // These two items read ShowBaseLevel, the same flag that IsLevelVisible returns, so
            // they also hide or show the extended levels themselves.
            nativeContextMenu.Items.Add(new NativeMenuItem()
            {
                Text = Strings.ShowAllBaseLevels,
                Enabled = (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.Count(o => !(o as IxvevioFibonacciLevelOptions).ShowBaseLevel) > 0,
                Action = (NativeMenuItem item) => (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.ToList().ForEach(o =>
                {
                    (o as IxvevioFibonacciLevelOptions).ShowBaseLevel = true;
                })
            });

            nativeContextMenu.Items.Add(new NativeMenuItem()
            {
                Text = Strings.HideAllBaseLevels,
                Enabled = (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.Count(o => (o as IxvevioFibonacciLevelOptions).ShowBaseLevel) > 0,
                Action = (NativeMenuItem item) => (dataCacheTool as IxvevioFibonacciRetracementMoveUpDataCacheTool).levelsOptions.ToList().ForEach(o =>
                {
                    (o as IxvevioFibonacciLevelOptions).ShowBaseLevel = false;
                })
            });
            return nativeContextMenu;
        }

        /// <summary>
        /// Forwards every argument to the base unchanged, so moving a point behaves exactly as in
        /// the plain retracement view.
        /// </summary>
        protected override void MoveScreenPoints(ChartWindow ww, int pointNo, double newX, double newY,
            ChartCashItemSeries cashItemSeries = null, bool callFireUpdate = true, bool callUpdateAdditionalPoints = true)
        {
            base.MoveScreenPoints(ww, pointNo, newX, newY, cashItemSeries, callFireUpdate, callUpdateAdditionalPoints);
        }

        public override void UpdateScreenPointsALL(ChartWindow ww, ChartCashItemSeries cashItemSeries = null,
            bool onlyPointLevel = false)
        {
            base.UpdateScreenPointsALL(ww, cashItemSeries, onlyPointLevel);
            // With three points or fewer there are no zone anchors to align.
            if (screenPoints.Length <= 3)
                return;
            // Runs after the base call, so the freshly updated points 2 and 3 are pinned to point
            // 1's Y. The zone anchors and the selection guide then stay on point 1's level.
            screenPoints[2][1] = screenPoints[3][1] = screenPoints[1][1];
        }
    }
}
