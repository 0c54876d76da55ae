/*
 * A settings panel for an optimization that picks the optimization algorithm and the degree of
 * parallelism, writing each change straight into the OptimizationSettings object. Child controls
 * are built in the constructor, wired in OnInitialize and filled in OnPopulate. The chosen
 * algorithm is also handed to the base class as its Customizable, so the base settings part shows
 * that algorithm's settings.
 */
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BacktestOptimizePanel.ViewControllers
{
	internal sealed class OptimizationParamersViewController : SettingsCollapserViewController
	{

		#region Controls
		private readonly DropDownViewController currentAlgorithmDropDownController;
		private readonly NumericViewController degreeOfParallelismNumericViewController;
		#endregion Controls

		private readonly OptimizationSettings optimizationSettings;
		
		public OptimizationParamersViewController(IHtmlBindable bindedObject, string elementId, OptimizationSettings optimizationManager)
			: base(bindedObject, elementId, null)
		{
			this.optimizationSettings = optimizationManager;
			
			this.currentAlgorithmDropDownController = new DropDownViewController(BindedObject, "optimization_algorithm_selector");
			this.degreeOfParallelismNumericViewController = new NumericViewController(BindedObject, "degree_of_parallelism");
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();
			
			this.currentAlgorithmDropDownController.Initialize();
			this.currentAlgorithmDropDownController.ValueChanged += CurrentAlgorithmDropDownController_ValueChanged;

			this.degreeOfParallelismNumericViewController.Initialize();
			this.degreeOfParallelismNumericViewController.Minimum = 1;
			this.degreeOfParallelismNumericViewController.Maximum = 100;
			this.degreeOfParallelismNumericViewController.Increment = 1;
			this.degreeOfParallelismNumericViewController.ValueChanged += DegreeOfParallelismNumericViewController_ValueChanged;
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();

			this.currentAlgorithmDropDownController.Items = OptimizationSettings.AllAvailableAlgorithms.Select(x => new ComboItem(x.Name, x)).ToList();
			// Selects the item whose algorithm name matches the current algorithm. When nothing
			// matches, including when the settings object is null, it falls back to the first
			// item, or to null if the list is empty.
			this.currentAlgorithmDropDownController.SelectedItem = this.currentAlgorithmDropDownController.Items.FirstOrDefault(x => ((OptimizationAlgorithmMetadata) x.Value).Name == this.optimizationSettings?.CurrentOptimizationAlgorithm.Name) ?? this.currentAlgorithmDropDownController.Items.FirstOrDefault();

			this.degreeOfParallelismNumericViewController.Populate();
			// With no settings object, the value shown is 0.
			this.degreeOfParallelismNumericViewController.Value = this.optimizationSettings?.DegreeOfParallelism ?? 0;
		}

		protected override void UpdateEnability()
		{
			base.UpdateEnability();
			currentAlgorithmDropDownController.Enabled = Enabled;
			degreeOfParallelismNumericViewController.Enabled = Enabled;
		}

		private void CurrentAlgorithmDropDownController_ValueChanged(ViewController viewController)
		{
			this.optimizationSettings.CurrentOptimizationAlgorithm = this.currentAlgorithmDropDownController.SelectedItem?.Value as OptimizationAlgorithmMetadata;
			Customizable = this.optimizationSettings.CurrentOptimizationAlgorithm;
			// Calls base.OnPopulate directly rather than Populate, so only the base settings part
			// is refilled for the new Customizable, and this class's dropdown items and selection
			// are not reassigned while its own change is being handled.
			base.OnPopulate();
		}

		private void DegreeOfParallelismNumericViewController_ValueChanged(ViewController viewController) => this.optimizationSettings.DegreeOfParallelism = (int) degreeOfParallelismNumericViewController.Value;
	}
}
