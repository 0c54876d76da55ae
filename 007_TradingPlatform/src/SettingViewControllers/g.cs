/*
 * Provides list-style setting editors and a reusable removable row. ListSettingItemViewController
 * owns an add button and the rows currently shown. Subclasses create rows through AddItem and tear
 * them down through ClearItems, and a row's RemoveRequested makes the list raise a change and
 * repopulate. RssSettingItemViewController edits an Rss collection in the same way but uses its
 * own private row type with name and URL text boxes. It asks for confirmation before removing an
 * entry and drops entries with neither a name nor a URL when populating. All edits go directly
 * into the shared setting objects, and then OnValueChanged is raised.
 */
using System.Linq;

namespace SettingViewControllers {
    internal abstract class ListSettingItemViewController : TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewController {
        private readonly TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController addButton;
        /// <summary>
        /// Rows in the order they were added. AddItem subscribes each row, and ClearItems
        /// unsubscribes and disposes it.
        /// </summary>
        private readonly System.Collections.Generic.List<RemovableItemViewController> items;
        protected readonly string itemsContainerId;
        protected readonly string headerElementId;

        protected abstract void OnAddClick(object sender, System.EventArgs e);

        /// <summary>
        /// The item container and header ids are this controller's ElementId plus fixed suffixes,
        /// so subclasses can target them. The add button uses ElementId itself.
        /// </summary>
        protected ListSettingItemViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.SettingItem settingItem, string containerId = null) : base(bindedObject, settingItem, g.qf.냖낢(), containerId) {
            itemsContainerId = ElementId + g.qf.냖낶();
            headerElementId = ElementId + g.qf.냖낾();
            addButton = new(bindedObject, ElementId);
            items = [];
        }

        protected override void OnInitialize() {
            base.OnInitialize();

            // The add button follows the base lifecycle: it is initialized and populated right
            // after the base each time.
            addButton.Initialize();
        }

        protected override void OnPopulate() {
            base.OnPopulate();

            addButton.Populate();
        }

        protected override void SubscribeEvents() {
            base.SubscribeEvents();

            // OnAddClick is abstract, so each subclass decides what entry and row an add creates.
            addButton.Click += OnAddClick;
        }

        protected override void UnsubscribeEvents() {
            base.UnsubscribeEvents();

            addButton.Click -= OnAddClick;
        }

        /// <summary>
        /// The button and all rows are torn down before the base dispose.
        /// </summary>
        public override void Dispose() {
            addButton.Dispose();
            ClearItems();

            base.Dispose();
        }

