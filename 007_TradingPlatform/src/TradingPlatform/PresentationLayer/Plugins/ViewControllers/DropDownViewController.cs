/*
 * Drives a labelled drop-down that is bound to HTML elements: a label, a value element that shows
 * the selected item's title, and a button that opens a separate DropDownMenu plugin listing Items.
 * Picking an entry there runs the item's Action, which by default assigns SelectedItem. That
 * setter flips the items' Selected flags, rewrites the shown title and raises the value-changed
 * notification. Items must hold the matching entries before SelectedItem can resolve. Localize
 * relies on the titles captured when Items was last assigned.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;

    public partial class DropDownViewController : ViewController
    {
        #region Properties

        private string _label;
        [Bindable("label")]
        public string Label
        {
            get => this._label;
            set
            {
                // SetValue returns false when the value is unchanged, so the label HTML is
                // rewritten only on a real change.
                if (!this.SetValue(ref this._label, value))
                {
                    return;
                }

                this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.SetInnerHtml, this._label);
            }
        }

        /// <summary>
        /// Original titles of Items, in the same order, captured by the Items setter. Localize
        /// retranslates from this source text each time instead of translating titles that are
        /// already translated.
        /// </summary>
        private readonly List<string> unlocalizedItems = new List<string>();
        private ComboItem _selectedItem;
        [Bindable("selectedItem")]
        public ComboItem SelectedItem
        {
            get => this._selectedItem;
            set
            {
                var oldSelectedItem = this.SelectedItem;
                // The incoming item is mapped onto the instance held in Items, first by Equals and
                // then by an equal Value. An item whose value is absent from Items resolves to
                // null and clears the selection.
                var newSelectedItem = value is null
                    ? null
                    : (this.Items?.FirstOrDefault(x => x.Equals(value)) ?? this.Items?.FirstOrDefault(x => x.Value.CompareTo(value.Value) == 0));

                if (!this.SetValue(ref this._selectedItem, newSelectedItem))
                    return;

                if (oldSelectedItem is not null)
                    oldSelectedItem.Selected = false;

                if (this.SelectedItem is not null)
                    this.SelectedItem.Selected = true;

                this.PopulateSelectedItem();
                this.OnValueChanged();
            }
        }

        ///<summary>Set selected item by Value</summary>
        public void SetValue(IComparable value)
        {
            // When no item compares equal to value, the selection is left unchanged. Otherwise the
            // match goes through the SelectedItem setter so the flags and HTML update.
            var value2 = this.Items.FirstOrDefault(x => x.Value.CompareTo(value) == 0);
            if (value2 is not null)
                this.SelectedItem = value2;
        }

        private List<ComboItem> _items;
        [Bindable("items")]
        public List<ComboItem> Items
        {
            get => this._items;
            set
            {
                if (!this.SetValue(ref this._items, value))
                {
                    return;
                }

                this.unlocalizedItems.Clear();

                foreach (var item in this.Items)
                {
                    // Items that arrive without an Action get one that selects them, which runs
                    // when the entry is picked in the menu. Actions already set are kept.
                    item.Action ??= () => this.SelectedItem = item;

                    this.unlocalizedItems.Add(item.Title);
                }

                // Re-resolves the current selection against the new list by Value, so it points at
                // the new instance that has the same value.
                if (this.SelectedItem is not null)
                {
                    this.SetValue(this.SelectedItem.Value);
                }
            }
        }

        #endregion Properties

        /// <summary>
        /// Element whose click opens the menu; it defaults to the value element and subclasses may
        /// point it elsewhere.
        /// </summary>
        protected virtual string ButtonId => this.ValueId;

        #region Constructors

        public DropDownViewController(IHtmlBindable bindedObject, string elementId) 
            : base(bindedObject, elementId)
        {
            // Starts with an empty list so SetValue and Localize have a list to read from the
            // start.
            this.Items = new List<ComboItem>();
        }

        #endregion Constructors

        #region Procedures

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.SetAttributeFor, this.ValueId);
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.PopulateSelectedItem();
        }

        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();

            this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.SetVisible, this.Visible.ToString());
        }

        protected override void UpdateEnability()
        {
            base.UpdateEnability();

            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.SetDisabled, (!this.Enabled).ToString());

            if (this.Enabled)
                this.BindedObject.UpdateHtml(this.ElementId + "-container", HtmlAction.RemoveClass, "disabled");
            else
                this.BindedObject.UpdateHtml(this.ElementId + "-container", HtmlAction.AddClass, "disabled");
        }

        protected override void SubscribeEvents()
        {
            this.BindedObject.AddEventHandler(this.ButtonId, "click", this.OnButtonClick, true, false);
        }

        protected override void UnsubscribeEvents()
        {
            this.BindedObject.RemoveEventHandler(this.ButtonId, "click", this.OnButtonClick);
        }

        /// <summary>
        /// Marks the value element as selected, then opens DropDownMenu just under the control at
        /// (X, Bottom) with the control's size, handing it Items. OnPluginOpened removes the mark
        /// in the command callback.
        /// </summary>
        private void OnButtonClick(string elementId, object eventArgs)
        {
            if (!this.Enabled)
                return;

            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.AddClass, "selected");

            var bounds = this.Bounds;
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "DropDownMenu",
                Parameters = new PluginParameters("parameter", this.Items).Add("Position", new Point(bounds.X, bounds.Bottom)).Add("Size", bounds.Size),
                CommandCallback = this.OnPluginOpened
            });
        }

        private void OnPluginOpened(IPlugin plugin)
        {
            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.RemoveClass, "selected");
        }

        protected virtual void PopulateSelectedItem()
        {
            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.SetInnerHtml, this.SelectedItem?.Title ?? string.Empty);
        }

        public void Localize(string pluginFolder)
        {
            for (var i = 0; i < this.unlocalizedItems.Count; i++)
            {
                // Index i in unlocalizedItems matches index i in Items because the Items setter
                // fills both in list order.
                this.Items[i].Title = loc._(this.unlocalizedItems[i], pluginFolder);
            }
            this.PopulateSelectedItem();
        }
        #endregion Procedures
    }
}
