/*
 * Shows a setting whose value is a list of setting items as a group of checkboxes, one for each
 * boolean item in that list. The constructor picks out the boolean items once, and every populate
 * rebuilds one checkbox controller for each of them. Each checkbox is tagged with its item, so a
 * toggle writes straight back into that item and then raises the setting's value-changed
 * notification. Checkbox handlers are detached and the controllers disposed both before a
 * repopulate and on Dispose.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewControllers
{
    public class SettingItemBooleanLocalizedViewController : SettingItemViewController
    {
        /// <summary>
        /// Live checkbox controllers, kept so they can be unsubscribed and disposed before the next
        /// populate or on Dispose.
        /// </summary>
        private System.Collections.Generic.List<CheckBoxViewController> checkBoxes;
        /// <summary>
        /// Boolean children of the setting's list, in list order; entries of other types are never
        /// shown.
        /// </summary>
        private System.Collections.Generic.List<TradingPlatform.BusinessLayer.SettingItemBoolean> booleanItems;

        public SettingItemBooleanLocalizedViewController(IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, g.qf.냄냧(), parentId)
        {
            checkBoxes = new System.Collections.Generic.List<CheckBoxViewController>();
            booleanItems = new System.Collections.Generic.List<TradingPlatform.BusinessLayer.SettingItemBoolean>();
            // If the value is not a list of setting items, nothing is collected and the control
            // renders with no checkboxes.
            if (settingItem.Value is System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> list)
            {
                foreach (TradingPlatform.BusinessLayer.SettingItem item in list)
                {
                    if (item is TradingPlatform.BusinessLayer.SettingItemBoolean itemBoolean)
                    {
                        booleanItems.Add(itemBoolean);
                    }
                }
            }
        }

        protected override void OnPopulate()
        {
            // Clears first so a repeated populate does not stack duplicate controllers or handlers
            // on top of the old ones.
            ClearCheckBoxes();
            base.OnPopulate();

            foreach (TradingPlatform.BusinessLayer.SettingItemBoolean value in booleanItems)
            {
                // Child element id is this element's id followed by the item name, so two items
                // with the same Name would get the same id.
                string itemPathId = ElementId + value.Name;
                BindedObject.InsertTemplate(g.qf.냄냪(), itemPathId, ElementId, HtmlInsertPosition.BeforeEnd);

                TradingPlatform.PresentationLayer.Plugins.ViewControllers.CheckBoxViewController checkBoxViewController = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.CheckBoxViewController(BindedObject, itemPathId);
                checkBoxViewController.Initialize();
                checkBoxViewController.Populate();
                // The tag is the only link from a checkbox back to its setting item, and the
                // change handler reads it.
                checkBoxViewController.Tag = value;

                checkBoxViewController.Label = value.Text;
                // The unboxing cast requires each item's Value to hold a bool.
                checkBoxViewController.Checked = (bool)value.Value;
                checkBoxViewController.ValueChanged += OnCheckBoxValueChanged;
                checkBoxes.Add(checkBoxViewController);
            }
        }

        /// <summary>
        /// Writes the new checked state into the tagged item and only then notifies, so listeners
        /// see the updated value.
        /// </summary>
        private void OnCheckBoxValueChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController e)
        {
            if (e.Tag is TradingPlatform.BusinessLayer.SettingItemBoolean value)
            {
                value.Value = ((TradingPlatform.PresentationLayer.Plugins.ViewControllers.CheckBoxViewController)e).Checked;
                OnValueChanged();
            }
        }

        private void ClearCheckBoxes()
        {
            if (checkBoxes == null)
            {
                return;
            }
            foreach (TradingPlatform.PresentationLayer.Plugins.ViewControllers.CheckBoxViewController item in checkBoxes)
            {
                item.ValueChanged -= OnCheckBoxValueChanged;
                item.Dispose();
            }
            checkBoxes.Clear();
        }

        public override void Dispose()
        {
            // Releases the checkboxes before the base teardown.
            ClearCheckBoxes();
            base.Dispose();
        }
    }
}
