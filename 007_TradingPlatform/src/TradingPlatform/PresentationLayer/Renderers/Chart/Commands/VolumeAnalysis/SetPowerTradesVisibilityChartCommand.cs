/*
 * Checkable, undoable command that passes a power trades index, fixed at construction, to the
 * chart's power trades renderer, and puts turning the feature on behind licence checks. Execute,
 * Undo and Redo all go through the same licence gate and the same renderer call.
 */
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Commands.Base;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    /// <summary>
    /// Command to show/hide Power Trades
    /// </summary>
    [Obfuscation(Exclude = true)]
    public class SetPowerTradesVisibilityChartCommand : IChartCommand, ICheckable, IUndoRedo
    {
        TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;
        private readonly int powerTradesIndex;
        public SetPowerTradesVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, int powerTradesIndex)
        {
            this.chart = chart;
            this.powerTradesIndex = powerTradesIndex;
        }

        /// <summary>
        /// Checked reads the renderer's overall visibility, not the state of the indexed item.
        /// </summary>
        public bool IsActive => chart?.PowerTradesRenderer?.Visible ?? false;

        public bool Visible => chart is not null and not DomSurfaceChart and not TPOChart;

        public bool Enabled => chart != null;


        public string VisualName => ChartStrings.PowerTradesVisibility();

        public void Execute()
        {
            // The licence gate runs only while the renderer is not visible; once it is visible,
            // the call goes straight to the renderer.
            if (!IsActive)
            {
                string licenceName = ChartStrings.PowerTradesLicence();

                // Blocked only when all three checks fail: there is no rule item for the power
                // trades licence, none for the shared licence, and the chart's symbol, which may
                // be null, is not allowed under the shared licence.
                if (Core.Instance.Licences.GetLicenceRuleItem(licenceName) == null
                    && Core.Instance.Licences.GetLicenceRuleItem(ChartStrings.SharedLicence()) == null
                    && !Core.Instance.RulesManager.IsAllowedBySymbol(chart?.Model?.Symbol, ChartStrings.SharedLicence()))
                {
                    // The error names the power trades licence, and returning leaves the renderer
                    // untouched.
                    Core.Instance.Licences.OnLicenceCheckError(ChartStrings.PowerTradesLicenceError(), licenceName);
                    return;
                }
            }

            chart.PowerTradesRenderer.SetItemVisibility(powerTradesIndex);
        }

        public bool CanUndo() => chart is { GoingToDispose: false };
        public void Undo() => this.Execute();

        public bool CanRedo() => chart is { GoingToDispose: false };
        public void Redo() => this.Execute();

        public void Dispose() => chart = null;
    }
}
