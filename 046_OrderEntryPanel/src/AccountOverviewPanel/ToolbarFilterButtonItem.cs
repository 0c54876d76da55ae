/*
 * Toolbar button that opens a filter popup and shows how many filter items are checked. A click
 * places the menu just below the button in screen coordinates and sends an open-plugin command
 * carrying the menu, its position and the owner plugin, then marks the button checked. The command
 * callback subscribes to the popup's "PopupClose" event, which unchecks the button and removes
 * that subscription. Checking an item or clearing the filter both pass through
 * OnFiltrationChanged, which refreshes the caption and then raises AplyFiltration.
 */
namespace AccountOverviewPanel
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Graphics;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    /// <summary>
    /// Filter button with a text and a check symbol.
    /// </summary>
    internal class ToolbarFilterButtonItem : ToolBarRendererButtonItem
    {
        /// <summary>
        /// The filter menu.
        /// </summary>
        public TableStringFilterMenu filterMenu;

        /// <summary>
        /// Base caption in its untranslated form. It is localized each time the caption is rebuilt.
        /// </summary>
        private string text;

        /// <summary>
        /// Invokes after aply filtration.
        /// </summary>
        public event Action AplyFiltration;

        /// <summary>
        /// Gets or sets the owner plugin.
        /// </summary>
        public IPlugin OwnerPlugin { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="ToolbarFilterButtonItem"/> class.
        /// </summary>
        /// <param name="OwnerPlugin">Owne plugin.</param>
        /// <param name="text">Button text.</param>
        public ToolbarFilterButtonItem(IPlugin OwnerPlugin, string text)
        {
            this.text = text;
            this.OwnerPlugin = OwnerPlugin;
            this.OnMouseClick += this.ToolbarFilterButtonItem_OnMouseClick;

            this.ContentType = ToolBarRendererButtonItemContentType.TextAndGlyph;

            // The menu's item list starts empty, and its check and clear callbacks point back at
            // this button.
            this.filterMenu = new TableStringFilterMenu()
            {
                Items = new List<TableStringFilterMenuItem>(),
                ItemCheckedChanged = this.OnItemCheckedChanged,
                ClearRequested = this.OnClearFilter,
                AllowFiltrerManager = false,
            };

            this.TextCorrectionY = -2;
        }

        /// <summary>
        /// Update filter status.
        /// </summary>
        public void UpdateFilterStatus()
        {
            // With 5 items and 2 checked, the caption becomes the localized "{0}/{1} {2}" format
            // filled with "2/5" and the raw text. When all items or none are checked, only the
            // localized text is shown.
            int count = this.filterMenu.Items.Count;
            int activeCount = this.filterMenu.Items.Where(c => c.IsChecked).Count();

            string caption;
            if (activeCount == count || activeCount == 0)
            {
                caption = $"{loc._(this.text)}";
            }
            else
            {
                caption = string.Format(loc._("{0}/{1} {2}"), activeCount.ToString(), count.ToString(), this.text);
            }

            this.Text = caption;
            // The toolbar background is marked dirty, so the new caption is drawn.
            this.parentToolbar.BGisDirty();
        }

        /// <summary>
        /// Mouse click event handler.
        /// </summary>
        /// <param name="obj">Toolbar button item.</param>
        private void ToolbarFilterButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            if (this.filterMenu == null)
            {
                return;
            }

            // Converts the button's top-left corner to screen coordinates. The menu goes one
            // button height lower, which is 20 per CalcClientRectangle.
            Point point = this.parentToolbar.PointToScreen(this.ClientRectangle.Location.X, this.ClientRectangle.Location.Y);

            this.filterMenu.Position = new Point(point.X, point.Y + this.ClientRectangle.Height);

            Application.Instance.SendCommand(
                new ApplicationCommandOpenPlugin()
                {
                    Name = "FilterPopupPlugin",
                    Parameters = new PluginParameters("PARAMETER", this.filterMenu)
                    .Add("POSITION", this.filterMenu.Position)
                    .Add("OWNER_PLUGIN", this.OwnerPlugin)
                    ,
                    CommandCallback = this.PlaginShowCallback,
                });
            // The button stays checked until the popup raises "PopupClose".
            this.Checked = true;
        }

        /// <summary>
        /// The handler unsubscribes itself, so each opening adds exactly one subscription.
        /// </summary>
        private void OnPopupClose(IPlugin plugin, object[] args)
        {
            this.Checked = false;

            if (plugin != null)
            {
                plugin.UnSubscribeEvent("PopupClose", this.OnPopupClose);
            }
        }

        /// <summary>
        /// Receives the opened plugin. A null plugin means no close event will be subscribed.
        /// </summary>
        private void PlaginShowCallback(IPlugin plugin)
        {
            if (plugin != null)
            {
                plugin.SubscribeEvent("PopupClose", this.OnPopupClose);
            }
        }

        /// <summary>
        /// Event handler on filtration changed.
        /// </summary>
        protected void OnFiltrationChanged()
        {
            // The caption is updated before AplyFiltration is raised.
            this.UpdateFilterStatus();
            this.AplyFiltration?.Invoke();
        }

        /// <summary>
        /// Item checked event handler.
        /// </summary>
        /// <param name="menuItem">Chacked menu item.</param>
        protected virtual void OnItemCheckedChanged(TableStringFilterMenuItem menuItem)
        {
            this.OnFiltrationChanged();
        }

        /// <inheritdoc />
        public override void CalcClientRectangle(int x, int y, Graphics gr)
        {
            base.CalcClientRectangle(x, y, gr);
            // A fixed 140 by 20 size replaces the base measurement, so the caption's length does
            // not change the button's width.
            this.ClientRectangle.Width = 140;
            this.ClientRectangle.Height = 20;
        }

        protected virtual void OnClearFilter()
        {
            // Unchecking every item returns the caption to the plain text.
            this.filterMenu.Items.ForEach(i => { i.IsChecked = false; });
            this.OnFiltrationChanged();
        }
    }
}
