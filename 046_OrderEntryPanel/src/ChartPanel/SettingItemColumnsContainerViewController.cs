/*
 * Lays out settings in rows of up to two items. On populate it drops labels and items not in full
 * visibility mode, sorts the rest by SortIndex and fills rows in that order, opening a new row
 * whenever the current one refuses an item. Every created controller is registered and subscribed
 * to value changes. Relations are checked and row visibility refreshed once all items are placed,
 * and visibility is refreshed again on each value change. Clear disposes the rows before the base
 * clear runs.
 */
namespace ChartPanel
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    public class SettingItemColumnsContainerViewController : SettingItemContainerViewController
    {
        private const string ITEMS_WRAPPER_ID = "items-wrapper";

        private List<RowSettingItemsViewController> rows = new List<RowSettingItemsViewController>();

        public SettingItemColumnsContainerViewController(IHtmlBindable bindedObject, string containerId) : base(bindedObject, containerId)
        {
        }

        protected override void OnPopulate()
        {
            this.Clear();

            // This is a deferred query, so it is evaluated again by the second loop.
            var settings = this.Settings.Where(i => i.Type != SettingItemType.Label && i.VisibilityMode == VisibilityMode.Full).OrderBy(i => i.SortIndex);

            // A first row is created even when there are no settings; that empty row is later
            // hidden by CheckVisible.
            var currentRow = CreateRow();

            foreach (var settingItem in settings)
            {
                // A setting that throws is logged and skipped, and the remaining settings are
                // still placed.
                try
                {
                    SettingItemViewController controller = null;

                    // Example with sorted items A, B, boolean C, D: A and B fill row one, C is
                    // refused and opens row two, and D is refused by C's closed row and opens row
                    // three.
                    if (!currentRow.CanAddSettingItem(settingItem))
                        currentRow = CreateRow();

                    controller = currentRow.AddSettingItem(settingItem);

                    if (controller != null)
                    {
                        controller.ValueChanged += Controller_ValueChanged;
                        this.Controllers.Add(controller);
                    }

                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            // Runs only after every controller has been created.
            foreach (var settingItem in settings)
                this.CheckRelation(settingItem, true);

            this.UpdateRowsVisibility();
        }

        private RowSettingItemsViewController CreateRow()
        {
            // Every row uses the shared items-wrapper template and has a capacity of two items.
            var row = new RowSettingItemsViewController(this.BindedObject, ITEMS_WRAPPER_ID, 2);
            this.rows.Add(row);
            row.Initialize();
            return row;
        }

        protected override void Controller_ValueChanged(ViewController viewController)
        {
            base.Controller_ValueChanged(viewController);
            // Rows are re-checked after the base handling, so a row's visibility reflects its
            // items' state after the change.
            this.UpdateRowsVisibility();
        }

        private void UpdateRowsVisibility()
        {
            foreach (var row in this.rows)
                row.CheckVisible();
        }

        protected override void Clear()
        {
            foreach (var row in this.rows)
                row.Dispose();

            this.rows.Clear();
            // Rows have already disposed their item controllers, so this list is only emptied here
            // and not disposed again.
            this.Controllers.Clear();

            base.Clear();
        }
    }
}
