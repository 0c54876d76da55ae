/*
 * A toolbar button that opens an event-type filter popup and shows a summary of the current
 * selection as its text. A click places the menu just below the button and asks the application to
 * open "FilterPopupPlugin" with the menu, its position and the owner plugin. The button stays
 * checked until the opened plugin raises PopupClose. Checking an item or clearing the menu
 * refreshes the text, marks the toolbar for redraw and raises AplyFiltration so subscribers can
 * filter again.
 */
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace EventLogPanel
{
    class ToolbarFilterButtonItem : ToolBarRendererButtonItem
    {
        public event Action AplyFiltration = null;
        public IPlugin OwnerPlugin { get; set; }
        /// <summary>
        /// Starts with no items, and its clear and item-checked callbacks lead back into this
        /// button.
        /// </summary>
        public TableStringFilterMenu filterMenu;

        public ToolbarFilterButtonItem(IPlugin OwnerPlugin) : base()
        {
            this.OwnerPlugin = OwnerPlugin;
            OnMouseClick += ToolbarFilterButtonItem_OnMouseClick;        
            ContentType = ToolBarRendererButtonItemContentType.TextOnly;
            filterMenu = new TableStringFilterMenu
            {
                Items = new List<TableStringFilterMenuItem>(),
                ClearRequested = OnClearFilter,
                ItemCheckedChanged = OnItemCheckedChanged,
                AllowFiltrerManager = false,
            };

            TextCorrectionY = -2;
        }

        public void UpdateFilterStatus()
        {
            var total = filterMenu.Items.Count;
            var visible = filterMenu.Items.Where(c => c.IsChecked).Count();
       
            string status;
            // An empty menu gives 0 == 0 and also reads "All events".
            if (visible == total || visible == 0)
                status = loc._("All events");
            else
                status = string.Format(loc._("{0}/{1} Event types"), visible.ToString(), total.ToString());

            Text = status;
            // Marks the toolbar background dirty so the new text is drawn.
            parentToolbar.BGisDirty();
        }

        private void ToolbarFilterButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            if (filterMenu == null)
                return;

            // Converts the button's top-left corner from toolbar to screen coordinates. The popup
            // then opens one button-height lower: with a screen top of 100 and a height of 20, the
            // menu sits at 120.
            var point = parentToolbar.PointToScreen(ClientRectangle.Location.X, ClientRectangle.Location.Y);
            filterMenu.Position = new Point(point.X, point.Y + ClientRectangle.Height);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "FilterPopupPlugin",
                Parameters = new PluginParameters("PARAMETER", filterMenu).Add("POSITION", filterMenu.Position).Add("OWNER_PLUGIN", OwnerPlugin),
                CommandCallback = PlaginShowCallback
            });
            // Stays checked while the popup is open; OnPopupClose resets it.
            Checked = true;
        }

        private void OnPopupClose(IPlugin plugin, object[] args)
        {
            Checked = false;
            // The handler removes itself, so each opening leaves at most the one subscription made
            // in PlaginShowCallback.
            if (plugin != null)
                plugin.UnSubscribeEvent("PopupClose", OnPopupClose);
        }

        private void PlaginShowCallback(IPlugin plugin)
        {
            if (plugin != null)
                plugin.SubscribeEvent("PopupClose", OnPopupClose);
        }

        protected void OnFiltrationChanged()
        {
            UpdateFilterStatus();
            AplyFiltration?.Invoke();
        }     

        protected virtual void OnItemCheckedChanged(TableStringFilterMenuItem menuItem)
        {
            OnFiltrationChanged();
        }

        public override void CalcClientRectangle(int x, int y, Graphics gr)
        {
            base.CalcClientRectangle(x, y, gr);
            // The base calculation is overridden with a fixed 140 by 20 size, whatever the text
            // width.
            ClientRectangle.Width = 140;
            ClientRectangle.Height = 20;
        }

        protected virtual void OnClearFilter()
        {
            // Unchecking every item reads as "All events", because zero checked is counted as all.
            filterMenu.Items.ForEach(i=>i.IsChecked = false);
            OnFiltrationChanged();
        }
    }
}