        /// <summary>
        /// A change in any row is reported as a change of the whole list setting.
        /// </summary>
        private void OnItemValueChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender) => OnValueChanged();

        /// <summary>
        /// This only notifies and repopulates. A subclass's OnPopulate rebuilds the rows from its
        /// data, so an override removes the row's backing entry before calling this.
        /// </summary>
        protected virtual void OnItemRemoveRequested(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender, System.EventArgs e) {
            OnValueChanged();
            Populate();
        }

        /// <summary>
        /// The row is initialized and populated before its events are hooked and before it is
        /// tracked. This does not touch the header, so callers follow it with
        /// UpdateHeaderVisibility.
        /// </summary>
        protected void AddItem(RemovableItemViewController item) {
            item.Initialize();
            item.Populate();
            item.ValueChanged += OnItemValueChanged;
            item.RemoveRequested += OnItemRemoveRequested;
            items.Add(item);
        }

        /// <summary>
        /// The visibility value passed is one of two strings, chosen by whether any row exists.
        /// </summary>
        protected void UpdateHeaderVisibility() => BindedObject.UpdateHtml(headerElementId, TradingPlatform.PresentationLayer.Plugins.HtmlAction.SetVisible, items.Any() ? g.qf.냕냏() : g.qf.냕냲());

        /// <summary>
        /// Both handlers are detached before each row is disposed, so disposed rows no longer call
        /// back into this list. The list and the container markup are emptied afterwards.
        /// </summary>
        protected void ClearItems() {
            foreach (RemovableItemViewController item in items) {
                item.ValueChanged -= OnItemValueChanged;
                item.RemoveRequested -= OnItemRemoveRequested;
                item.Dispose();
            }

            items.Clear();
            BindedObject.UpdateHtml(itemsContainerId, TradingPlatform.PresentationLayer.Plugins.HtmlAction.SetInnerHtml, string.Empty);
        }
    }

    internal abstract class RemovableItemViewController : TradingPlatform.PresentationLayer.Plugins.ViewControllers.TemplateViewController {
        /// <summary>
        /// Backing delegate for the explicit RemoveRequested accessors.
        /// </summary>
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewControllerEventHandler removeRequested;
        private readonly TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController removeButton;

        public event TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewControllerEventHandler RemoveRequested {
            add => removeRequested += value;
            remove => removeRequested -= value;
        }

        /// <summary>
        /// The remove button's id is this row's ElementId plus a suffix.
        /// </summary>
        public RemovableItemViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, string templateId, string containerId = null) : base(bindedObject, templateId, containerId) =>
            removeButton = new(BindedObject, ElementId + g.qf.너냠());

        protected override void OnInitialize() {
            base.OnInitialize();

            removeButton.Initialize();
        }

        protected override void OnPopulate() {
            base.OnPopulate();

            removeButton.Populate();
        }

        /// <summary>
        /// Only the remove button click is hooked here. SymbolItemViewController calls this base
        /// and then adds its own handler.
        /// </summary>
        protected override void SubscribeEvents() => removeButton.Click += OnRemoveButtonClick;

        protected override void UnsubscribeEvents() => removeButton.Click -= OnRemoveButtonClick;

        public override void Dispose() {
            removeButton.Dispose();

            base.Dispose();
        }

        /// <summary>
        /// Reports this row as the sender with empty args. With no subscriber nothing happens.
        /// </summary>
        private void OnRemoveButtonClick(object sender, System.EventArgs e) => removeRequested?.Invoke(this, System.EventArgs.Empty);
    }

    internal class RssSettingItemViewController : TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewController {
        /// <summary>
        /// The setting's value viewed as an Rss collection. Entries are added to and removed from
        /// it directly.
        /// </summary>
        private TradingPlatform.BusinessLayer.Utils.Rss rss;
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController addButton;
        private System.Collections.Generic.List<RssSettingItemViewController.RssItemViewController> items;
        private readonly string itemsContainerId;

        public RssSettingItemViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.SettingItem settingItem, string containerId = null) : base(bindedObject, settingItem, g.qf.냖낓(), containerId) {
            rss = settingItem.Value as TradingPlatform.BusinessLayer.Utils.Rss;
            addButton = new(bindedObject, ElementId);
            items = [];
            itemsContainerId = ElementId + g.qf.냖낻();
        }

        protected override void OnInitialize() {
            base.OnInitialize();

            addButton.Initialize();
        }

        protected override void OnPopulate() {
            // Old rows are disposed and the container is cleared before the base populate, so
            // after a removal the rows are rebuilt from rss alone.
            foreach (RssSettingItemViewController.RssItemViewController item in items)
                item.Dispose();

            items.Clear();
            BindedObject.UpdateHtml(itemsContainerId, TradingPlatform.PresentationLayer.Plugins.HtmlAction.SetInnerHtml, string.Empty);

            base.OnPopulate();

            addButton.Populate();

            // Iterates a snapshot because empty entries are removed from rss inside the loop. For
            // example, entries [A, empty, B] produce rows A and B, and the empty entry leaves rss.
            foreach (var rssItem in rss.ToArray())
                if (IsEmpty(rssItem))
                    rss.Remove(rssItem);
                else
                    AddItem(rssItem);
        }

        private void OnItemValueChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender) => OnValueChanged();

        private void OnItemRemoveRequested(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender, System.EventArgs e) {
            // Only the private row type is handled. Any other sender is ignored.
            if (sender is not RssSettingItemViewController.RssItemViewController item)
                return;

            // The prompt uses the row's current name text.
            TradingPlatform.PresentationLayer.Plugins.MessageBoxParameters parameters = new() {
                Message = string.Format(TradingPlatform.BusinessLayer.loc.key(g.qf.냖냐()), item.Name),
                Buttons = TradingPlatform.PresentationLayer.Plugins.MessageBoxButton.YesNo,
                Callback = result => {
                    // Nothing changes unless the user answers Yes.
                    if (result is not TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
                        return;
                    // The backing entry is removed first, so the following Populate rebuilds
                    // without it.
                    rss.Remove(item.RssItem);
                    OnValueChanged();
                    Populate();
                    // Needed when the last entry is removed: Populate then adds no rows, so
                    // AddItem never updates visibility and the list would stay visible.
                    UpdateListVisibility();
                }
            };

            TradingPlatform.PresentationLayer.Plugins.Application.Instance.Notifications.ShowMessageBox(parameters, null);
        }

        protected override void SubscribeEvents() {
            base.SubscribeEvents();

            addButton.Click += OnAddClick;
        }

        protected override void UnsubscribeEvents() {
            base.UnsubscribeEvents();

            addButton.Click -= OnAddClick;
        }

        private void OnAddClick(object sender, System.EventArgs e) {
            TradingPlatform.BusinessLayer.Utils.RssItem rssItem = new() { Active = true };
            // The suffix is the count before adding, plus one: with 2 entries it ends in 3. The
            // non-empty name keeps IsEmpty false, so the new entry survives the next populate even
            // with an empty URL.
            rssItem.Name = g.qf.냖냝() + (rss.Count + 1).ToString();
            rssItem.Url = string.Empty;
            rss.Add(rssItem);
            AddItem(rssItem);
            OnValueChanged();
        }

        /// <summary>
        /// Creates the row from a template inside the items container, then runs the same
        /// initialize, populate and subscribe order as the base AddItem, and refreshes the list
        /// visibility.
        /// </summary>
        private void AddItem(TradingPlatform.BusinessLayer.Utils.RssItem rssItem) {
            RssSettingItemViewController.RssItemViewController item = new(BindedObject, rssItem, g.qf.냖냜(), itemsContainerId);
            item.Initialize();
            item.Populate();
            item.ValueChanged += OnItemValueChanged;
            item.RemoveRequested += OnItemRemoveRequested;
            items.Add(item);
            UpdateListVisibility();
        }

        /// <summary>
        /// An entry is empty only if both the name and the URL are null or empty. Either one alone
        /// keeps it.
        /// </summary>
        private bool IsEmpty(TradingPlatform.BusinessLayer.Utils.RssItem rssItem) => string.IsNullOrEmpty(rssItem.Name) && string.IsNullOrEmpty(rssItem.Url);

        private void UpdateListVisibility() {
            // The list element id is fixed here rather than derived from ElementId.
            if (items.Count > 0) BindedObject.UpdateHtml(g.qf.냖냻(), TradingPlatform.PresentationLayer.Plugins.HtmlAction.SetVisible, g.qf.냕냏());
            else BindedObject.UpdateHtml(g.qf.냖냻(), TradingPlatform.PresentationLayer.Plugins.HtmlAction.SetVisible, g.qf.냕냲());
        }

        /// <summary>
        /// A row editing one RssItem through name and URL text boxes. Text edits are written
        /// straight into that item.
        /// </summary>
        private class RssItemViewController : TradingPlatform.PresentationLayer.Plugins.ViewControllers.TemplateViewController {
            private TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewControllerEventHandler removeRequested;
            private TradingPlatform.BusinessLayer.Utils.RssItem rssItem;
            private TradingPlatform.PresentationLayer.Plugins.ViewControllers.TextBoxViewController nameTextBox;
            private TradingPlatform.PresentationLayer.Plugins.ViewControllers.TextBoxViewController urlTextBox;
            private TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController removeButton;

            public event TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewControllerEventHandler RemoveRequested {
                add => removeRequested += value;
                remove => removeRequested -= value;
            }

            /// <summary>
            /// Read from the text box, which OnNameChanged keeps in step with RssItem.Name.
            /// </summary>
            public string Name => nameTextBox.Text;

            public TradingPlatform.BusinessLayer.Utils.RssItem RssItem {
                get => rssItem;
                private set => rssItem = value;
            }

            public RssItemViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.Utils.RssItem item, string templateId, string containerId = null) : base(bindedObject, templateId, containerId) {
                RssItem = item;
                nameTextBox = new(BindedObject, ElementId + g.qf.냀냦(), false);
                urlTextBox = new(BindedObject, ElementId + g.qf.낟냖(), false);
                removeButton = new(BindedObject, ElementId + g.qf.너냠());
            }

            protected override void OnInitialize() {
                base.OnInitialize();

                removeButton.Initialize();
                nameTextBox.Initialize();
                urlTextBox.Initialize();
            }

            protected override void OnPopulate() {
                base.OnPopulate();

                removeButton.Populate();
                nameTextBox.Initialize();
                urlTextBox.Initialize();

                // The text boxes show the entry's stored values. The change handlers ignore events
                // while SuspendEventsEnabled is set.
                nameTextBox.Text = RssItem.Name;
                urlTextBox.Text = RssItem.Url;
            }

            protected override void SubscribeEvents() {
                nameTextBox.ValueChanged += OnNameChanged;
                urlTextBox.ValueChanged += OnUrlChanged;
                removeButton.Click += OnRemoveButtonClick;
            }

            protected override void UnsubscribeEvents() {
                nameTextBox.ValueChanged -= OnNameChanged;
                urlTextBox.ValueChanged -= OnUrlChanged;
                removeButton.Click -= OnRemoveButtonClick;
            }

            public override void Dispose() {
                removeButton.Dispose();
                // The row drops its reference to the entry when disposed.
                RssItem = null;

                base.Dispose();
            }

            private void OnNameChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender) {
                // While events are suspended the text is neither copied into RssItem nor reported
                // as a change.
                if (SuspendEventsEnabled)
                    return;
                RssItem.Name = nameTextBox.Text;
                OnValueChanged();
            }

            private void OnUrlChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender) {
                if (SuspendEventsEnabled)
                    return;
                RssItem.Url = urlTextBox.Text;
                OnValueChanged();
            }

            private void OnRemoveButtonClick(object sender, System.EventArgs e) => RaiseRemoveRequested();

            /// <summary>
            /// Raised with this row as the sender. The parent's handler relies on that to find the
            /// entry.
            /// </summary>
            private void RaiseRemoveRequested() => removeRequested?.Invoke(this, System.EventArgs.Empty);
        }
    }
}
