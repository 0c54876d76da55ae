/*
 * Draws a price-targets tool from four points. Points 0 and 1 form a horizontal middle line.
 * Points 2 and 3 are targets below and above it, placed at the line's horizontal midpoint. Each
 * Draw keeps this shape: it forces point 1 onto point 0's Y, clamps the targets away from the
 * line, sets the long/short mode, and passes the resulting screen coordinates to a
 * PriceTargetsView. It then draws the view's up and down areas, any cross extensions and arrows,
 * and the three labels. MoveScreenPoints keeps the same constraints while dragging, and the
 * context menu switches the label view mode.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using PriceTargetsVisualizationCore;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Implements drawing of a simple Price Targets
    /// </summary>
    public class PriceTargetsToolView : ToolView
    {
        /// <summary>
        /// Assigned to BilletsCount in the constructor.
        /// </summary>
        private const int DefaultBilletsCount = 3;
        /// <summary>
        /// Gap in pixels between left-aligned labels and the middle line's start.
        /// </summary>
        private const int LabelIndent = 10;
        /// <summary>
        /// Gap in pixels between right-aligned labels and the middle line's end.
        /// </summary>
        private const int offset = 5;

        /// <summary>
        /// Last tool colour applied to the derived colours. It starts as the default Color, so the
        /// first Draw applies it.
        /// </summary>
        private Color priceTargetsColor;
        private PriceTargetsDataCacheTool priceTargetsDataCacheTool;
        private PriceTargetsView priceTargetsView;

        public override string Title => Loc.PriceTargetsTool;

        /// <summary>
        /// True until the first Draw with PointsInitialized 2. Only that pass enforces the 16-pixel
        /// minimum gap between targets and the middle line.
        /// </summary>
        private bool isInitialized = true;

        public PriceTargetsToolView(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
            priceTargetsDataCacheTool = dataCacheTool as PriceTargetsDataCacheTool;
            BilletsCount = DefaultBilletsCount;
            // The view object owns the derived areas and label texts used by Draw and
            // IsSelectCheck.
            priceTargetsView = new PriceTargetsView(priceTargetsDataCacheTool);
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Without a window or parameters no coordinates can be converted, so nothing is drawn.
            if (ww == null || param == null) return;

            if (!priceTargetsView.IsInitialized())
            {
                priceTargetsView.Initialize(ww, param);
            }

            // The halo, font and arrow colours are derived only when the tool's colour differs
            // from the last one applied.
            if (!priceTargetsColor.Equals(priceTargetsDataCacheTool.Color))
            {
                priceTargetsDataCacheTool.BilletColor = param.EvnorixChart.DrawingToolSelectionHaloColor;
                priceTargetsDataCacheTool.FontColor = priceTargetsDataCacheTool.Color;
                priceTargetsDataCacheTool.ArrowPen.Color = priceTargetsDataCacheTool.Color;
                priceTargetsColor = priceTargetsDataCacheTool.Color;
            }

            if (dataCacheTool.PointsInitialized == 1)
            {
                // While only the first point is placed, the mode is Long when point 0 is above
                // point 3 on screen (smaller Y), and Short otherwise.
                priceTargetsDataCacheTool.SelectedMode = screenPoints[0][1] < screenPoints[3][1] 
                    ? PriceTargetsDataCacheTool.PriceTargetsMode.Long 
                    : PriceTargetsDataCacheTool.PriceTargetsMode.Short;
            }
            bool normalizedTop = false;
            bool normalizedBottom = false;

            if (dataCacheTool.PointsInitialized == 2)
            {
                var indentDistance = isInitialized ? 16 : 0;
                // Screen Y grows downward, so point 2 is kept at least indentDistance below the
                // middle line. The matching data price is written back so the stored point follows
                // the clamp.
                if (screenPoints[2][1] < screenPoints[0][1] + indentDistance)
                {
                    screenPoints[2][1] = screenPoints[0][1] + indentDistance;
                    dataCacheTool.Points[2][1] = ww.PointsConverter.GetDataY(screenPoints[2][1]);
                    normalizedTop = true;
                }
                // Point 3 is mirrored: it is kept at least indentDistance above the middle line.
                if (screenPoints[3][1] > screenPoints[0][1] - indentDistance)
                {
                    screenPoints[3][1] = screenPoints[0][1] - indentDistance;
                    dataCacheTool.Points[3][1] = ww.PointsConverter.GetDataY(screenPoints[3][1]);
                    normalizedBottom = true;
                }
                isInitialized = false;
            }
            // Forces the middle line to be horizontal at point 0's level.
            screenPoints[1][1] = screenPoints[0][1];

            var middleLineStartX = Math.Min(screenPoints[0][0], screenPoints[1][0]);
            var middleLineEndX = Math.Max(screenPoints[0][0], screenPoints[1][0]);
            // Both targets share the middle line's midpoint X. For example, ends at X 100 and 300
            // give 200.
            var commonX = middleLineStartX + Math.Abs(screenPoints[0][0] - screenPoints[1][0]) / 2;
            screenPoints[2][0] = commonX;
            screenPoints[3][0] = commonX;

            // The middle Y comes from point 0's stored price. Each target uses the screen Y
            // clamped in this pass if it was adjusted, and otherwise the screen Y of its stored
            // price.
            var coordinates = new Coordinates
            {
                MiddleLineStart = new PointF(middleLineStartX, (float)ww.PointsConverter.GetScreenY(dataCacheTool.Points[0][1])),
                MiddleLineEnd = new PointF(middleLineEndX, (float)ww.PointsConverter.GetScreenY(dataCacheTool.Points[0][1])),
                UpperLineStart = new PointF(middleLineStartX, normalizedBottom ? screenPoints[3][1] : (float)ww.PointsConverter.GetScreenY(dataCacheTool.Points[3][1])),
                LowerLineStart = new PointF(middleLineStartX, normalizedTop ? screenPoints[2][1] : (float)ww.PointsConverter.GetScreenY(dataCacheTool.Points[2][1])),
            };

            priceTargetsView.Update(coordinates);

            DrawLineWithRay(gr, ww, coordinates.MiddleLineStart.X, coordinates.MiddleLineStart.Y, coordinates.MiddleLineEnd.X, coordinates.MiddleLineEnd.Y,
                dataCacheTool.RayType, dataCacheTool.Pen, dataCacheTool.PenRay, false, dataCacheTool.PenHalo);
            if (Selection.CurrentState == SelectionState.Selected)
            {
                DrawAllPoints(gr, ww);
            }
            // A hidden tool still shows its middle line and handles, but not its areas, extensions
            // or labels.
            if (dataCacheTool.IsHidden) return;

            DrawingHelper.FillPolygon(gr, priceTargetsDataCacheTool.UpAreaBrush, ConvertToPoints(priceTargetsView.UpArea.TargetRectangle), priceTargetsView.UpArea.TargetRectangle);
            DrawingHelper.FillPolygon(gr, priceTargetsDataCacheTool.DownAreaBrush, ConvertToPoints(priceTargetsView.DownArea.TargetRectangle), priceTargetsView.DownArea.TargetRectangle);

            // The cross rectangle and arrow are drawn only after the view has set a cross
            // rectangle for that area.
            if (priceTargetsView.UpArea.LimitationsReached())
            {
                DrawingHelper.FillPolygon(gr, priceTargetsDataCacheTool.UpAreaBrush, ConvertToPoints(priceTargetsView.UpArea.CrossRectangle), priceTargetsView.UpArea.CrossRectangle);
                var start = priceTargetsView.UpArea.Arrow.Start;
                var end = priceTargetsView.UpArea.Arrow.End;

                DrawLineWithRay(gr, ww, start.X, start.Y, end.X, end.Y, DrawingRayType.NoRay, priceTargetsDataCacheTool.ArrowPen, null, false, null);
            }

            if (priceTargetsView.DownArea.LimitationsReached())
            {
                DrawingHelper.FillPolygon(gr, priceTargetsDataCacheTool.DownAreaBrush, ConvertToPoints(priceTargetsView.DownArea.CrossRectangle), priceTargetsView.DownArea.CrossRectangle);
                var start = priceTargetsView.DownArea.Arrow.Start;
                var end = priceTargetsView.DownArea.Arrow.End;

                DrawLineWithRay(gr, ww, start.X, start.Y, end.X, end.Y, DrawingRayType.NoRay, priceTargetsDataCacheTool.ArrowPen, null, false, null);
            }

            // Labels are shown when always-show is on, or while the tool is hovered or selected.
            var shouldDrawAlways = priceTargetsDataCacheTool.EnableAlwaysShowStats || 
                                   (Selection.CurrentState == SelectionState.Hovered || Selection.CurrentState == SelectionState.Selected);

            if (priceTargetsDataCacheTool.LabelView != PriceTargetsDataCacheTool.LabelViewValue.NoShow && shouldDrawAlways)
            {
                // div sets how much of the text width is subtracted from the anchor X. Centre uses
                // 2, so text 80 wide at commonX 200 starts at 160. Left uses 1, ending the text
                // LabelIndent before the line. Right uses 100000, which makes the shift
                // practically zero, so the text starts offset pixels past the line's end.
                var indent = commonX;
                var div = 2;
                if (priceTargetsDataCacheTool.LabelPosition == PriceTargetsDataCacheTool.LabelPositionValue.Left)
                {
                    indent = middleLineStartX - LabelIndent;
                    div = 1;
                }
                else if (priceTargetsDataCacheTool.LabelPosition == PriceTargetsDataCacheTool.LabelPositionValue.Right)
                {
                    indent = middleLineEndX + offset;
                    div = 100000;
                }
                // The upper label sits 1.7 font heights above the upper target, the middle label
                // is raised by a font height divided by 1.6, and the lower label sits half a font
                // height below the lower target.
                var labelUpperText = new Point(
                    indent - (int)gr.MeasureString(priceTargetsView.LabelUpperText, priceTargetsDataCacheTool.Font).Width / div,
                    (int)coordinates.UpperLineStart.Y - (int)(priceTargetsDataCacheTool.Font.Height * 1.7));
                var labelMiddleText = new Point(
                    indent - (int)gr.MeasureString(priceTargetsView.LabelMiddleText, priceTargetsDataCacheTool.Font).Width / div,
                    (int)coordinates.MiddleLineStart.Y - (int)(priceTargetsDataCacheTool.Font.Height / 1.6));
                var labelLowerText = new Point(
                    indent - (int)gr.MeasureString(priceTargetsView.LabelLowerText, priceTargetsDataCacheTool.Font).Width / div,
                    (int)coordinates.LowerLineStart.Y + priceTargetsDataCacheTool.Font.Height / 2);

                DrawBilletWithText(gr, priceTargetsView.LabelUpperText, priceTargetsDataCacheTool.Font, labelUpperText, priceTargetsDataCacheTool.FontColor);
                DrawBilletWithText(gr, priceTargetsView.LabelMiddleText, priceTargetsDataCacheTool.Font, labelMiddleText, priceTargetsDataCacheTool.FontColor);
                DrawBilletWithText(gr, priceTargetsView.LabelLowerText, priceTargetsDataCacheTool.Font, labelLowerText, priceTargetsDataCacheTool.FontColor);
            }
        }

        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // The areas come from the last Update in Draw. Outside them, the base check for lines
            // and points decides.
            if (priceTargetsView.UpArea.TargetRectangle.Contains(x, y) || 
                priceTargetsView.DownArea.TargetRectangle.Contains(x, y))
            {
                return true;
            }

            return base.IsSelectCheck(x, y, screenRect);
        }

        protected override void MoveScreenPoints(ChartWindow ww, int pointNo, double newX, double newY, ChartCashItemSeries cashItemSeries = null,
            bool callFireUpdate = true, bool callUpdateAdditionalPoints = true)
        {
            // The constraints apply only while a point is actively being dragged.
            if (movement.ActivePointIndex != -1)
            {
                if (pointNo == 1 || pointNo == 0)
                {
                    // Keeps the middle line at least 16 pixels from both targets. For example,
                    // with point 2 at Y 300, a requested Y of 290 becomes 284.
                    if (screenPoints[2][1] <= newY + 16) newY = screenPoints[2][1] - 16;
                    if (screenPoints[3][1] >= newY - 16) newY = screenPoints[3][1] + 16;
                    // Moves the other middle-line point to the same Y, keeping its own X, so the
                    // line stays horizontal.
                    var index = pointNo == 1 ? 0 : 1;
                    base.MoveScreenPoints(ww, index, screenPoints[index][0], newY, cashItemSeries, callFireUpdate, callUpdateAdditionalPoints);
                }

            }

            base.MoveScreenPoints(ww, pointNo, newX, newY, cashItemSeries, callFireUpdate, callUpdateAdditionalPoints);
        }

        private Point[] ConvertToPoints(Rectangle area)
        {
            // Corners are listed top-left, bottom-left, bottom-right, top-right to form the fill
            // polygon.
            return new[]
            {
                area.Location,
                new Point(area.X, area.Y + area.Height),
                new Point(area.X + area.Width, area.Y + area.Height),
                new Point(area.X + area.Width, area.Y)
            };
        }

        internal override NativeContextMenu BuildContextMenu(NativeContextMenu contextMenu)
        {
            // Adds a label-view submenu with three checkable items, where only the current
            // LabelView is checked.
            contextMenu.Items.Add(new NativeMenuItem
            {
                Items = new List<NativeMenuItem>
                    {
                        new NativeMenuItem
                        {
                            Text = loc._(Strings.Common, null, Strings.LocalizationGroup), IsCheckable = true, 
                            Checked = priceTargetsDataCacheTool.LabelView == PriceTargetsDataCacheTool.LabelViewValue.Common, 
                            Action = PriceTargetOptionHandler
                        },
                        new NativeMenuItem
                        {
                            Text = loc._(Strings.ExtendedStats, null, Strings.LocalizationGroup), IsCheckable = true, 
                            Checked = priceTargetsDataCacheTool.LabelView == PriceTargetsDataCacheTool.LabelViewValue.Extended, 
                            Action = PriceTargetOptionHandler2
                        },
                        new NativeMenuItem
                        {
                            Text = loc._(Strings.NoShow, null, Strings.LocalizationGroup), IsCheckable = true, 
                            Checked = priceTargetsDataCacheTool.LabelView == PriceTargetsDataCacheTool.LabelViewValue.NoShow, 
                            Action = PriceTargetOptionHandler3
                        },
                    },
                Text = loc._(Strings.LabelView, null, Strings.LocalizationGroup)
            });

            return contextMenu;
        }

        private void PriceTargetOptionHandler(NativeMenuItem menuItem)
        {
            // Each handler only sets LabelView, and the next Draw reads it to decide whether to
            // draw the labels.
            priceTargetsDataCacheTool.LabelView = PriceTargetsDataCacheTool.LabelViewValue.Common;
        }

        private void PriceTargetOptionHandler2(NativeMenuItem menuItem)
        {
            priceTargetsDataCacheTool.LabelView = PriceTargetsDataCacheTool.LabelViewValue.Extended;
        }

        private void PriceTargetOptionHandler3(NativeMenuItem menuItem)
        {
            priceTargetsDataCacheTool.LabelView = PriceTargetsDataCacheTool.LabelViewValue.NoShow;
        }
    }
}
