/*
 * A collapsible section that groups the optimization values panel and the optimization targets
 * panel, passing Initialize, Populate, Dispose and the enabled state on to both, values first and
 * then targets.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace BacktestOptimizePanel.ViewControllers
{
	internal sealed class OptimizationValuesAndTargetsViewController : CollapserViewController
	{
		private readonly OptimizationValuesViewController optimizationValuesViewController;
		
		private readonly OptimizationTargetsViewController optimizationTargetsViewController;
		
		public OptimizationValuesAndTargetsViewController(IHtmlBindable bindedObject, ICustomizable availableOptimizationParamsSource, OptimizationValues optimizationValues,  OptimizationTargetFunction optimizationTargetFunction)
			: base(bindedObject, "optimization_values_and_targets")
		{

			// The values panel receives the source of available parameters and the values object,
			// and the targets panel receives the target function; each renders into its own
			// container id.
			this.optimizationValuesViewController = new OptimizationValuesViewController(bindedObject, "optimization_values_container", availableOptimizationParamsSource, optimizationValues);
			this.optimizationTargetsViewController = new OptimizationTargetsViewController(bindedObject, "optimization_targets_container", optimizationTargetFunction);
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();
			this.optimizationValuesViewController.Initialize();
			this.optimizationTargetsViewController.Initialize();
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();
			this.optimizationValuesViewController.Populate();
			this.optimizationTargetsViewController.Populate();
		}

		public override void Dispose()
		{
			// The children are disposed first, so their own rows and event subscriptions are
			// released before the base panel's cleanup runs.
			this.optimizationValuesViewController.Dispose();
			this.optimizationTargetsViewController.Dispose();
			base.Dispose();
		}

		protected override void UpdateEnability()
		{
			base.UpdateEnability();
			
			this.optimizationValuesViewController.Enabled = Enabled;
			this.optimizationTargetsViewController.Enabled = Enabled;
		}
	}
}
