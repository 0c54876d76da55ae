/*
 * Edits a time-in-trade setting as a list of row controllers under three column labels. Initialize
 * builds one row per item of a clone of the setting's container. Adding a row (through the
 * overridden 낭), removing one or changing one calls UpdateValue. UpdateValue builds a new
 * TimeInTradeContainer from every row's item, assigns it to the setting and raises the change. The
 * current container calls back HandleItemEnabilityChanged, which pushes an item's checked state to
 * the matching rows.
 */
namespace 냤
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using 넎;

    internal class SettingItemTimeInTradeViewController : SettingItemListViewController
    {
        private const string TimeInTradeContainerId = "timeInTradeContainer";
        private const string Column1LabelId = "column1Label";
        private const string Column2LabelId = "column2Label";
        private const string Column3LabelId = "column3Label";
        private readonly LabelViewController firstColumnLabel;
        private readonly LabelViewController secondColumnLabel;
        private readonly LabelViewController thirdColumnLabel;
        private readonly IList<TimeInTradeItemViewController> itemControllers;
        /// <summary>
        /// The last container assigned to the setting, kept so that its callback can be detached
        /// when a newer container replaces it.
        /// </summary>
        private TimeInTradeContainer container;

        public SettingItemTimeInTradeViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null) 
            : base(bindedObject, settingItem, g.qf.낟낚(), parentId)
        {
            this.itemControllers = new List<TimeInTradeItemViewController>();
            this.firstColumnLabel = new LabelViewController(bindedObject, ElementId + g.qf.낟냆());
            this.secondColumnLabel = new LabelViewController(bindedObject, ElementId + g.qf.낟냘());
            this.thirdColumnLabel = new LabelViewController(bindedObject, ElementId + g.qf.낟냸());
            this.낒낢넑 = false;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.thirdColumnLabel?.Initialize();
            this.firstColumnLabel?.Initialize();
            this.secondColumnLabel?.Initialize();

            // Rows are built from a clone rather than directly from the setting's container.
            foreach (var item in ((TimeInTradeContainer)SettingItem.Value).Clone().TimeInTradeItems)
            {
                AddItemController(item);
            }
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.thirdColumnLabel?.Populate();
            this.firstColumnLabel?.Populate();
            this.secondColumnLabel?.Populate();
        }

        public override void Localize()
        {
            base.Localize();

            if (this.firstColumnLabel != null)
            {
                this.firstColumnLabel.Text = loc._(g.qf.넄(), null, g.qf.낟낸());
            }

            if (this.secondColumnLabel != null)
            {
                this.secondColumnLabel.Text = loc._(g.qf.낟낦(), null, g.qf.낟낸());
            }

            if (this.thirdColumnLabel != null)
            {
                this.thirdColumnLabel.Text = loc._(g.qf.낟낽(), null, g.qf.낟낸());
            }
        }

        public override void Dispose()
        {
            base.Dispose();
            this.thirdColumnLabel?.Dispose();
            this.firstColumnLabel?.Dispose();
            this.secondColumnLabel?.Dispose();

            foreach (var itemController in this.itemControllers)
            {
                ReleaseItemController(itemController);
            }

            this.itemControllers.Clear();
        }

        protected override void 낭(object sender, EventArgs e)
        {
            base.낭(sender, e);
            // AddItemController only initializes the row, so a row added at runtime is populated
            // here. UpdateValue then puts the new default item into the setting value.
            AddItemController(CreateItem()).Populate();
            UpdateValue();
        }

        private void OnItemRemoved(TimeInTradeItemViewController itemController)
        {
            // The row is taken out of the list first, so UpdateValue no longer includes its item.
            this.itemControllers.Remove(itemController);
            ReleaseItemController(itemController);
            UpdateValue();
        }

        private void OnItemValueChanged(ViewController sender)
        {
            UpdateValue();
        }

        private void HandleItemEnabilityChanged(TimeInTradeItem item)
        {
            foreach (var itemViewController in this.itemControllers)
            {
                // Only rows whose item Equals the given one and whose checked state differs are
                // changed. For example, an item with IsChecked true and a matching row with false
                // leads to 낿(true).
                if (itemViewController.TimeInTradeItem.Equals(item) && itemViewController.TimeInTradeItem.IsChecked != item.IsChecked)
                {
                    itemViewController.낿(item.IsChecked);
                }
            }
        }

        private TimeInTradeItem CreateItem()
        {
            return new TimeInTradeItem();
        }

        private TimeInTradeItemViewController AddItemController(TimeInTradeItem item)
        {
            // A null item produces no row and returns null.
            if (item == null)
            {
                return null;
            }

            var itemController = new TimeInTradeItemViewController(BindedObject, item, ElementId + g.qf.냀냲());
            // OnItemRemoved is registered through 낿 and removed through 낒 in
            // ReleaseItemController. Delegates built from the same method and target compare
            // equal, so the removal matches this registration.
            itemController.낿(new Action<TimeInTradeItemViewController>(OnItemRemoved));
            itemController.ValueChanged += new ViewControllerValueChangedHandler(OnItemValueChanged);
            itemController.Initialize();
            this.itemControllers.Add(itemController);

            return itemController;
        }

        private void ReleaseItemController(TimeInTradeItemViewController itemController)
        {
            itemController.낒(new Action<TimeInTradeItemViewController>(OnItemRemoved));
            itemController.ValueChanged -= new ViewControllerValueChangedHandler(OnItemValueChanged);
            itemController.Dispose();
        }

        private void UpdateValue()
        {
            // Each row's item is passed to a new TimeInTradeItem, so the container holds new
            // objects rather than the rows' own instances. With zero rows, an empty list is used.
            // The Select is lazy and runs at the ToList below.
            IEnumerable<TimeInTradeItem> items = this.itemControllers.Count <= 0 ? new List<TimeInTradeItem>() : this.itemControllers.Select(controller => new TimeInTradeItem(controller.TimeInTradeItem));

            if (this.container != null)
            {
                // Detaching the old callback stops a replaced container from still calling
                // HandleItemEnabilityChanged.
                this.container.OnItemEnabilityChanged = null;
            }

            this.container = new TimeInTradeContainer
            {
                TimeInTradeItems = items.ToList()
                ,
                OnItemEnabilityChanged = HandleItemEnabilityChanged
            };

            // A fresh container is assigned on every update instead of mutating the previous one.
            SettingItem.Value = this.container;
            OnValueChanged(this);
        }
    }
}
