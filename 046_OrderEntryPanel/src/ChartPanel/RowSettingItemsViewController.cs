/*
 * Groups setting item view controllers into one row bound to a template and caps how many items
 * the row can hold. A boolean, symbol, paired colour or period item only goes into an empty row
 * and then closes that row to further items. Each item is created and populated when it is added.
 * The row's visibility follows whether any of its items is visible, and disposing the row disposes
 * every item before the base.
 */
namespace ChartPanel
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal class RowSettingItemsViewController : TemplateViewController
    {
        private int settingsCount;
        private List<SettingItemViewController> items;
        /// <summary>
        /// Cleared once one of the single-item kinds is added, after which CanAddSettingItem
        /// refuses everything.
        /// </summary>
        private bool allowAddItems = true;

        public RowSettingItemsViewController(IHtmlBindable bindedObject, string templateName, int settingsCount, string parentId = null) : base(bindedObject, templateName, parentId)
        {
            // Uses the part of MainElementId before the first colon; if the id has no colon, the
            // whole id is used.
            this.VisibilityElementId = this.MainElementId.Split(":")[0];
            this.settingsCount = settingsCount;
            this.items = new List<SettingItemViewController>();
        }

        public int Count
        {
            get => this.items.Count;
        }

        public bool CanAddSettingItem(SettingItem settingItem)
        {
            if (!this.allowAddItems)
                return false;

            // These kinds need an empty row: with settingsCount 2 and one item already present, a
            // boolean is refused while a second ordinary item is accepted.
            if (settingItem is SettingItemBoolean || settingItem is SettingItemSymbol || settingItem is SettingItemPairColor || settingItem is SettingItemPeriod)
            {
                if (this.items.Count > 0)
                    return false;
            }

            if (this.items.Count < this.settingsCount)
                return true;

            return false;
        }

        public SettingItemViewController AddSettingItem(SettingItem settingItem)
        {
            if (settingItem is SettingItemBoolean || settingItem is SettingItemSymbol || settingItem is SettingItemPairColor || settingItem is SettingItemPeriod) 
            {
                // This is set before the controller is created, so the row stays closed even if
                // creation returns null.
                this.allowAddItems = false;
            }

            var controller = SettingItemViewController.CreateController(this.BindedObject, settingItem, this.ElementId);

            if (controller == null)
            {
                // Nothing is added here, so Count does not grow for an item that produced no
                // controller.
                return null;
            }

            controller.Populate();
            this.items.Add(controller);

            return controller;
        }

        public void CheckVisible()
        {
            // The row is hidden when every item is hidden, and also when the row is empty.
            this.Visible = this.items.Any(c => c.Visible);
        }

        public override void Dispose()
        {
            foreach (var controller in this.items)
                controller.Dispose();

            this.items.Clear();

            base.Dispose();
        }
    }
}
