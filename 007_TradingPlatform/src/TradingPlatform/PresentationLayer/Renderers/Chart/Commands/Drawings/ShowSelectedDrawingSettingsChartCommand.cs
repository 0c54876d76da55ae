/*
 * Opens the settings form plugin for one drawing: the tool view given at construction, or else the
 * first hovered or selected tool. The form does not get the drawing itself. It gets a
 * ChartContextualSettingsObserver, whose Settings setter routes each change through the chart's
 * command processor as a SetDrawingSettingsChartCommand, so edits made in the form can be undone.
 * Templates and defaults are forwarded directly to the drawing.
 */
using My = TradingPlatform.PresentationLayer.Plugins.My;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.My;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class ShowSelectedDrawingSettingsChartCommand : IChartCommand
    {
        private Chart chart;
        private ToolView toolView;

        public ShowSelectedDrawingSettingsChartCommand(Chart chart, ToolView toolView)
        {
            this.chart = chart;
            this.toolView = toolView;
        }

        /// <summary>
        /// A tool view passed to the constructor takes precedence over the chart's current hover
        /// and selection.
        /// </summary>
        private ToolView GetToolViewForSettings() => toolView ?? chart.AllWindowsHoverAndSelectedTools.FirstOrDefault();

        public bool Visible =>
            GetToolViewForSettings() != null;

        public bool Enabled =>
            GetToolViewForSettings() != null;

        public string VisualName => My.Resources.ChartToolbarResources.ShowSettingsLabel;

        public void Execute()
        {
            var toolView = GetToolViewForSettings();

            // A ToolHist receives the current symbol's volume type before its settings form opens.
            // Without a symbol, the value is left as it is.
            if (toolView is ToolHist toolHist && chart.Model.Symbol != null)
                toolHist.SymbolVolumeType = chart.Model.Symbol.VolumeType;

            // The form title is the localized caption format filled with the localized tool title,
            // and Marker carries the drawing's Id.
            Application.Instance.SendCommand(
            new ApplicationCommandOpenPlugin
            {
                Name = "ShowSelectedDrawingSettingsCommand",
                Parameters = new PluginParameters()
                .Add("ToolView", new ChartContextualSettingsObserver(chart, toolView.dataCacheTool))
                .Add("Title", string.Format(loc._(ChartObjectResources.TitleSettingsCaption, null, "Settings form title: [Tool title] settings"), loc._(toolView.Title, null, "Settings form title: [Tool title] settings")))
                ,
                Marker = toolView.dataCacheTool?.Id,
            });
        }

        public void Dispose()
        {
            chart = null;
            toolView = null;
        }

        /// <summary>
        /// Adapter given to the settings form. It holds its own chart and drawing references, so it
        /// keeps working after the command itself is disposed.
        /// </summary>
        private class ChartContextualSettingsObserver : ICustomizable, ISaveAsTemplate, ISetAsDefault
        {
            private readonly Chart chart;
            private readonly DataCacheTool drawing;

            /// <summary>
            /// Reads come straight from the drawing. Writes never assign directly: they execute a
            /// command against the drawing's related collection, which lets undo find the drawing
            /// by Id later.
            /// </summary>
            public IList<SettingItem> Settings { get => drawing.Settings; set => chart.CommandProcessor.ExecuteCommand(new SetDrawingSettingsChartCommand(drawing.GetRelatedCollection(chart), drawing, value)); }

            public ChartContextualSettingsObserver(Chart chart, DataCacheTool drawing)
            {
                this.chart = chart;
                this.drawing = drawing;
            }

            public IList<SettingItem> DefaultSetting => drawing.DefaultSetting;

            public void SetAsDefault()
            {
                drawing.SetAsDefault();
            }

            public void SaveAsTemplate()
            {
                drawing.SaveAsTemplate();
            }

            public IChartObjectTemplate[] AvailableTemplates => drawing.AvailableTemplates;

            public void ApplyTemplate(IChartObjectTemplate template)
            {
                // Unlike the other template members, applying a template also passes the chart.
                drawing.ApplyTemplate(template, chart);
            }

            public void RenameTemplate(IChartObjectTemplate template)
            {
                drawing.RenameTemplate(template);
            }

            public void RemoveTemplate(IChartObjectTemplate template)
            {
                drawing.RemoveTemplate(template);
            }
        }


    }
}
