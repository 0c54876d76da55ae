/*
 * Keeps one item controller per entry in an OptimizationValues list, plus an add button that
 * appends a fresh entry. OnPopulate clears the HTML container, disposes the old controllers and
 * rebuilds them from the list, so the list drives what is shown. Adding creates just one new
 * controller, while removal edits the list and repopulates everything. Only the double and integer
 * settings of the customizable source are offered as parameters.
 */
namespace BacktestOptimizePanel.ViewControllers
{
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal sealed class OptimizationValuesViewController : ViewController
    {
        private readonly OptimizationValues optimizationValueItems;
        private readonly ICustomizable availableOptimizationParasSource;
        private readonly List<OptimizationValueItemViewController> viewControllers;
        private readonly ButtonViewController addButtonViewController;

        public OptimizationValuesViewController(IHtmlBindable bindedObject, string elementId, ICustomizable availableOptimizationParasSource, OptimizationValues optimizationValues) : base(bindedObject, elementId)
        {
            this.optimizationValueItems = optimizationValues;
            this.viewControllers = [];
            // The add button uses a fixed element id rather than one derived from elementId.
            this.addButtonViewController = new ButtonViewController(bindedObject, "add_optimization_value");
            this.availableOptimizationParasSource = availableOptimizationParasSource;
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
            // The button is disabled when the source has no double or integer settings to
            // optimize.
            this.addButtonViewController.Enabled = GetAvailableSettings().Any();

            // The container markup is cleared first, then the old controllers are disposed, then
            // one controller is created per item in list order.
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Clear, string.Empty);

            this.ClearControllers();

            foreach (var item in this.optimizationValueItems.Values)
            {
                this.AddController(item);
            }
        }

        public override void Dispose()
        {
            this.ClearControllers();

            base.Dispose();
        }

        protected override void UpdateEnability()
        {
            base.UpdateEnability();

            foreach (var viewController in this.viewControllers)
            {
                viewController.Enabled = this.Enabled;
            }

            this.addButtonViewController.Enabled = this.Enabled;
        }

        private void AddButtonViewController_Click(object sender, System.EventArgs e)
        {
            // The new item goes into the model first and then gets its own controller without a
            // full repopulate, so existing item controllers are left in place.
            OptimizationValueItem item = new();
            this.optimizationValueItems.Values.Add(item);

            this.AddController(item);
        }

        private void AddController(OptimizationValueItem item)
        {
            // Initialize runs before Populate, which matches how the item controller attaches its
            // handlers and then loads its values.
            OptimizationValueItemViewController viewController = new(this.BindedObject, item, this.GetAvailableSettings());
            this.viewControllers.Add(viewController);

            viewController.Initialize();
            viewController.Removed += this.ViewController_Removed;
            viewController.Populate();
        }

        private IEnumerable<SettingItem> GetAvailableSettings()
        {
            IList<SettingItem> availableSettings = this.availableOptimizationParasSource.Settings;
            // OfType filters by runtime type, and Union drops duplicates and lists double settings
            // before integer ones. The query is deferred, so each time an item controller
            // enumerates it, the captured list is read again.
            return availableSettings.OfType<SettingItemDouble>().Cast<SettingItem>()
                .Union(availableSettings.OfType<SettingItemInteger>().Cast<SettingItem>());
        }

        /// <summary>
        /// Removal edits the shared list and calls Populate, which disposes every item controller
        /// and rebuilds controllers for the remaining items.
        /// </summary>
        private void ViewController_Removed(OptimizationValueItem optimizationValueItem)
        {
            this.optimizationValueItems.Values.Remove(optimizationValueItem);
            this.Populate();
        }

        private void ClearControllers()
        {
            // Detaching Removed before disposal stops a disposed controller from calling back into
            // this list.
            foreach (var viewController in this.viewControllers)
            {
                viewController.Removed -= this.ViewController_Removed;
                viewController.Dispose();
            }

            this.viewControllers.Clear();
        }
    }
}
