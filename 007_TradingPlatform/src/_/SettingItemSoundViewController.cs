/*
 * Edits a sound setting whose value is a dictionary of sound items keyed by name. A master
 * checkbox sets EnableSounds on the setting and the enabled state of every per-sound child
 * controller. Each populate disposes the existing children, empties the items container's HTML and
 * builds one SoundItemViewController per dictionary entry, wiring its change and remove events. A
 * child change writes the item back under its name. A remove request deletes the entry and
 * repopulates, which rebuilds every child.
 */
namespace 냤
{
    using System.Collections.Generic;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.BusinessLayer.Utils.Sounds;
    using TradingPlatform.BusinessLayer;
    using 넎;

    internal class SettingItemSoundViewController : SettingItemViewController
    {
        /// <summary>
        /// This is the same dictionary instance as the setting's value at construction, so edits
        /// below mutate the setting's dictionary in place.
        /// </summary>
        private Dictionary<string, SoundItem> soundItems;
        private List<SoundItemViewController> itemControllers;
        private readonly string itemsContainerId;
        private CheckBoxViewController enableSoundsCheckBox;

        private SettingItemSound SoundSettingItem
        {
            get { return (SettingItemSound)this.SettingItem; }
        }

        public SettingItemSoundViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, g.qf.냖넅(), parentId)
        {
            // The container id is ElementId, a separator string and the items-container suffix.
            // Every child row is rendered inside this element.
            this.itemsContainerId = this.ElementId + g.qf.냬낶() + 난.ElementIds.ItemsContainerSuffix;
            this.itemControllers = new List<SoundItemViewController>();
            this.soundItems = (Dictionary<string, SoundItem>)SettingItem.Value;
            this.enableSoundsCheckBox = new CheckBoxViewController(BindedObject, ElementId);
        }

        protected override void SubscribeEvents()
        {
            this.enableSoundsCheckBox.ValueChanged += new ViewControllerValueChangedHandler(OnEnableSoundsChanged);
        }

        protected override void UnsubscribeEvents()
        {
            this.enableSoundsCheckBox.ValueChanged -= new ViewControllerValueChangedHandler(OnEnableSoundsChanged);
        }

        private void OnEnableSoundsChanged(ViewController sender)
        {
            ((SettingItemSound)SettingItem).EnableSounds = this.enableSoundsCheckBox.Checked;

            // Children follow the master checkbox, so unchecking it disables every row without
            // changing each sound's own Enabled flag.
            var enabled = this.enableSoundsCheckBox.Checked;
            foreach (var itemController in this.itemControllers)
            {
                itemController.Enabled = enabled;
            }

            OnValueChanged(null);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.enableSoundsCheckBox.Initialize();
            this.enableSoundsCheckBox.Checked = ((SettingItemSound)SettingItem).EnableSounds;
        }

        protected override void OnPopulate()
        {
            // Existing children are disposed and the container's HTML is emptied before
            // rebuilding, so each populate starts from an empty list and the rows match the
            // dictionary.
            this.enableSoundsCheckBox.Populate();

            foreach (var itemController in this.itemControllers)
            {
                itemController.Dispose();
            }
            this.itemControllers.Clear();

            BindedObject.UpdateHtml(this.itemsContainerId, HtmlAction.SetInnerHtml, string.Empty);

            base.OnPopulate();

            // A new row starts enabled only when sounds are enabled, matching what the master
            // checkbox would set.
            var enabled = SoundSettingItem.EnableSounds;
            foreach (var pair in this.soundItems)
            {
                var itemController = new SoundItemViewController(BindedObject, pair.Value, 난.ElementIds.ItemTemplateId, this.itemsContainerId);
                itemController.Initialize();
                itemController.Populate();
                itemController.Enabled = enabled;
                itemController.ValueChanged += new ViewControllerValueChangedHandler(OnSoundItemChanged);
                itemController.RemoveRequested += new ViewControllerEventHandler(OnSoundItemRemoveRequested);
                this.itemControllers.Add(itemController);
            }
        }

        /// <summary>
        /// Writes a localized string into the element whose id is ElementId plus a suffix. The base
        /// Localize is not called.
        /// </summary>
        public override void Localize()
        {
            BindedObject.UpdateHtml(this.ElementId + g.qf.냖냑(), HtmlAction.SetInnerHtml, loc._(g.qf.냖나()
                , null
                , g.qf.냞납()));
            
        }

        private void OnSoundItemChanged(ViewController sender)
        {
            if (sender is SoundItemViewController itemController)
            {
                // The item is stored under its name, so the dictionary keeps one entry per sound.
                // A sender of another type skips the write but still raises the change.
                this.soundItems[itemController.Item.Name] = itemController.Item;
            }

            SettingItem.Value = this.soundItems;
            OnValueChanged(null);
        }

        private void OnSoundItemRemoveRequested(ViewController sender, System.EventArgs e)
        {
            if (sender is SoundItemViewController itemController)
            {
                // Removing a name that is absent does nothing. Populate then rebuilds every row
                // from the updated dictionary, so the removed row disappears.
                this.soundItems.Remove(itemController.Item.Name);
                OnValueChanged(null);
                Populate();
            }
        }
    }
}
