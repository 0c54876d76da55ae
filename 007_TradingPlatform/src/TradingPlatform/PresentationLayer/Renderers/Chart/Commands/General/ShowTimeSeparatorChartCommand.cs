/*
 * Toggles the visibility of one kind of date separator on the chart's time scale. The separator
 * kind is fixed at construction and selects, in IsActive, VisualName and Execute, which of seven
 * separator settings to read, name or flip. The time scale renderer is looked up once from the
 * chart's windows container and kept. The chart is kept for the DOM-surface check and the undo
 * guards. Undo and Redo both call Execute, since flipping the same setting twice restores the
 * starting state.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class ShowTimeSeparatorChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
    {
        private Chart chart;
        /// <summary>
        /// Captured in the constructor; if the chart or its windows container is null, this stays
        /// null and the command is hidden, disabled and unchecked.
        /// </summary>
        private ChartTimeScaleRenderer timeScaleRenderer;
        /// <summary>
        /// Readonly, so IsActive, VisualName and Execute always address the same separator setting
        /// for one instance.
        /// </summary>
        private readonly DateSeparatorType dateSeparatorType;
        public bool IsActive
        {
            get
            {
                // Without a time scale renderer there is no setting to read, so the item reads as
                // unchecked.
                if (timeScaleRenderer == null)
                {
                    return false;
                }
                switch (dateSeparatorType)
                {
                    case DateSeparatorType.Minute:
                        return timeScaleRenderer.settings.MinuteSeparatorSettings.Visibility;
                    case DateSeparatorType.Hour:
                        return timeScaleRenderer.settings.HourSeparatorSettings.Visibility;
                    case DateSeparatorType.Day:
                        return timeScaleRenderer.settings.DaySeparatorSettings.Visibility;
                    case DateSeparatorType.Week:
                        return timeScaleRenderer.settings.WeekSeparatorSettings.Visibility;
                    case DateSeparatorType.Month:
                        return timeScaleRenderer.settings.MonthSeparatorSettings.Visibility;
                    case DateSeparatorType.Year:
                        return timeScaleRenderer.settings.YearSeparatorSettings.Visibility;
                    case DateSeparatorType.Session:
                        return timeScaleRenderer.settings.SessionSeparatorSettings.Visibility;
                }
                // A separator kind outside the seven handled cases reads as unchecked.
                return false;
            }
        }
        public bool Visible
        {
            get
            {
                // The item is hidden on DOM-surface charts even when a time scale renderer exists;
                // TPO charts are not excluded here.
                return timeScaleRenderer != null && !(chart is TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceChart);
            }
        }
        public bool Enabled
        {
            get
            {
                return timeScaleRenderer != null;
            }
        }
        public string VisualName
        {
            get
            {
                switch (dateSeparatorType)
                {
                    case DateSeparatorType.Day:
                        return g.qf.낤낾();
                    case DateSeparatorType.Week:
                        return g.qf.낤낓();
                    case DateSeparatorType.Month:
                        return g.qf.낤낻();
                    case DateSeparatorType.Year:
                        return g.qf.낤냐();
                    case DateSeparatorType.Hour:
                        return g.qf.낤냝();
                    case DateSeparatorType.Minute:
                        return g.qf.낤냜();
                    case DateSeparatorType.Session:
                        return g.qf.낤냻();
                }
                // A kind without a matching case gets no label.
                return null;
            }
        }
        public ShowTimeSeparatorChartCommand(Chart chart, DateSeparatorType dateSeparatorType)
        {
            this.chart = chart;
            // The null-conditional lookups allow the command to be built for a null chart.
            timeScaleRenderer = chart?.windowsContainer?.timeScaleRenderer;
            this.dateSeparatorType = dateSeparatorType;
        }
        public void Execute()
        {
            // Each case reads and writes the same setting, so a second call restores it. For
            // example, a visible Day separator becomes hidden on Execute and visible again on
            // Undo. Kinds outside the listed cases change nothing.
            switch (dateSeparatorType)
            {
                case DateSeparatorType.Minute:
                    timeScaleRenderer.settings.MinuteSeparatorSettings.Visibility = !timeScaleRenderer.settings.MinuteSeparatorSettings.Visibility;
                    break;
                case DateSeparatorType.Hour:
                    timeScaleRenderer.settings.HourSeparatorSettings.Visibility = !timeScaleRenderer.settings.HourSeparatorSettings.Visibility;
                    break;
                case DateSeparatorType.Day:
                    timeScaleRenderer.settings.DaySeparatorSettings.Visibility = !timeScaleRenderer.settings.DaySeparatorSettings.Visibility;
                    break;
                case DateSeparatorType.Week:
                    timeScaleRenderer.settings.WeekSeparatorSettings.Visibility = !timeScaleRenderer.settings.WeekSeparatorSettings.Visibility;
                    break;
                case DateSeparatorType.Month:
                    timeScaleRenderer.settings.MonthSeparatorSettings.Visibility = !timeScaleRenderer.settings.MonthSeparatorSettings.Visibility;
                    break;
                case DateSeparatorType.Year:
                    timeScaleRenderer.settings.YearSeparatorSettings.Visibility = !timeScaleRenderer.settings.YearSeparatorSettings.Visibility;
                    break;
                case DateSeparatorType.Session:
                    timeScaleRenderer.settings.SessionSeparatorSettings.Visibility = !timeScaleRenderer.settings.SessionSeparatorSettings.Visibility;
                    break;
            }
        }
        public bool CanUndo()
        {
            Chart chart = this.chart;
            return chart != null && !chart.GoingToDispose;
        }
        public void Undo()
        {
            Execute();
        }
        public bool CanRedo()
        {
            Chart chart = this.chart;
            return chart != null && !chart.GoingToDispose;
        }
        public void Redo()
        {
            Execute();
        }
        public void Dispose()
        {
            chart = null;
            // Both references are dropped, after which Visible, Enabled and IsActive all report
            // false.
            timeScaleRenderer = null;
        }
    }
}
