/*
 * Removes a chart drawing on request, asking the user first when settings say to. A request for a
 * drawing in the Deleted state goes through a general confirmation whose answer can be remembered.
 * Any other drawing goes straight to Remove, which adds a second confirmation for alert lines. The
 * removal itself, in RemoveDrawing, happens only for DataCacheTool drawings and runs a
 * RemoveDrawingChartCommand through the chart's command processor.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;

namespace TradingPlatform.PresentationLayer.Plugins.Extensions;

public static class ChartExtensions
{
    /// <summary>
    /// Requests the removal of the specified drawing from the chart.
    /// </summary>
    /// <param name="chart">The chart instance from which the drawing is to be removed. Cannot be null.</param>
    /// <param name="drawing">The drawing to remove from the chart. Cannot be null.</param>
    public static void RequestDrawingRemoval(this Chart chart, IDrawing drawing)
    {
        // A null drawing is ignored rather than rejected.
        if (drawing == null)
            return;

        if (drawing.State == DrawingState.Deleted)
        {
            // With confirmation off, a deleted-state drawing is removed only if the remembered
            // answer under RemoveSettingsKey is true. When that key holds false or no bool, the
            // request does nothing.
            if (Application.Instance.Settings.GetSettingValue(CDrawingToolsExtensions.RemoveConfirmationSettingsKey) is bool removeConfirmation && removeConfirmation)
            {
                var messageBoxParameters = new MessageBoxParameters()
                {
                    Message = loc._(CDrawingToolsExtensions.RemoveConfirmationText, default, CDrawingToolsExtensions.RemoveConfirmationText_Shortcut),
                    Buttons = MessageBoxButton.YesNo,
                    AllowShowNextTime = true,
                    NotShowNextTime = false
                };
                // Removal happens only inside this callback, once the message box reports its
                // result.
                messageBoxParameters.Callback = r =>
                {
                    // Ticking "don't show next time" turns confirmation off, and the Yes or No is
                    // stored as the answer used from then on. For example, ticking it and pressing
                    // No makes later requests for deleted drawings do nothing, without asking.
                    Application.Instance.Settings.SetSettingValue(CDrawingToolsExtensions.RemoveConfirmationSettingsKey, !messageBoxParameters.NotShowNextTime);
                    Application.Instance.Settings.SetSettingValue(CDrawingToolsExtensions.RemoveSettingsKey, r == MessageBoxResult.Yes);
                    if (r == MessageBoxResult.Yes)
                        RemoveDrawing(drawing, chart);
                };
                Application.Instance.Notifications.ShowMessageBox(messageBoxParameters);
            }
            else if (Application.Instance.Settings.GetSettingValue(CDrawingToolsExtensions.RemoveSettingsKey) is bool remove && remove)
                Remove(drawing, chart);
        }
        else
            Remove(drawing, chart);
        #region Local methods

        static void Remove(IDrawing drawing, Chart chart)
        {
            // Alert lines get their own question, and here only whether to ask again is saved,
            // never the answer.
            if (drawing is AlertHorizontalLineDataCacheTool)
            {
                if (Application.Instance.Settings.GetSettingValue(CDrawingToolsExtensions.RemoveAlertSettingsKey) is bool removeAlert && removeAlert)
                {
                    var messageBoxParameters = new MessageBoxParameters()
                    {
                        Message = loc._(CDrawingToolsExtensions.RemoveAlertText, default, CDrawingToolsExtensions.RemoveConfirmationText_Shortcut),
                        Buttons = MessageBoxButton.YesNo,
                        AllowShowNextTime = true,
                        NotShowNextTime = false
                    };
                    messageBoxParameters.Callback = r =>
                    {
                        Application.Instance.Settings.SetSettingValue(CDrawingToolsExtensions.RemoveAlertSettingsKey, !messageBoxParameters.NotShowNextTime);

                        if (r != MessageBoxResult.Yes)
                            return;

                        RemoveDrawing(drawing, chart);
                    };
                    Application.Instance.Notifications.ShowMessageBox(messageBoxParameters);
                }
                else
                    RemoveDrawing(drawing, chart);
            }
            else
                RemoveDrawing(drawing, chart);
        }

        static void RemoveDrawing(IDrawing drawing, Chart chart)
        {
            // Drawings that aren't DataCacheTool are skipped, because the command needs the
            // collection the tool belongs to on this chart.
            if (drawing is not DataCacheTool drawingDataCache)
                return;

            var command = new RemoveDrawingChartCommand(drawingDataCache.GetRelatedCollection(chart), drawing);
            chart.CommandProcessor.ExecuteCommand(command);
        }

        #endregion
    }
}
