/*
 * Keeps one OptimizationTargetItemViewController row for each item in an
 * OptimizationTargetFunction's TargetItems. Populate empties the container and rebuilds every row,
 * and removal edits the model and then rebuilds. The add button appends one new item and a single
 * row. The enabled state is pushed down to each row and to the add button.
 */
using System;
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BacktestOptimizePanel.ViewControllers
{
	internal sealed class OptimizationTargetsViewController : ViewController
	{
		private readonly OptimizationTargetFunction optimizationTargetFunction;
		
		private readonly List<OptimizationTargetItemViewController> viewControllers;
		
		private readonly ButtonViewController addButtonViewController;

		public OptimizationTargetsViewController(IHtmlBindable bindedObject, string elementId, OptimizationTargetFunction optimizationTargetFunction)
			: base(bindedObject, elementId)
		{
			this.optimizationTargetFunction = optimizationTargetFunction;
			this.viewControllers = new List<OptimizationTargetItemViewController>();
			this.addButtonViewController = new ButtonViewController(bindedObject, "add_optimization_target");
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();
			this.addButtonViewController.Initialize();
			this.addButtonViewController.Click += AddButtonViewController_Click;
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();
			this.addButtonViewController.Populate();
			// The container HTML is cleared, and old rows are unsubscribed and disposed, before
			// new rows are made, so rows never pile up or stay subscribed to the target function.
			BindedObject.UpdateHtml(ElementId, HtmlAction.SetInnerHtml, string.Empty);
			ClearControllers();
			
			foreach (var target in this.optimizationTargetFunction.TargetItems)
				AddController(target);
		}

		public override void Dispose()
		{
			ClearControllers();
			base.Dispose();
		}

		protected override void UpdateEnability()
		{
			base.UpdateEnability();
			foreach (var viewController in this.viewControllers)
			{
				viewController.Enabled = Enabled;
			}

			this.addButtonViewController.Enabled = Enabled;
		}

		private void AddButtonViewController_Click(object sender, EventArgs e)
		{
			// The new item is added to the model first and then shown with its default values.
			var newItem = new OptimizationTargetItem();
			optimizationTargetFunction.TargetItems.Add(newItem);
			AddController(newItem);
		}

		private void AddController(OptimizationTargetItem item)
		{
			var controller = new OptimizationTargetItemViewController(BindedObject, item, optimizationTargetFunction);
			viewControllers.Add(controller);
			controller.Initialize();
			controller.Removed += ViewController_Removed;
			controller.Populate();
		}

		/// <summary>
		/// Removal rebuilds all rows instead of dropping one, so the list stays in step with
		/// TargetItems; the row that raised the event is disposed during this rebuild.
		/// </summary>
		private void ViewController_Removed(OptimizationTargetItem optimizationValueItem)
		{
			optimizationTargetFunction.TargetItems.Remove(optimizationValueItem);
			Populate();
		}

		private void ClearControllers()
		{
			foreach (var viewController in this.viewControllers)
			{
				viewController.Removed -= ViewController_Removed;
				viewController.Dispose();
			}
			
			this.viewControllers.Clear();
		}
	}
}
