/*
 * Holds one renderer per heat map view mode and stands in front of them as one object. Colors,
 * data containers, Initialize and Dispose go to every registered renderer, while layout margins,
 * Refresh, SelectAllItems and SelectedItems act only on the renderer for the current ViewMode.
 * Registering a renderer subscribes to its click, context-menu and settings events and raises them
 * again as this group's own events. Unregistering removes those handlers. The color setters push
 * values only to renderers registered at that moment, so renderers should be registered before
 * OnThemeChanged or the Settings setter runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Panels.Common;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using MarketHeatMapPanel.Renderers.Common;
using System.Drawing;
using TradingPlatform.PresentationLayer;

namespace MarketHeatMapPanel.Renderers
{
    class HeatMapViewRenderersGroup : ICustomizable
    {
        /// <summary>
        /// RegisterViewRenderer keeps the rule of at most one renderer per view mode; writing to
        /// this public dictionary directly skips the event subscriptions.
        /// </summary>
        public Dictionary<MarketHeatMapView, BaseHeatMapViewRenderer> ViewRenderers;

        #region SETTINGS

        private Color positive3;
        /// <summary>
        /// The setter stores the color and copies it to every renderer registered now; a renderer
        /// registered later keeps its own color until this is set again. The other three color
        /// properties follow the same pattern.
        /// </summary>
        protected Color Positive3
        {
            get { return positive3; }
            set
            {
                positive3 = value;
                foreach (var renderer in this.ViewRenderers.Values)
                {
                    renderer.Positive3 = value;
                }
            }
        }

        private Color negative3;
        protected Color Negative3
        {
            get { return negative3; }
            set
            {
                negative3 = value;
                foreach (var renderer in this.ViewRenderers.Values)
                {
                    renderer.Negative3 = value;
                }
            }
        }

        private Color neutral;
        /// <summary>
        /// The backing field is called neutral, but the settings key is nameof(Neutral0), so
        /// renaming the property changes the stored setting name.
        /// </summary>
        protected Color Neutral0
        {
            get { return neutral; }
            set
            {
                neutral = value;
                foreach (var renderer in this.ViewRenderers.Values)
                {
                    renderer.Neutral0 = value;
                }
            }
        }

        private Color enableFontItemsColor;
        protected Color EnableFontItemsColor
        {
            get { return enableFontItemsColor; }
            set
            {
                enableFontItemsColor = value;
                foreach (var renderer in this.ViewRenderers.Values)
                {
                    renderer.EnableFontItemsColor = value;
                }
            }
        }

        #endregion

        /// <summary>
        /// Items in this list are placed at the top of every renderer's context menu, ahead of the
        /// renderer's own items.
        /// </summary>
        public IList<NativeMenuItem> ContextMenuItems { get; private set; }

        private MarketHeatMapView viewMode;
        public MarketHeatMapView ViewMode
        {
            get => viewMode;
            set 
            { 
                viewMode = value;
                foreach (var renderer in this.ViewRenderers)
                {
                    // Only the renderer keyed by the new mode becomes visible. If no renderer is
                    // registered for that mode, all renderers are hidden.
                    renderer.Value.Visible = renderer.Key == value;
                }
            }
        }


        /// <summary>
        /// There is no key check here, unlike Refresh, so the current mode must have a registered
        /// renderer or the dictionary indexer throws KeyNotFoundException. Each selected item must
        /// also be a BaseHeatMapViewItem for the cast to succeed.
        /// </summary>
        public System.Collections.Generic.IList<DataContainer> SelectedItems => this.ViewRenderers[this.viewMode].SelectedItems.Select(i => ((BaseHeatMapViewItem)i).DataContainer).ToList();


        #region EVENTS

        public event Action<DataContainer> OnElementClick;
        public event Action<NativeContextMenu> ContextMenuReady;
        public event Action OnSettingsContextMenuClick;

        #endregion EVENTS



        public HeatMapViewRenderersGroup()
        {
            this.ViewRenderers = new Dictionary<MarketHeatMapView, BaseHeatMapViewRenderer>();
            this.ContextMenuItems = new List<NativeMenuItem>();
        }

        internal void Initialize()
        {
            foreach (var renderer in this.ViewRenderers.Values)
            {
                renderer.Initialize();
            }
        }

        internal void OnLayoutUpdated(NativeThickness nativeThickness)
        {
            // Layout changes before the active renderer is registered are ignored.
            if (!this.ViewRenderers.ContainsKey(this.viewMode))
                return;

            this.ViewRenderers[this.viewMode].Layout.Margin = nativeThickness;
        }

        /// <summary>
        /// The background is set directly on each renderer, while the four colors go through the
        /// property setters, which also reach every renderer. The text color is always white,
        /// whatever the theme.
        /// </summary>
        internal void OnThemeChanged()
        {
            foreach(var renderer in this.ViewRenderers.Values)
            {
                renderer.BackgroundColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            }

            this.EnableFontItemsColor = Color.White;
            this.Positive3 = Application.Instance.Themes.SelectedTheme.SuccessColor;
            this.Neutral0 = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            this.Negative3 =  Application.Instance.Themes.SelectedTheme.DangerColor;
        }


        #region GENERAL METHODS

        private void Renderer_ContextMenuReady(NativeContextMenu menu)
        {
            // The group's items go in at index 0, ahead of the renderer's items, before
            // subscribers get the menu to change it further.
            menu.Items.InsertRange(0, this.ContextMenuItems);
            this.ContextMenuReady?.Invoke(menu);
        }

        internal void SelectAllItems()
        {
            // There is no key check, so this throws KeyNotFoundException if no renderer is
            // registered for the current mode.
            this.ViewRenderers[viewMode].SelectAllItems();
        }

        internal void Refresh()
        {
            if (!this.ViewRenderers.ContainsKey(this.viewMode))
                return;
            
            this.ViewRenderers[this.viewMode].Redraw();
        }

        internal void Dispose()
        {
            // The loop runs over a ToList copy because UnRegisterViewRenderer removes entries, and
            // changing a Dictionary while enumerating it throws InvalidOperationException.
            // Handlers are detached before each renderer is disposed.
            foreach(var renderer in this.ViewRenderers.ToList())
            {                
                this.UnRegisterViewRenderer(renderer.Key);
                renderer.Value.Dispose();
            }
        }


        #endregion GENERAL METHODS



        #region ICustomizable Members

        /// <summary>
        /// The getter builds a new list on each call from the current field values. The item names
        /// must match the names the setter looks up, and the text color uses the literal
        /// "EnableTextColor" rather than a nameof.
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get
            {
                var list = new List<SettingItem>();

                var items = new List<SettingItem>
                {
                    new SettingItemColor("EnableTextColor", this.enableFontItemsColor)
                    {
                        Text = loc._("Text color"),
                    },
                    new SettingItemColor(nameof(this.Positive3), this.positive3)
                    {
                        ColorText = "Color",
                        Text = loc._("High values color"),
                    },
                    new SettingItemColor(nameof(this.Neutral0), this.neutral)
                    {
                        ColorText = "Color",
                        Text = loc._("Middle values color")

                    }
                    ,
                    new SettingItemColor(nameof(this.Negative3), this.negative3)
                    {
                        ColorText = "Color",
                        Text = loc._("Low values color")
                    }
                };

                items.ForEach
                (
                    x => 
                        x.SeparatorGroup = new SettingItemSeparatorGroup("", 10)
                );

                list.AddRange(items);

                return list;
            }
            set
            {
                // Each color is applied only if an item with that name exists and is a
                // SettingItemColor, so a partial list leaves the other colors unchanged. Refresh
                // then repaints only the active view.
                if (value.GetItemByName("EnableTextColor") is SettingItemColor txtColor)
                    this.EnableFontItemsColor = (Color)txtColor;


                if (value.GetItemByName(nameof(this.Positive3)) is SettingItemColor positiveColor)
                    this.Positive3 = (Color)positiveColor;


                if (value.GetItemByName(nameof(this.Neutral0)) is SettingItemColor neutralColor)
                    this.Neutral0 = (Color)neutralColor;


                if (value.GetItemByName(nameof(this.Negative3)) is SettingItemColor negativeColor)
                    this.Negative3 = (Color)negativeColor;

                this.Refresh();
            }
        }

        #endregion ICustomizable Members

        #region TreeMap sources region

        /// <summary>
        /// Every renderer gets the container, so switching ViewMode later shows the same data set.
        /// </summary>
        internal void AddDataContainer(DataContainer container)
        {
            foreach (var renderer in this.ViewRenderers.Values)
            {
                renderer.AddCell(container);
            }
        }

        internal void RemoveDataContainer(DataContainer dataContainer)
        {
            foreach (var renderer in this.ViewRenderers.Values)
            {
                renderer.RemoveCell(dataContainer);
            }
        }

        internal void RegisterViewRenderer(BaseHeatMapViewRenderer renderer, MarketHeatMapView viewMode)
        {
            // A second renderer for a mode that is already taken is ignored and not subscribed, so
            // disposing it stays with the caller. Registering does not set visibility or colors.
            if (this.ViewRenderers.ContainsKey(viewMode))
                return;

            this.ViewRenderers[viewMode] = renderer;
            renderer.OnElementClick += new Action<BaseHeatMapViewRenderer, DataContainer>(this.Renderer_OnElementClick);
            renderer.ContextMenuReady += new Action<NativeContextMenu>(this.Renderer_ContextMenuReady);
            renderer.OnSettingsContextMenuClick += this.Renderer_OnSettingsContextMenuClick;
        }

        internal void UnRegisterViewRenderer(MarketHeatMapView viewMode)
        {
            if (!this.ViewRenderers.ContainsKey(viewMode))
                return;

            var renderer = this.ViewRenderers[viewMode];
            // Removing with new delegate instances works because delegate equality compares target
            // and method.
            renderer.OnElementClick -= new Action<BaseHeatMapViewRenderer, DataContainer>(this.Renderer_OnElementClick);
            renderer.ContextMenuReady -= new Action<NativeContextMenu>(this.Renderer_ContextMenuReady);
            renderer.OnSettingsContextMenuClick -= this.Renderer_OnSettingsContextMenuClick;
            this.ViewRenderers.Remove(viewMode);
        }

        #endregion TreeMap sources region

        #region EVENTS REGION

        private void Renderer_OnElementClick(BaseHeatMapViewRenderer sender, DataContainer obj)
        {
            // The sender renderer is dropped, so subscribers get only the clicked container.
            this.OnElementClick?.Invoke(obj);
        }

        private void Renderer_OnSettingsContextMenuClick(BaseHeatMapViewRenderer sender)
        {
            this.OnSettingsContextMenuClick?.Invoke();
        }

        #endregion EVENTS REGION

    }
}
