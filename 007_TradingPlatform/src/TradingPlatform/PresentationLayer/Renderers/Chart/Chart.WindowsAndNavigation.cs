/*
 * Keeps the chart's indicator windows and its plate renderers consistent, and moves the visible
 * bar range in response to navigation, zoom and keyboard input. Indicator renderers are moved to
 * the window their WindowsNumber names. Windows left without a live indicator are removed, and the
 * survivors are renumbered. Visibility and plate renderers are then rebuilt, and the chart is
 * redrawn. Every navigation method goes through CheckAndSeti1, which clamps the requested value
 * and raises the range-changed callback before the buffer is redrawn.
 */
#region Imports

using BusinessLayer = TradingPlatform.BusinessLayer;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Charts.PRORenkoCharts;
using TradingPlatform.PresentationLayer.CrossPlatformCore;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
using TradingPlatform.PresentationLayer.Tools;

#endregion
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// Represents chart.
/// </summary>
public partial class Chart : ChartBase, ICustomizable, IScrollableChart, ICrosshairable, IMvcView<ModelDataType>, BusinessLayer.Chart.IChart
{
    #region Private Methods

    /// <summary>
    /// For every renderer that holds an indicator, builds a fresh instance from the same key and
    /// copies the settings across. The new instance is bound to this chart and to historicalData,
    /// then swapped into the renderer. Renderers with no indicator, or whose key no longer yields
    /// one, are skipped and keep their old instance.
    /// </summary>
    private void RecreateIndicators(HistoricalData historicalData, HistoryRequestParameters historyRequestParameters)
    {
        foreach (ChartIndicatorRenderer ciRenderer in IndicatorRenderers)
        {
            Indicator indicator = ciRenderer.Indicator;
            if (indicator is null)
            {
                continue;
            }

            Indicator indicatorAdded = Core.Instance.Indicators.CreateIndicator(indicator.Key);
            if (indicatorAdded is null)
            {
                continue;
            }

            indicatorAdded.Settings = indicator.Settings;
            indicatorAdded.CurrentChart = this;
            historicalData.AddIndicator(indicatorAdded);
            ciRenderer.ReplaceIndicator(indicatorAdded);
            // Each window's plate renderer may hold a plate for this renderer, so every window's
            // plate is repointed to the new indicator instance.
            for (int w = 0; w < windowsContainer.Windows.Count; w++)
            {
                ChartPlateRenderer plateRenderer = windowsContainer.Windows[w].GetMainThreadRenderer<ChartPlateRenderer>();
                PlateIndicator plate = plateRenderer?.GetPlateIndicator(ciRenderer, false);
                if (plate != null)
                {
                    plate.PTLIndicator = indicatorAdded;
                }
            }
        }
    }

    /// <summary>
    /// Corrects windows with indicators.
    /// </summary>
    public void CorrectIndicatorWindows()
    {
        // The window count is captured first, so windows appended by AddChartWindow below are not
        // scanned in this pass.
        int windowsCountOld = windowsContainer.Windows.Count;
        for (int i = 0; i < windowsCountOld; i++)
        {
            for (int j = 0; j < windowsContainer.Windows[i].IndicatorStorageRenderer.Indicators.Count; j++)
            {
                ChartIndicatorRenderer indicatorRenderer = windowsContainer.Windows[i].IndicatorStorageRenderer.Indicators[j];
                // A renderer whose WindowsNumber differs from the window it sits in is moved to
                // the window it names. The j-- keeps the inner index on the element that shifted
                // into the removed slot.
                if (indicatorRenderer is { WindowsNumber: var num } && num != i)
                {
                    windowsContainer.Windows[i].IndicatorStorageRenderer.Indicators.Remove(indicatorRenderer);
                    j--;
                    // Adds windows until the target index exists. For example, WindowsNumber 4
                    // with 2 windows adds windows 2, 3 and 4.
                    while (indicatorRenderer.WindowsNumber >= windowsContainer.Windows.Count)
                    {
                        AddChartWindow();
                    }
                    windowsContainer.Windows[indicatorRenderer.WindowsNumber].IndicatorStorageRenderer.Indicators.Add(indicatorRenderer);
                }
            }
        }
        int c = windowsContainer.Windows.Count;
        var pw = new List<ChartWindow>();
        // Window 0 is never removed. Any other window whose first renderer is missing or has no
        // indicator is collected first and removed afterwards, so the list is not changed while it
        // is being indexed.
        for (int w = 1; w < c; w++)
        {
            ChartIndicatorRenderer windowIndicatorRenderer = windowsContainer.Windows[w].IndicatorStorageRenderer.Indicators.FirstOrDefault();
            if (windowIndicatorRenderer is null || windowIndicatorRenderer.Indicator is null)
            {
                pw.Add(windowsContainer.Windows[w]);
            }
        }
        for (int w = 0; w < pw.Count; w++)
        {
            RemoveChartWindow(pw[w]);
        }
        // After removals, WindowsNumber is rewritten to match each renderer's actual position,
        // starting from window 1.
        for (int i = 1; i < windowsContainer.Windows.Count; i++)
        {
            for (int j = 0; j < windowsContainer.Windows[i].IndicatorStorageRenderer.Indicators.Count; j++)
            {
                windowsContainer.Windows[i].IndicatorStorageRenderer.Indicators[j].WindowsNumber = i;
            }
        }
        UpdateIndicatorWindowsVisibility();
        RedrawBuffer();
    }
        
