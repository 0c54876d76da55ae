/*
 * A toolbar combo button whose caption is the title of the selected ComboItem. Assigning Items
 * rewires each item's Action to select that item and records the titles, in order, for later
 * translation. A click opens a popup plugin listing the items just below the button, and the
 * popup's callback unchecks the button again. Changing the selection moves the Selected flags,
 * updates Text, raises ValueChanged and tries to run the bound command. Localize depends on
 * _translations staying index-aligned with Items.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public class ToolbarRendererComboBoxItem : ToolBarRendererComboButtonItem
    {
        private List<ComboItem> _items;
        private List<string> _translations;
        private ComboItem _selectedItem;

        [Bindable("items")]
        public List<ComboItem> Items
        {
            get
            {
                return _items;
            }

            set
            {
                // When SetValue reports no change, the actions and the translation list are left
                // as they were.
                if (!SetValue(ref _items, value, null, "Items"))
                {
                    return;
                }

                _translations.Clear();
                foreach (ComboItem item in Items)
                {
                    ComboItem curItem = item;
                    // Each item's Action selects that item, so choosing it in the popup goes
                    // through the SelectedItem setter.
                    curItem.Action = delegate
                    {
                        SelectedItem = curItem;
                    };
                    _translations.Add(curItem.Title);
                }
            }
        }

        [Bindable("selectedItem")]
        public ComboItem SelectedItem
        {
            get
            {
                return _selectedItem;
            }
            set
            {
                ComboItem selItm = SelectedItem;
                // The value is matched to an entry in Items, first by Equals and then by a Value
                // that compares equal. A null value, or one with no match, gives null and clears
                // the selection.
                ComboItem newValue = ((value == null) ? null : (Items?.FirstOrDefault((ComboItem i) => i.Equals(value)) ?? Items?.FirstOrDefault((ComboItem i) => i.Value.CompareTo(value.Value) == 0)));
                if (!SetValue(ref _selectedItem, newValue, null, "SelectedItem"))
                {
                    return;
                }
                // The old item is unflagged before the new one is flagged, so at most one item in
                // the list is marked Selected.
                if (selItm != null)
                {
                    selItm.Selected = false;
                }
                if (SelectedItem != null)
                {
                    SelectedItem.Selected = true;
                }
                setItemText();
                ValueChanged.InvokeSafely();
                this.TryExecuteCommand(null);
            }
        }

        public event Action ValueChanged;

        public ToolbarRendererComboBoxItem()
        {
            base.OnMouseClick += OnItemMouseClick;
            _translations = new List<string>();
            _items = new List<ComboItem>();
        }

        private void OnItemMouseClick(ToolBarRendererBaseItem item)
        {
            if (base.Enabled)
            {
                base.Checked = true;
                Rectangle rc = ClientRectangle;
                // The popup gets the items, the screen point of the button's bottom-left corner,
                // and the button's size. Checked stays true until the callback clears it.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "Toolbar Combobox Items",
                    Parameters = new PluginParameters("ComboItems", Items).Add("Mouse", parentToolbar.PointToScreen(ClientRectangle.X, ClientRectangle.Y + Height)).Add("Size", rc.Size),
                    CommandCallback = OnCloseComboboxPopupCommandCallback
                });
            }
        }

        protected void OnCloseComboboxPopupCommandCallback(IPlugin obj)
        {
            base.Checked = false;
            parentToolbar?.BGisDirty();
        }

        /// <summary>
        /// Translates from the titles recorded when Items was set, so repeated calls start again
        /// from the originals. The selected item is matched by its current title before that title
        /// is overwritten, which keeps the caption in step.
        /// </summary>
        public void Localize(string pluginFolder)
        {
            for (int i = 0; i < _translations.Count; i++)
            {
                string translation = loc._(_translations[i], pluginFolder);
                if (_selectedItem != null && Items[i].Title.Equals(_selectedItem.Title))
                {
                    _selectedItem.Title = translation;
                    setItemText();
                }
                Items[i].Title = translation;
            }
        }

        private void setItemText()
        {
            Text = SelectedItem?.Title ?? string.Empty;
        }

        /// <summary>
        /// Selects the first item whose Value compares equal. Unlike assigning SelectedItem, a
        /// value with no match leaves the current selection unchanged.
        /// </summary>
        public void SetValue(IComparable value)
        {
            ComboItem comboIs = Items.FirstOrDefault((ComboItem item) => item.Value.CompareTo(value) == 0);
            if (comboIs != null)
            {
                SelectedItem = comboIs;
            }
        }
    }
}
