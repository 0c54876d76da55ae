/*
 * Drives a filter button that opens a TableStringFilterMenu plugin below itself and reports filter
 * changes through AplyFiltration. OnInitialize builds the menu, so clicks and ClearFilter depend
 * on it having run. Checking an item runs UpdateFilterStatus and then AplyFiltration. Clearing and
 * the status update are empty hooks for subclasses.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;

    public class FilterButtonViewController : ViewController
    {
        #region Events

        public event Action AplyFiltration;
        #endregion

        #region Properties
        
        /// <summary>
        /// Created in OnInitialize; before then it is null, which OnButtonClick checks for.
        /// </summary>
        public TableStringFilterMenu filterMenu;
        /// <summary>
        /// Always false here; subclasses report whether a filter is active.
        /// </summary>
        protected virtual bool IsFilterApplied => false;
        #endregion Properties

        #region Constructors
        
        public FilterButtonViewController(IHtmlBindable bindedObject, string elementId)
            : base(bindedObject, elementId)
        {
        }

        #endregion Constructors

        #region Procedures
        
        protected override void OnInitialize()
        {
            base.OnInitialize();

            // ClearRequested points at OnClearFilter, so ClearFilter reaches the subclass override
            // through the menu.
            this.filterMenu = new TableStringFilterMenu
            {
                Items = new(),
                ItemCheckedChanged = this.OnItemCheckedChanged,
                AllowFiltrerManager = false,
                ClearRequested = this.OnClearFilter
            };
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            this.BindedObject.AddEventHandler(this.ElementId, "click", this.OnButtonClick, true, false);
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.BindedObject.RemoveEventHandler(this.ElementId, "click", this.OnButtonClick);
        }

        private void OnButtonClick(string elementId, object eventArgs)
        {
            if (!this.Enabled) return;
            if (this.filterMenu is null) return;

            var bounds = this.Bounds;
            // The position is stored on the menu and also passed as a parameter, together with the
            // owning plugin as CallerPlugin.
            this.filterMenu.Position = new Point(bounds.Left, bounds.Bottom);
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "TableStringFilterMenu",
                Parameters = new PluginParameters("parameter", this.filterMenu).Add("Position", this.filterMenu.Position).Add("CallerPlugin", this.OwnerPlugin),
                CommandCallback = this.OnPluginOpened
            });

            // The value element keeps the selected class until the opened plugin raises
            // PluginRemoving.
            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.AddClass, "selected");
        }

        private void OnPluginOpened(IPlugin plugin)
        {
            // Only plugins that expose IPluginEvents report their removal here; for other plugins
            // the selected class is not removed by this code.
            if (plugin is IPluginEvents pluginEvents)
                pluginEvents.SubscribeEvent("PluginRemoving", this.OnPluginClosed);
        }

        private void OnPluginClosed(IPlugin plugin, object[] args)
        {
            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.RemoveClass, "selected");

            // Unsubscribes itself so a later removal event does not call this handler again.
            if (plugin is IPluginEvents pluginEvents)
                pluginEvents.UnSubscribeEvent("PluginRemoving", this.OnPluginClosed);
        }

        ///<summary>FilterMenu item is selected/deselected</summary>
        protected virtual void OnItemCheckedChanged(TableStringFilterMenuItem menuItem)
        {
            this.OnFiltrationChanged();
        }

        ///<summary>Updates "filtermanager" filters and triggers filtration</summary>
        protected void OnFiltrationChanged()
        {
            this.UpdateFilterStatus();
            this.AplyFiltration?.Invoke();
        }

        public virtual void ClearFilter()
        {
            // Requires OnInitialize to have run; before that filterMenu is null and this call
            // throws.
            this.filterMenu.ClearRequested.Invoke();
        }

        protected virtual void OnClearFilter()
        {
        }
        public virtual void UpdateFilterStatus()
        {
        }
        #endregion Procedures
    }
}
