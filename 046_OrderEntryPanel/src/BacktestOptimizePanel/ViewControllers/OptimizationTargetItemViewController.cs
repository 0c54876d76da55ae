/*
 * One row of the optimization target list, made of a dropdown that picks a target key from the
 * function's available targets, a weight field and a remove button. Edits go straight into the
 * OptimizationTargetItem, while removal is only signalled through Removed for the owning list to
 * act on. The row subscribes to the shared OptimizationTargetFunction in its constructor and
 * repopulates whenever that function reports new available targets, so each row must be disposed
 * to be unsubscribed.
 */
using System;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BacktestOptimizePanel.ViewControllers
{
	internal sealed class OptimizationTargetItemViewController : TemplateViewController
	{
		#region Controls
		private readonly DropDownViewController parameterDropDownViewController;
		private readonly NumericViewController weightNumericViewController;
		private readonly ButtonViewController removeButtonViewController;
		#endregion Controls
		
		private readonly OptimizationTargetItem optimizationTargetItem;
		
		private readonly OptimizationTargetFunction optimizationTargetFunction;

		public OptimizationTargetItemViewController(IHtmlBindable bindedObject, OptimizationTargetItem optimizationTargetItem, OptimizationTargetFunction optimizationTargetFunction)
			: base(bindedObject, "optimization_target_item")
		{
			this.optimizationTargetItem = optimizationTargetItem;
			this.optimizationTargetFunction = optimizationTargetFunction;
			
			// Child ids are derived from this row's element id plus a suffix, such as ":target" or
			// ":weight_numeric".
			this.parameterDropDownViewController = new DropDownViewController(bindedObject, $"{ this.ElementId}:target");
			this.weightNumericViewController = new NumericViewController(bindedObject, $"{ this.ElementId}:weight_numeric");
			this.removeButtonViewController = new ButtonViewController(bindedObject, $"{this.ElementId}:remove");

			this.optimizationTargetFunction.AvailableTargetsUpdated += OptimizationTargetFunction_AvailableTargetsUpdated;
		}

		public event Action<OptimizationTargetItem> Removed;

		protected override void OnInitialize()
		{
			base.OnInitialize();
			
			parameterDropDownViewController.Initialize();
			parameterDropDownViewController.ValueChanged += ParameterDropDownViewController_ValueChanged;

			weightNumericViewController.Initialize();
			// The weight is limited to whole numbers from -1000 to 1000.
			weightNumericViewController.Minimum = -1000;
			weightNumericViewController.Maximum = 1000;
			weightNumericViewController.Increment = 1;
			weightNumericViewController.DecimalPlaces = 0;
			weightNumericViewController.ValueChanged += WeightNumericViewController_ValueChanged;

			removeButtonViewController.Initialize();
			removeButtonViewController.Click += RemoveButtonViewController_Click;
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();

			// Each item shows an available target's Text and carries that target's key string as
			// its value. The current key selects its matching item, and an unknown or missing key
			// shows the first item instead.
			parameterDropDownViewController.Items = this.optimizationTargetFunction.AvailableTargets.Select(si => new ComboItem(si.Value.Text, si.Key)).ToList();
			parameterDropDownViewController.SelectedItem = parameterDropDownViewController.Items.FirstOrDefault(x => (string) x.Value == optimizationTargetItem.Key) 
														?? parameterDropDownViewController.Items.FirstOrDefault();

			weightNumericViewController.Populate();
			// The model stores the weight as a double and the control holds it as a decimal, so
			// the value is cast in both directions, here and in the change handler.
			weightNumericViewController.Value = (decimal) optimizationTargetItem.Weight;

			removeButtonViewController.Populate();
		}

		public override void Dispose()
		{
			this.weightNumericViewController.ValueChanged -= WeightNumericViewController_ValueChanged;
			this.removeButtonViewController.Click -= RemoveButtonViewController_Click;
			this.optimizationTargetFunction.AvailableTargetsUpdated -= OptimizationTargetFunction_AvailableTargetsUpdated;
			base.Dispose();
		}

		protected override void UpdateEnability()
		{
			base.UpdateEnability();
			parameterDropDownViewController.Enabled = Enabled;
			weightNumericViewController.Enabled = Enabled;
			removeButtonViewController.Enabled = Enabled;
		}

		private void ParameterDropDownViewController_ValueChanged(ViewController viewController)
		{
			var newKey = parameterDropDownViewController.SelectedItem?.Value as string;
			// An empty or cleared selection leaves the previous key in place.
			if (string.IsNullOrEmpty(newKey))
				return;
			
			this.optimizationTargetItem.Key = newKey;
		}

		private void WeightNumericViewController_ValueChanged(ViewController viewController) => this.optimizationTargetItem.Weight = (double) weightNumericViewController.Value;
		
		/// <summary>
		/// Passes the model item rather than this controller, so the owner can remove it from its
		/// collection.
		/// </summary>
		private void RemoveButtonViewController_Click(object sender, EventArgs e) => Removed?.Invoke(this.optimizationTargetItem);

		/// <summary>
		/// Repopulating rebuilds the dropdown items for the new set of targets.
		/// </summary>
		private void OptimizationTargetFunction_AvailableTargetsUpdated() => Populate();
	}
}
