/*
 * Draws a Fibonacci price extension tool whose levels can carry an extra extension level. After
 * the base level's own info is drawn, each qualifying level gets a horizontal line at its base
 * price, a shorter line at its extension price, a rectangle between the two prices, a label and a
 * price or percent caption. Prices come from the Fibonacci cache tool and pass through the chart's
 * absolute, relative or log converter before becoming screen Y values. IsLevelVisible hides base
 * levels whose ShowBaseLevel is off, and the context menu adds bulk toggles that set ShowExtension
 * or ShowBaseLevel on every level.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.ChartModel;
using TradingPlatform.BusinessLayer.ConverterBuilder;
using TradingPlatform.BusinessLayer.Service.UI;
using TradingPlatform.BusinessLayer.StudyModel;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class IxvevioFibonacciPriceExtensionToolView : FibonacciPriceExpansionToolView
    {
        public override string Title => DrawingType.IxvevioFibonacciPriceExtension.GetDescription();

        public IxvevioFibonacciPriceExtensionToolView(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
        }

        protected override void DrawFibLevelAdditionalInfo(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param, FibonacciLevelOptions level)
        {
            // The base level info is drawn first, so the early return below only skips the
            // extension part.
            base.DrawFibLevelAdditionalInfo(gr, ww, param, level);

            IxvevioFibonacciLevelOptions ixvevioLevel = level as IxvevioFibonacciLevelOptions;
            // Nothing extra is drawn for plain Fibonacci levels, for levels with the extension
            // hidden, or for an extension level of 0.
            if (ixvevioLevel == null || !ixvevioLevel.ShowExtension || ixvevioLevel.ExtensionLevel == 0)
            {
                return;
            }
            SolidBrush backgroundBrush = new SolidBrush(ixvevioLevel.ExtensionBackColor);
            Pen borderPen = new Pen(ixvevioLevel.ExtensionBorderColor);

            FibonacciRetracementDataCacheTool fibTool = dataCacheTool as FibonacciRetracementDataCacheTool;
            var displayPoints = dataCacheTool.Points;

            double basePrice = fibTool.CalculatePriceByLevel(level.Level, false);
            double extensionPrice = fibTool.CalculatePriceByLevel(ixvevioLevel.ExtensionLevel, false);

            int baseY = 0;
            double extensionY = 0;

            // Only the main window uses the series data type. Other windows get the enum's zero
            // value, and if that value matches none of the cases below, baseY and extensionY both
            // stay 0.
            var active = ww.IsMainWindow ? (ChartCashItemSeriesDataType)param.EvnorixChart.cashItemSeriesSettings.DataType : 0;
            var rect = ww.ClientRectangle;
            // The base line spans five times the horizontal distance between the two anchor
            // points, starts at the leftmost anchor and is clipped at the client rectangle's right
            // edge. For example, anchors at x 100 and 160 give width 60, left 100 and right
            // min(400, rect.Right).
            var width = Math.Abs(this.screenPoints[1][0] - this.screenPoints[0][0]);
            var left = Math.Min(this.screenPoints[0][0], this.screenPoints[1][0]);
            var right = Math.Min(width * 5 + left, rect.Right);

            // Each price is first transformed to the series' scale (no transform for absolute),
            // then converted to a screen Y and truncated to an integer.
            switch (active)
            {
                case ChartCashItemSeriesDataType.Absolute:
                    {
                        baseY = (int)ww.PointsConverter.GetScreenY(basePrice);
                        extensionY = (int)ww.PointsConverter.GetScreenY(extensionPrice);
                        break;
                    }
                case ChartCashItemSeriesDataType.Relative:
                    {
                        baseY = (int)ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(basePrice));
                        extensionY = (int)ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(extensionPrice));
                        break;
                    }
                case ChartCashItemSeriesDataType.Log:
                    {
                        baseY = (int)ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.logDataConverter.Calculate(basePrice));
                        extensionY = (int)ww.PointsConverter.GetScreenY(param.EvnorixChart.cashItemSeriesSettings.logDataConverter.Calculate(extensionPrice));
                        break;
                    }
            }

            // Calculate start and end points of extension line and rectangle
            int xLeftExt = Math.Min(this.screenPoints[0][0], this.screenPoints[1][0]);
            int xRightExt = Math.Max(this.screenPoints[0][0], this.screenPoints[1][0]);

            // Each horizontal line is drawn only when its Y lies strictly inside the client
            // rectangle's vertical span. The rectangle and the texts below are drawn either way.
            if (baseY > rect.Y && baseY < rect.Y + rect.Height)
            {
                DrawLineWithRay(gr, ww, left, baseY, right, baseY, DrawingRayType.NoRay, borderPen, borderPen, false, this.dataCacheTool.PenHalo);
            }

            if (extensionY > rect.Y && extensionY < rect.Y + rect.Height)
            {
                // The extension line starts at the rightmost anchor rather than at left, so it
                // covers only the part to the right of the anchors.
                DrawLineWithRay(gr, ww, xRightExt, extensionY, right, extensionY, DrawingRayType.NoRay, borderPen, borderPen, false, this.dataCacheTool.PenHalo);
            }

            // The rectangle begins at the rightmost anchor, is as wide as the anchor spacing and
            // spans from the higher to the lower of the two Y values. For example, anchors at 100
            // and 160 give a rectangle from x 160 to 220.
            Rectangle backgroundExtensionRectangle = new Rectangle(xRightExt, (int)Math.Min(extensionY, baseY), xRightExt - xLeftExt, (int)Math.Abs(extensionY - baseY));

            // A Color.Empty background means no fill, but the border is still drawn.
            if (!backgroundBrush.Color.IsEmpty)
            {
                gr.FillRectangle(backgroundBrush, backgroundExtensionRectangle);
            }
            
            gr.DrawRectangle(borderPen, backgroundExtensionRectangle);

            StringFormat format = new StringFormat()
            {
                LineAlignment = StringAlignment.Center,
                Alignment = StringAlignment.Far
            };
            Font foNameLabelFont = new Font(DrawingPanelChart.LegendFontName, 7, FontStyle.Regular);

            // The label is right-aligned to the rectangle's right edge (2 * xRightExt - xLeftExt)
            // and vertically centred 10 px below the base line.
            gr.DrawString(ixvevioLevel.ExtensionLabel, foNameLabelFont, borderPen.Brush, xRightExt + xRightExt - xLeftExt, baseY + 10, format);

            string value;
            string priceText = dataCacheTool.Symbol.FormatPrice(extensionPrice);

            // The caption follows the tool's display variant: the formatted extension price, the
            // Fibonacci percent text, or both. Any other variant gives an empty caption.
            switch (((FibonacciRetracementDataCacheTool)this.dataCacheTool).displayVariants)
            {
                case DataDisplayVariants.Price:
                    value = priceText;
                    break;
                case DataDisplayVariants.Percent:
                    value = ToolView.FormatFibonacciText(ixvevioLevel.ExtensionLevel, displayPoints, dataCacheTool.Symbol.Name) + " - ";
                    break;
                case DataDisplayVariants.PricePercent:
                    value = ToolView.FormatFibonacciText(ixvevioLevel.ExtensionLevel, displayPoints, dataCacheTool.Symbol.Name) + ", " + priceText + ")";
                    break;
                default:
                    value = string.Empty;
                    break;
            }

            // The caption is placed to the left of left by its measured width plus 14 px, and 5 px
            // below the extension line. For example, a 50 px wide caption with left 100 starts at
            // x 36.
            var textSize = Size.Round(gr.MeasureString(value, level.CaptionFont));
            Point textCoord = new Point(left - textSize.Width - 14, (int)(extensionY + 5));
            DrawFibonacciText(gr, ww, textCoord.X, textCoord.Y, value, level.CaptionFont, ixvevioLevel.ExtensionBorderColor);
        }

        protected override bool IsLevelVisible(FibonacciLevelOptions level)
        {
            // Levels that are not Ixvevio levels are always visible; Ixvevio levels follow
            // ShowBaseLevel.
            var ixvevioLevel = level as IxvevioFibonacciLevelOptions;
            return ixvevioLevel == null || ixvevioLevel.ShowBaseLevel;
        }

        /// <summary>
        /// Adds bulk show/hide toggles for extension and base levels. Every level must be a
        /// IxvevioFibonacciLevelOptions, or the casts throw.
        /// </summary>
        internal override NativeContextMenu BuildContextMenu(NativeContextMenu menu)
        {
            // The base menu items come first, and the four toggles follow in two groups, each
            // preceded by a separator.
            NativeContextMenu contextMenu = base.BuildContextMenu(menu);
            contextMenu.Items.Add(new NativeMenuSeparator());
            // Each item's Enabled state is computed once, when the menu is built. A Show item is
            // enabled only when at least one level has the flag off, and a Hide item only when at
            // least one has it on. The action walks a ToList copy of levelsOptions and sets the
            // flag on each option object.
            contextMenu.Items.Add(new NativeMenuItem
            {
                Text = Strings.ShowAllExtensionLevels,
                Enabled = ((IxvevioFibonacciPriceExtensionDataCacheTool)this.dataCacheTool).levelsOptions.Count(delegate (FibonacciLevelOptions option) { return !((IxvevioFibonacciLevelOptions)option).ShowExtension; }) > 0,
                Action = delegate (NativeMenuItem item) { ((IxvevioFibonacciPriceExtensionDataCacheTool)this.dataCacheTool).levelsOptions.ToList().ForEach(delegate (FibonacciLevelOptions option) { ((IxvevioFibonacciLevelOptions)option).ShowExtension = true; }); },
            });
            contextMenu.Items.Add(new NativeMenuItem
            {
                Text = Strings.HideAllExtensionLevels,
                Enabled = ((IxvevioFibonacciPriceExtensionDataCacheTool)this.dataCacheTool).levelsOptions.Count(delegate (FibonacciLevelOptions option) { return ((IxvevioFibonacciLevelOptions)option).ShowExtension; }) > 0,
                Action = delegate (NativeMenuItem item) { ((IxvevioFibonacciPriceExtensionDataCacheTool)this.dataCacheTool).levelsOptions.ToList().ForEach(delegate (FibonacciLevelOptions option) { ((IxvevioFibonacciLevelOptions)option).ShowExtension = false; }); },
            });
            contextMenu.Items.Add(new NativeMenuSeparator());
            contextMenu.Items.Add(new NativeMenuItem
            {
                Text = Strings.ShowAllBaseLevels,
                Enabled = ((IxvevioFibonacciPriceExtensionDataCacheTool)this.dataCacheTool).levelsOptions.Count(delegate (FibonacciLevelOptions option) { return !((IxvevioFibonacciLevelOptions)option).ShowBaseLevel; }) > 0,
                Action = delegate (NativeMenuItem item) { ((IxvevioFibonacciPriceExtensionDataCacheTool)this.dataCacheTool).levelsOptions.ToList().ForEach(delegate (FibonacciLevelOptions option) { ((IxvevioFibonacciLevelOptions)option).ShowBaseLevel = true; }); },
            });
            contextMenu.Items.Add(new NativeMenuItem
            {
                Text = Strings.HideAllBaseLevels,
                Enabled = ((IxvevioFibonacciPriceExtensionDataCacheTool)this.dataCacheTool).levelsOptions.Count(delegate (FibonacciLevelOptions option) { return ((IxvevioFibonacciLevelOptions)option).ShowBaseLevel; }) > 0,
                Action = delegate (NativeMenuItem item) { ((IxvevioFibonacciPriceExtensionDataCacheTool)this.dataCacheTool).levelsOptions.ToList().ForEach(delegate (FibonacciLevelOptions option) { ((IxvevioFibonacciLevelOptions)option).ShowBaseLevel = false; }); },
            });
            return contextMenu;
        }
    }
}