    /// <summary>
    /// A window from index 1 upward is shown only if at least one of its renderers has an indicator
    /// and is visible on the current time frame. Window 0 keeps its visibility. Plates and layout
    /// are refreshed even if the loop throws.
    /// </summary>
    private void UpdateIndicatorWindowsVisibility()
    {
        try
        {
            for (int w = 1; w < windowsContainer.Windows.Count; w++)
            {
                List<ChartIndicatorRenderer> renderers = windowsContainer.Windows[w].IndicatorStorageRenderer.Indicators;
                bool visible = false;
                for (int i = 0; i < renderers.Count; i++)
                {
                    if (renderers[i].Indicator is not null && renderers[i] is {IsVisibleOnCurrentTimeFrame: true})
                    {
                        visible = true;
                        break;
                    }
                }
                windowsContainer.Windows[w].Visible = visible;
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }

        CorrectPlateRenderers();
        LayoutWindowsContainers();
    }

    /// <summary>
    /// Window 0 first gets one overlay plate for each chart overlay. Then each window gets plates
    /// for its visible indicators. A plate renderer is created only when a window has overlays
    /// (window 0) or at least one indicator renderer. A window that has neither and no existing
    /// renderer is left without a plate update.
    /// </summary>
    protected virtual void CorrectPlateRenderers()
    {
        int w = windowsContainer.Windows.Count;
        for (int j = 0; j < w; j++)
        {
            ChartPlateRenderer plateRenderer = windowsContainer.Windows[j].GetMainThreadRenderer<ChartPlateRenderer>();
            if (j == 0)
            {
                var plateOverlays = new List<PlateOverlay>();
                // With no overlays, an existing renderer on window 0 still receives an empty list,
                // which clears its overlay plates.
                if (Overlays.Count > 0)
                {
                    if (plateRenderer is null)
                    {
                        plateRenderer = new ChartPlateRenderer(this)
                        {
                            AlignmentMode = PlatesAlignmentMode
                        };
                        windowsContainer.Windows[j].MainThreadRenderers.Add(plateRenderer);
                    }
                    foreach (ChartOverlay overlay in Overlays)
                    {
                        PlateOverlay plate = plateRenderer.GetPlateOverlay(overlay, true);
                        plateOverlays.Add(plate);
                    }
                }
                plateRenderer?.UpdatePlateOverlays(plateOverlays);
            }
            var plates = new List<PlateIndicator>();
            for (int i = 0; i < windowsContainer.Windows[j].IndicatorStorageRenderer.Indicators.Count; i++)
            {
                try
                {
                    // The renderer is created on the first indicator renderer even if that
                    // renderer has no indicator, so it can end up with an empty plate list.
                    if (plateRenderer is null)
                    {
                        plateRenderer = new ChartPlateRenderer(this)
                        {
                            AlignmentMode = PlatesAlignmentMode
                        };
                        windowsContainer.Windows[j].MainThreadRenderers.Add(plateRenderer);
                    }
                    if (windowsContainer.Windows[j].IndicatorStorageRenderer.Indicators[i].Indicator is not null)
                    {
                        {
                            ChartIndicatorRenderer r = windowsContainer.Windows[j].IndicatorStorageRenderer.Indicators[i];
                            if (r is {IsVisibleOnCurrentTimeFrame: false})
                            {
                                // This continue sits inside the try and skips only this renderer,
                                // so hidden indicators get no plate.
                                continue;
                            }
                        }

                        PlateIndicator plate = plateRenderer.GetPlateIndicator(windowsContainer.Windows[j].IndicatorStorageRenderer.Indicators[i], true);
                        plates.Add(plate);
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
            plateRenderer?.UpdatePlateIndicators(plates);
        }

        // Invoked once all windows have had their plates updated.
        낒냱냫?.Invoke();
    }

    /// <summary>
    /// Only indicator scripts are handled. The first renderer in window order whose indicator key
    /// matches the script key is removed and re-added from the script info. The renderer's previous
    /// Visible flag is kept, and other renderers with the same key are left as they are.
    /// </summary>
    private void ReloadIndicatorScript(ScriptInfo scriptInfo, ScriptInfoEventArgs e)
    {
        if (scriptInfo is not IndicatorInfo indInfo)
        {
            return;
        }

        ChartIndicatorRenderer indRenderer = null;
        for (int w = 0; w < windowsContainer.Windows.Count; w++)
        {
            ChartWindow window = windowsContainer.Windows[w];
            for (int i = 0; i < window.IndicatorStorageRenderer.Indicators.Count; i++)
            {
                ChartIndicatorRenderer r = window.IndicatorStorageRenderer.Indicators[i];
                if (r.Indicator is not null && r.Indicator.Key == scriptInfo.Key)
                {
                    indRenderer = r;
                    break;
                }
            }
            if (indRenderer != null)
            {
                break;
            }
        }
        if (indRenderer == null)
        {
            return;
        }
        RemoveIndicator(indRenderer, true, true);
        AddIndicator(indInfo, false, null, null, indRenderer.Visible);
    }

    #endregion

    #region Public Methods

    /// <summary>
    /// Returns a list of selected and hovered tools from all chart windows.
    /// </summary>
    public List<ToolView> AllWindowsHoverAndSelectedTools => ToolsRenderer.GetHoverAndSelectedToolsList();
    public List<ToolView> AllWindowsSelectedTools => ToolsRenderer.GetSelectedToolsList();

    /// <summary>
    /// Builds a drawing tool of the given type for this chart's instrument. The chart's default
    /// availability is applied only when the tool supports global availability. Template defaults
    /// replace the tool's settings only when some exist under the tool's name.
    /// </summary>
    private DataCacheTool MakeDataCacheTool(BusinessLayer.Chart.DrawingType drawingType)
    {
        DataCacheTool dataCacheTool = DataCacheTool.Create(drawingType);
        if (dataCacheTool.SupportGlobalAvailability)
        {
            dataCacheTool.Availability = DefaultDrawingAvailability;
        }

        IList<SettingItem> defaultSettings = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Settings.GetDefaultSettings(TemplateType.Template, dataCacheTool.Name);
        if (defaultSettings != null)
        {
            dataCacheTool.Settings = defaultSettings;
        }
        dataCacheTool.Symbol = Instrument;
        return dataCacheTool;
    }

    /// <summary>
    /// True when there is no series or MainWindow.i1 sits exactly at Count - 1 plus the right
    /// margin in bars. For example, 500 bars with a margin of 5 gives 504.
    /// </summary>
    public bool IsAtTheBegin => MainCashItemSeries is null || MainWindow.i1 == MainCashItemSeries.Count - 1 + MarginRightAsBarsNumber;

    public void ToBegin()
    {
        if (MainCashItemSeries is null)
        {
            return;
        }
        // Sets i1 to that same value. The price axis is then centred on the Close of the bar that
        // historicalData returns at index 0 from SeekOriginHistory.Begin.
        _ = CheckAndSeti1(MainCashItemSeries.Count - 1 + MarginRightAsBarsNumber);
        if (MainCashItemSeries.CashItem.historicalData.Count > 0)
        {
            MainWindow.CenterViewByPrice(MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.Begin][PriceType.Close]);
        }

        RedrawBuffer();
    }

    public void ToEnd()
    {
        if (MainCashItemSeries is null)
        {
            return;
        }
        // Sets i1 to im - 1 and re-fits the price scale of the main window.
        _ = CheckAndSeti1(MainWindow.im - 1);
        MainWindow.AutoFit(false);
        RedrawBuffer();
    }

    public void PageBack()
    {
        if (MainCashItemSeries is null)
        {
            return;
        }
        // Steps back by im. If the result would fall below im, ToEnd is used instead. For example,
        // i1 150 with im 100 gives 50, which is below 100, so ToEnd runs.
        int i1 = (int)Math.Round(MainWindow.i1 - MainWindow.im, 0);
        if (i1 < MainWindow.im)
        {
            ToEnd();
            return;
        }
        _ = CheckAndSeti1(i1);
        MainWindow.AutoFit(false);
        RedrawBuffer();
    }

    public void PageForward()
    {
        if (MainCashItemSeries is null)
        {
            return;
        }

        // Steps forward by im. Past historicalData.Count, ToBegin is used instead.
        var newI1 = (int)Math.Round(MainWindow.i1 + MainWindow.im, 0);
        if (newI1 > MainCashItemSeries.CashItem.historicalData.Count)
        {
            ToBegin();
            return;
        }
        _ = CheckAndSeti1(newI1);
        MainWindow.AutoFit(false);
        RedrawBuffer();
    }

    /// <summary>
    /// Acts only while the cluster renderer is visible. In the state IsClusterMaxView accepts, it
    /// sets XScale to 40 and keeps the view around the last Close. Otherwise it returns via ToBegin
    /// to auto scaling and ZoomAll.
    /// </summary>
    public void ClusterMaxViewSwitch()
    {
        try
        {
            if (VolumeAnalysisRenderersSet is null || !VolumeAnalysisRenderersSet.ClusterVisible)
            {
                return;
            }

            if (IsClusterMaxView())
            {
                MainWindow.CheckAndSetXScale(40);
                MainWindow.ScaleBehavior = ChartWindowScaleBehavior.KeepInView;
                int last = MainCashItemSeries.CashItem.historicalData.Count - 1;
                double p = MainCashItemSeries.CashItem[last][PriceType.Close];
                int pToShow = 15;
                // The vertical range is half the window height divided by 15, measured in
                // aggregation ticks on each side of the price. A 600-pixel window gives 600 / 15 /
                // 2 = 20 ticks above and below.
                int offset = MainWindow.ClientRectangle.Height / pToShow / 2;
                MainWindow.SetMinMaxScale(p + offset * MainCashItemSeries.TickSizeForVolumeAnalysisAggregation, p - offset * MainCashItemSeries.TickSizeForVolumeAnalysisAggregation);
            }
            else
            {
                ToBegin();
                MainWindow.ScaleBehavior = ChartWindowScaleBehavior.Auto;
                MainWindow.ZoomAll();
            }

            RedrawBuffer();
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
    }

    /// <summary>
    /// All five conditions must hold: volume renderers exist, the cluster is visible, XScale is 1,
    /// scale behaviour is not Manual, and IsAtTheBegin holds.
    /// </summary>
    public bool IsClusterMaxView()
    {
        if (VolumeAnalysisRenderersSet == null)
        {
            return false;
        }

        if (!VolumeAnalysisRenderersSet.ClusterVisible)
        {
            return false;
        }

        if (MainWindow.XScale != 1)
        {
            return false;
        }

        if (MainWindow.ScaleBehavior == ChartWindowScaleBehavior.Manual)
        {
            return false;
        }

        if (IsAtTheBegin == false)
        {
            return false;
        }
        return true;
    }

    /// <summary>
    /// A percentage margin is converted into bars across the visible width. For example, width 800,
    /// XScale 8 and MarginRight 5 give ceil(100 * 5 / 100) = 5. Windows narrower than 30 pixels
    /// with any positive margin use 1. Otherwise MarginRight is used as a bar count directly.
    /// </summary>
    private protected virtual int MarginRightAsBarsNumber
    {
        get
        {
            int result;
            if (MarginRightMeasurement == ChartMarginMeasurement.Percentage)
            {
                result = MainWindow.ClientRectangle.Width < 30 && MarginRight > 0
                    ? 1
                    : (int)Math.Ceiling(MainWindow.ClientRectangle.Width / MainWindow.XScale * MarginRight / 100.0);
            }
            else
            {
                result = MarginRight;
            }
            return result;
        }
    }

    /// <summary>
    /// Sets the i1.
    /// </summary>
    /// <param name="newI1">The new i1.</param>
    public bool CheckAndSeti1(double newI1)
    {
        ChartWindow mainWindow = MainWindow;
        ChartCashItemSeries mainCashItemSeries = MainCashItemSeries;
        if (mainCashItemSeries is null)
        {
            return default(bool);
        }

        // A value above Count is capped at Count + im - 2, and a negative value is raised to 0.
        // For example, Count 100 and im 50 turn 200 into 148 and -3 into 0. The method returns
        // false only when there is no series.
        double diff = newI1 - mainCashItemSeries.Count;
        if (diff > 0)
        {
            newI1 = Math.Min(newI1, mainCashItemSeries.Count + mainWindow.im - 2);
        }
        else if (diff < 0)
        {
            newI1 = Math.Max(0, newI1);
        }

        int marginRightAsBarsNumber = MarginRightAsBarsNumber;
        // StickToEnd is set only on an exact match with Count - 1 plus the margin. The value is
        // then truncated to int and listeners are notified.
        mainWindow.StickToEnd = newI1 == mainCashItemSeries.Count - 1 + marginRightAsBarsNumber;
        mainWindow.i1 = (int)newI1;
        CallOnRangeChanged();
        return true;
    }

    /// <summary>
    /// Zooms to the passed rectangle.
    /// </summary>
    /// <param name="r">Rectangle to zoom.</param>
    /// <param name="startPoint">Start point of the rectangle.</param>
    public void ZoomToRectangle(Rectangle r, Point startPoint)
    {
        // A rectangle narrower than one bar's width is ignored.
        if (r.Width < MainWindow.XScale)
        {
            return;
        }

        // The bar just before the one under the right edge becomes the new i1. The X scale is
        // chosen so that the rectangle's bars fill the window. For example, a 200-pixel rectangle
        // at XScale 4 spans 50 bars, so a 1000-pixel window gets XScale 20.
        double rightBorderDataX = MainWindow.PointsConverter.GetDataX(r.Right);
        double newI1 = MainCashItemSeries.FindIntervalExactly((long)rightBorderDataX) - 1;
        double barsInRectangle = r.Width / MainWindow.XScale;
        double xScale = MainWindow.ClientRectangle.Width / barsInRectangle;
        MainWindow.CheckAndSetXScale((int)Math.Round(xScale));
        _ = CheckAndSeti1((int)Math.Round(newI1));

        // Only the window under the start point takes the rectangle's price range in Manual mode.
        // Other windows already in Manual mode are re-fitted so they do not keep a stale range.
        ChartWindow windowByPoint = GetWindowByPoint(startPoint);
        if (windowByPoint is not null)
        {
            for (var i = 0; i < windowsContainer.Windows.Count; ++i)
            {
                ChartWindow window = windowsContainer.Windows[i];
                if (window == windowByPoint)
                {
                    windowByPoint.ScaleBehavior = ChartWindowScaleBehavior.Manual;
                    windowByPoint.FmaxFloatY = windowByPoint.PointsConverter.GetDataY(r.Top);
                    windowByPoint.FminFloatY = windowByPoint.PointsConverter.GetDataY(r.Bottom);
                }
                else if (window.ScaleBehavior == ChartWindowScaleBehavior.Manual)
                {
                    window.AutoFit(false);
                }
            }
        }

        RedrawBuffer();
    }

    public override void ProcessKeyDown(NativeKeyEventArgs keyData)
    {
        switch (keyData.Key)
        {
            case NativeKey.Escape:
                CancelAction(CancelReason.EscapePressed);
                keyData.Handled = true;
                return;
            case NativeKey.Delete:
                CommandProcessor.ExecuteCommand(new RemoveSelectedDrawingsChartCommand(this));
                RedrawBuffer();
                keyData.Handled = true;
                return;
            case NativeKey.A:
                // The modifier comparison is by equality, so Ctrl+Shift+A does not select all. The
                // same applies to Z and Y.
                if (keyData.Modifiers == NativeModifierKeys.Control)
                {
                    SelectAllTools();
                    RedrawBuffer();
                    keyData.Handled = true;
                    return;
                }
                break;
            case NativeKey.Z:
                if (keyData.Modifiers == NativeModifierKeys.Control && CommandProcessor is not null)
                { 
                    // Undo and redo run on a thread-pool task that is not awaited, and the key is
                    // marked handled at once.
                    Task.Run(CommandProcessor.Undo);
                    keyData.Handled = true;
                    return;
                }
                break;
            case NativeKey.Y:
                if (keyData.Modifiers == NativeModifierKeys.Control && CommandProcessor is not null)
                { 
                    Task.Run(CommandProcessor.Redo);
                    keyData.Handled = true;
                    return;
                }
                break;
        }
        // Keys not handled above, and letters pressed without plain Control, go to the base
        // handler.
        base.ProcessKeyDown(keyData);
    }

    public override void ProcessKeyUp(NativeKeyEventArgs e)
    {
        if (ActionWasContinuedByPressedCTRL)
        {
            // Releasing either Control key ends an action that Control had continued, and clears
            // the flag so the next release goes to the base handler.
            if (e.Key is NativeKey.ControlLeft or NativeKey.ControlRight)
            {
                ActionWasContinuedByPressedCTRL = false;
                CancelAction(CancelReason.Unknown);
                e.Handled = true;
                return;
            }
        }

        base.ProcessKeyUp(e);
    }

    #endregion

    #region Process Methods

    private void SelectAllTools()
    {
        ToolsRenderer?.SelectAllTools();
    }


    #endregion

    #region Implementation of IScrollableChart

    ChartWindow IScrollableChart.MainWindow => MainWindow;

    /// <summary>
    /// Both directions report the same bar count: im rounded, minus one.
    /// </summary>
    int IScrollableChart.BarsToRight
    {
        get
        {
            return (int)Math.Round(MainWindow.im, 0) - 1;
        }
    }

    int IScrollableChart.BarsToLeft
    {
        get
        {
            return (int)Math.Round(MainWindow.im, 0) - 1;
        }
    }

    public void EnsureVisible(DateTime time, EnsureVisibleType ensureVisibleType)
    {
        if (MainCashItemSeries is null)
        {
            return;
        }

        // Index 0 or below is ignored. A bar strictly between i1 - im and i1 needs no move, unless
        // the left-border mode is requested.
        var index = (int)MainWindow.PointsConverter.GetBarIndex(time.Ticks);
        if (index > 0)
        {
            if (index < MainWindow.i1 && index > MainWindow.i1 - MainWindow.im && ensureVisibleType != EnsureVisibleType.LeftBorderWithOfsset)
            {
                return;
            }
            // Middle shifts the index by im / 2, and LeftBorderWithOfsset by 20% of im. For
            // example, with im 100 and index 300, these give 350 and 320. CheckAndSeti1 is called
            // only if the value changes.
            if (ensureVisibleType == EnsureVisibleType.Middle)
            {
                index = (int)(index + MainWindow.im / 2);
            }
            if (ensureVisibleType == EnsureVisibleType.LeftBorderWithOfsset)
            {
                index = (int)(index + MainWindow.im * 0.2);
            }
            int i1 = index;
            if (i1 != MainWindow.i1)
            {
                _ = CheckAndSeti1(i1);
            }
        }
    }

    #endregion

    #region ICrosshairable

    ChartNumberScaleRendererSettings ICrosshairable.priceScaleRendererSettings => priceScaleRendererSettings;

    ChartBaseScaleRendererSettings ICrosshairable.timeScaleRendererSettings => timeScaleRendererSettings;

    Rectangle ICrosshairable.TimeScaleRect => windowsContainer.timeScaleRenderer.Rectangle;

    #endregion
}
