/*
 * Checkable, undoable, cloneable command that sets the visibility of one of five VWAP lines on a
 * chart, picked by an index from 1 to 5. It runs a licence check before writing when it holds an
 * explicit true. Like the step profile command it toggles when the stored visibility is null, sets
 * a fixed value otherwise, and lets the write-only Visibility property fix that value later. Clone
 * copies chart, index and mode.
 */
using System;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Commands.Base;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis
{
    [Obfuscation(Exclude = true)]
    public class SetVwapVisibilityChartCommand : IChartCommand, ICheckable, IUndoRedo, ICloneable
    {
        private TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;
        /// <summary>
        /// Can be set later through Visibility. This stored value, not the argument to
        /// SetVisibility, decides whether the licence check runs.
        /// </summary>
        private bool? visibility;
        private readonly int index;
        public int Index => index;

        public bool Visibility
        {
            set => visibility = value;
        }

        public bool IsActive => chart != null && IsVisible();

        public SetVwapVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, int index, bool? visibility = null)
        {
            this.chart = chart;
            this.index = index;
            this.visibility = visibility;
        }

        private SetVwapVisibilityChartCommand(SetVwapVisibilityChartCommand source)
        {
            this.chart = source.chart;
            this.index = source.Index;
            this.visibility = source.visibility;
        }

        public bool Visible => chart != null;
        public bool Enabled => chart != null;

        /// <summary>
        /// Example: index 2 gives the localized VWAP prefix followed by 2.
        /// </summary>
        public string VisualName => $"{ChartStrings.VwapVisibilityPrefix()}{Index}";

        public void Execute() => this.SetVisibility(this.visibility == null ? !IsVisible() : this.visibility.Value);

        public bool CanUndo() => chart is { GoingToDispose: false };
        public void Undo() => this.SetVisibility(this.visibility == null ? !IsVisible() : !this.visibility.Value);

        public bool CanRedo() => chart is { GoingToDispose: false };
        public void Redo() => this.Execute();

        /// <summary>
        /// Indexes 1 to 5 map to VwapVisible1 to VwapVisible5; any other index reads as hidden.
        /// </summary>
        private bool IsVisible()
        {
            return Index switch
            {
                1 => chart.VolumeAnalysisRenderersSet.VwapVisible1,
                2 => chart.VolumeAnalysisRenderersSet.VwapVisible2,
                3 => chart.VolumeAnalysisRenderersSet.VwapVisible3,
                4 => chart.VolumeAnalysisRenderersSet.VwapVisible4,
                5 => chart.VolumeAnalysisRenderersSet.VwapVisible5,
                _ => false
            };
        }

        private void SetVisibility(bool visibility)
        {
            string licenceName = ChartStrings.VwapLicence();

            // Toggle mode and an explicit false skip the check. Because the check reads the field,
            // an explicit-true command also runs it on Undo, where the value written is false.
            if (this.visibility.HasValue && this.visibility.Value)
            {
                // Blocked only when every source fails. There is no rule item for the VWAP
                // licence, the first two alternatives, the shared licence or the third
                // alternative. Neither the shared licence nor the second alternative allows the
                // chart's symbol, and the rules manager does not report Allowed for the VWAP
                // licence on that symbol.
                if (Core.Instance.Licences.GetLicenceRuleItem(licenceName) == null 
                    && Core.Instance.Licences.GetLicenceRuleItem(ChartStrings.VwapAlternativeLicence1()) == null 
                    && Core.Instance.Licences.GetLicenceRuleItem(ChartStrings.VwapAlternativeLicence2()) == null 
                    && Core.Instance.Licences.GetLicenceRuleItem(ChartStrings.SharedLicence()) == null 
                    && Core.Instance.Licences.GetLicenceRuleItem(ChartStrings.VwapAlternativeLicence3()) == null 
                    && !Core.Instance.RulesManager.IsAllowedBySymbol(chart?.Model?.Symbol, ChartStrings.SharedLicence()) 
                    && !Core.Instance.RulesManager.IsAllowedBySymbol(chart?.Model?.Symbol, ChartStrings.VwapAlternativeLicence2()) 
                    && Core.Instance.RulesManager.IsAllowed(ChartStrings.VwapLicence(), chart.Model?.Symbol).Status != TradingOperationStatus.Allowed)
                {
                    // The error names the main VWAP licence, and the early return leaves all five
                    // flags unchanged.
                    Core.Instance.Licences.OnLicenceCheckError(ChartStrings.VwapLicenceError(), licenceName);
                    return;
                }
            }

            switch (Index)
            {
                case 1:
                    chart.VolumeAnalysisRenderersSet.VwapVisible1 = visibility;
                    break;
                case 2:
                    chart.VolumeAnalysisRenderersSet.VwapVisible2 = visibility;
                    break;
                case 3:
                    chart.VolumeAnalysisRenderersSet.VwapVisible3 = visibility;
                    break;
                case 4:
                    chart.VolumeAnalysisRenderersSet.VwapVisible4 = visibility;
                    break;
                case 5:
                    chart.VolumeAnalysisRenderersSet.VwapVisible5 = visibility;
                    break;
            }
        }

        public void Dispose() => chart = null;

        public object Clone() => new SetVwapVisibilityChartCommand(this);
    }
}
