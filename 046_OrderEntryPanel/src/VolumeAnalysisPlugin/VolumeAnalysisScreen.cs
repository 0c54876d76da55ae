/*
 * Hosts the volume-analysis quick-settings window for a chart. GetInfo and DefaultSize describe a
 * fixed-size, centred plugin window that stays out of the taskbar and loads
 * layoutVolumeAnalysis.html. Populate reads the VolumeAnalysisParameters passed under "PARAMETER"
 * and picks the IPluginType that matches its Type. It hands that plugin type the window's browser
 * control and the chart, then sets the symbol volume type and populates it. Dispose releases that
 * plugin type before the base plugin.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using VolumeAnalysisPlugin.PluginTypes.ClusterPluginType;
using VolumeAnalysisPlugin.PluginTypes.LeftProfilePluginType;
using VolumeAnalysisPlugin.PluginTypes.PowerTradesPluginType;
using VolumeAnalysisPlugin.PluginTypes.StepProfilePluginType;
using VolumeAnalysisPlugin.PluginTypes.TimeHistogramPluginType;
using VolumeAnalysisPlugin.PluginTypes.TimeStatisticsPluginType;
using VolumeAnalysisPlugin.PluginTypes.VIPAnalysisIPluginType;
using VolumeAnalysisPlugin.PluginTypes.VwapPluginType;

namespace VolumeAnalysisPlugin
{
    public class VolumeAnalysisScreen : Plugin
    {
        /// <summary>
        /// Null until Populate receives valid parameters; Dispose copes with that through its
        /// null-conditional call.
        /// </summary>
        private IPluginType pluginType;

        public static PluginInfo GetInfo() => new PluginInfo
        {
            Name = nameof(VolumeAnalysisScreen),
            TemplateName = "layoutVolumeAnalysis.html",
            FolderName = "ChartPanel",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                WindowDefaultPositionType = NativeWindowDefaultPositionType.Centered,
                ResizeMode = NativeResizeMode.NoResize,
                WindowBehavior = NativeWindowBehavior.Plugin,
                WindowDefaultSizeType = NativeWindowDefaultSizeType.PackSize,
                ShowInTaskbar = false
            }
        };

        /// <summary>
        /// A fixed 210 by 180 size; ResizeMode NoResize in GetInfo keeps the user from changing it.
        /// </summary>
        public override System.Drawing.Size DefaultSize => new System.Drawing.Size(width: 210, height: 180);

        public override void Populate(PluginParameters args = null)
        {
            // The base plugin is populated first, so Window.Browser is in place before any plugin
            // type is built on it.
            base.Populate(args);

            // A missing parameter, or an object of another type, ends Populate with no plugin type
            // created.
            if (args.GetParam("PARAMETER") is not VolumeAnalysisParameters parameters)
            {
                return;
            }

            // Each case casts parameters.Parameter to the renderer type that its Type implies, and
            // a mismatched object throws InvalidCastException here. StepProfileChart and Vwap
            // expect arrays of renderers; the other cases expect a single object.
            switch (parameters.Type)
            {
                case VolumeAnalysisPluginType.ClusterChart:
                    pluginType = new ClusterPluginType((IClusterChartRenderer)parameters.Parameter, Window.Browser, (Chart)parameters.Chart);
                    break;
                case VolumeAnalysisPluginType.TimeStatisticsChart:
                    pluginType = new TimeStatisticsPluginType((ChartBarStatisticRenderer)parameters.Parameter, Window.Browser, (Chart)parameters.Chart);
                    break;
                case VolumeAnalysisPluginType.TimeHistogramChart:
                    pluginType = new TimeHistogramPluginType((ChartTimeHistogramRenderer)parameters.Parameter, Window.Browser, (Chart)parameters.Chart);
                    break;
                case VolumeAnalysisPluginType.StepProfileChart:
                    pluginType = new StepProfilesPluginType((ChartStepProfileRenderer[])parameters.Parameter, Window.Browser, (Chart)parameters.Chart);
                    break;
                case VolumeAnalysisPluginType.LeftProfileChart:
                    // Left and right profiles share SideProfilePluginType and differ only in the
                    // renderer and in the visibility command built for the chart; this screen
                    // itself is passed in as the last argument.
                    pluginType = new SideProfilePluginType((ChartLeftProfileRenderer)parameters.Parameter, Window.Browser, (Chart)parameters.Chart, new TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis.SetLeftProfileVisibilityChartCommand((Chart)parameters.Chart), this);
                    break;
                case VolumeAnalysisPluginType.RightProfileChart:
                    pluginType = new SideProfilePluginType((ChartRightProfileRenderer)parameters.Parameter, Window.Browser, (Chart)parameters.Chart, new TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis.SetRightProfileVisibilityChartCommand((Chart)parameters.Chart), this);
                    break;
                case VolumeAnalysisPluginType.PowerTrades:
                    pluginType = new PowerTradesPluginType((IPowerTradesRendererSettingsSet)parameters.Parameter, Window.Browser, (Chart)parameters.Chart);
                    break;
                case VolumeAnalysisPluginType.Vwap:
                    pluginType = new VwapPluginType((ChartVwapRenderer[])parameters.Parameter, Window.Browser, (Chart)parameters.Chart);
                    break;
                case VolumeAnalysisPluginType.VipAnalysis:
                    // VIP analysis also receives RefreshChart, SessionsContainer and
                    // CurrentTimezone from the parameters, which no other case uses.
                    pluginType = new VIPAnalysisIPluginType((VIPAnalysisLineToolView)parameters.Parameter, Window.Browser, parameters.RefreshChart, (Chart)parameters.Chart, parameters.SessionsContainer, parameters.CurrentTimezone);
                    break;
                default:
                    // Any Type without a case stops Populate with an exception before pluginType
                    // is assigned, so the lines after the switch never see a null.
                    throw new Exception("Unsupported plugin type");
            }

            // Set after the switch so every plugin type gets the volume type before its own
            // Populate runs.
            pluginType.SymbolVolumeType = parameters.SymbolVolumeType;
            pluginType.Populate();
        }

        /// <summary>
        /// The window is not tied to connection state.
        /// </summary>
        public override ConnectionDependency GetConnectionStateDependency() => ConnectionDependency.NoDependency;

        public override void Dispose()
        {
            // The plugin type's controllers are released first, while the base plugin and its
            // window are not yet disposed.
            pluginType?.Dispose();

            base.Dispose();
        }
    }
}
