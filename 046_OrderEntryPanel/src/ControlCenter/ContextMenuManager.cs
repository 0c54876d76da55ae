/*
 * Keeps a set of toolbar items keyed by id and shows their visibility in two ways: as checkable
 * native context menu entries and as one boolean settings group named "CheckBoxes". Toggling a
 * menu entry or loading saved settings both end in the item's SetVisibility delegate. The menu and
 * the settings getter build fresh objects on each call from each item's current GetVisibleState.
 */
using System;
using TradingPlatform.BusinessLayer;
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins;

namespace ControlCenter
{
    class ContextMenuManager : ICustomizable
    {
        public Dictionary<string, ToolbarItem> Items 
        {
            get;
            set;
        }

        public ContextMenuManager()
        {
            this.Items = new Dictionary<string, ToolbarItem>();
        }

        /// <summary>
        /// Null items and items whose id is already present are ignored, so the first item
        /// registered under an id is the one kept.
        /// </summary>
        internal void AddItem(ToolbarItem item)
        {
            if (item == null)
            {
                return;
            }
            
            if (this.Items.ContainsKey(item.Id))
            {
                return;
            }

            this.Items[item.Id] = item;
        }

        /// <summary>
        /// An item without GetVisibleState shows as unchecked; Tag carries the item so that
        /// OnItemClick can find it again.
        /// </summary>
        public List<NativeMenuItem> GetContextMenuItems()
        {
            var result = new List<NativeMenuItem>();

            foreach (var item in this.Items)
            {
                result.Add(new NativeMenuItem()
                {
                    Text = loc._(item.Value.Name),
                    IsCheckable = true,
                    Checked = item.Value.GetVisibleState?.Invoke() ?? false,
                    Tag = item.Value,
                    Action = OnItemClick,
                    ClickType = NativeMenuClickType.CheckboxChange
                });
            }

            return result;
        }

        /// <summary>
        /// The click arrives as a checkbox change, so item.Checked already holds the new state that
        /// is passed on.
        /// </summary>
        private void OnItemClick(NativeMenuItem item)
        {
            if (item.Tag is ToolbarItem tagItem)
            {
                tagItem.SetVisibility?.Invoke(item.Checked);
            }
        }

        /// <summary>
        /// Items without GetVisibleState are left out of the group, so saved settings never contain
        /// them.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                var result = new List<SettingItem>();

                List<SettingItem> checkBoxes = new List<SettingItem>();

                foreach (var item in this.Items)
                {
                    if (item.Value.GetVisibleState != null)
                    {
                        checkBoxes.Add(new SettingItemBoolean(item.Key, item.Value.GetVisibleState()) 
                        {
                            Text = loc._(item.Value.Name)
                        });
                    }
                }

                result.Add(new SettingItemBooleanLocalized("CheckBoxes", checkBoxes)
                {
                    SeparatorGroup = new SettingItemSeparatorGroup(loc._("View"))
                });
                
                return result;
            }
            // A null list is ignored, saved names with no matching item are skipped, and each
            // value is cast to bool.
            set
            {
                if (value == null)
                {
                    return;
                }

                if (value.GetItemByName("CheckBoxes") is SettingItemBooleanLocalized checkBoxes)
                {
                    if (checkBoxes.Value is System.Collections.Generic.List<SettingItem> checkBoxesValue)
                    {
                        foreach (SettingItem cbItem in checkBoxesValue)
                        {
                            if (this.Items.ContainsKey(cbItem.Name))
                            {
                                this.Items[cbItem.Name].SetVisibility?.Invoke((bool)cbItem.Value);
                            }
                        }
                    }
                }
            }
        }

        internal void SetSettings(IList<SettingItem> generalSettings)
        {
            this.Settings = generalSettings;
        }
    }
}
