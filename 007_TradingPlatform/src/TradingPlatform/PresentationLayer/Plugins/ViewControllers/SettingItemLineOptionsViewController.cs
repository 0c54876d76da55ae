/*
 * Edits a line options setting by wrapping a LineOptionsViewController that shares this element
 * id. The child is built from the item's current LineOptions and excluded styles, and each
 * populate re-points it to the item's current value. Each LineOptionsUpdated from the child stores
 * a clone into the item and raises OnValueChanged with this controller. Localization sets the
 * child's label and, when an owner plugin exists, localizes the child's line style part using the
 * plugin's folder name.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    public class SettingItemLineOptionsViewController : SettingItemViewController
    {
        private LineOptionsViewController LineOptionsViewController;
        private SettingItemLineOptions settingItemLineOptions;

        public SettingItemLineOptionsViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, SettingItemType.LineOptions, parentId)
        {
            settingItemLineOptions = settingItem as SettingItemLineOptions;
            LineOptionsViewController = new LineOptionsViewController(BindedObject, (LineOptions)settingItemLineOptions.Value, ElementId, settingItemLineOptions.ExcludedStyles);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.LineOptionsViewController?.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            if (LineOptionsViewController != null)
            {
                // Only a LineOptions value replaces the child's options. Any other value leaves
                // the child with the options it already holds.
                if (settingItemLineOptions.Value is LineOptions settingItemLineOption)
                {
                    LineOptionsViewController.lineOptions = settingItemLineOption;
                }

                LineOptionsViewController.Populate();
            }

            // Localize runs on every populate, after the child has been populated.
            Localize();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            LineOptionsViewController.LineOptionsUpdated += LineOptionsViewController_LineOptionsUpdated;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            LineOptionsViewController.LineOptionsUpdated -= LineOptionsViewController_LineOptionsUpdated;
        }

        private void LineOptionsViewController_LineOptionsUpdated(LineOptions item)
        {
            // The item receives the result of Clone() rather than the instance raised by the
            // event.
            settingItemLineOptions.Value = item.Clone() as LineOptions;
            OnValueChanged(this);
        }

        protected override void UpdateEnability()
        {
            base.UpdateEnability();
            LineOptionsViewController.Enabled = Enabled;
        }

        public override void Localize()
        {
            base.Localize();
            LineOptionsViewController.Label = ((string)settingItemLineOptions.Text).Localize();

            if (OwnerPlugin != null)
            {
                // Without an owner plugin, only the label is localized and the line style part is
                // left as is.
                LineOptionsViewController.lineStyleViewController.Localize(OwnerPlugin.PluginInfo.FolderName);
            }
        }
    }
}
