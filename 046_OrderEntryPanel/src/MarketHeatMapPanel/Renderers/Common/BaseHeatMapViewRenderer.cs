namespace MarketHeatMapPanel.Renderers.Common
{
    using System.Collections.Generic;
    using System;
    using System.Drawing;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    /// <summary>
    /// Base Heat map renderer.
    /// </summary>
    internal abstract class BaseHeatMapViewRenderer : ToolBarRenderer, ICustomizable
    {
        #region private fields

        /// <summary>
        /// Cells of data.
        /// </summary>
        protected Dictionary<DataContainer, BaseHeatMapViewItem> cells;

        /// <summary>
        /// Selected area.
        /// </summary>
        protected Rectangle selectedArea;

        /// <summary>
        /// Is selection area active.
        /// </summary>
        protected bool isSelectModeActive;

        /// <summary>
        /// Fixed selection area position.
        /// </summary>
        protected Point fixSelectAreaPosition = new Point();

        /// <summary>
        /// Enable font cell color.
        /// </summary>
        private Color enableFontItemsColor;

        /// <summary>
        /// Positive color 3 level.
        /// </summary>
        private Color positive3;

        /// <summary>
        /// Negative color 3 level.
        /// </summary>
        private Color negative3;

        /// <summary>
        /// Select area color.
        /// </summary>
        protected Color selectedAreaColor;

        /// <summary>
        /// Select area border pen.
        /// </summary>
        protected Pen selectAreaBorderPen;

        /// <summary>
        /// Select area  brush.
        /// </summary>
        protected Brush selectAreaBrush;
        #endregion

        #region constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="BaseHeatMapViewRenderer"/> class.
        /// </summary>
        /// <param name="window">Platform renderer window.</param>
        public BaseHeatMapViewRenderer(INativeWindow window)
            : base(window)
        {
            this.cells = new Dictionary<DataContainer, BaseHeatMapViewItem>();
        }
        #endregion

        #region events

        /// <summary>
        /// On element click.
        /// </summary>
        public virtual event Action<BaseHeatMapViewRenderer, DataContainer> OnElementClick;

        /// <summary>
        /// On settings context menu click.
        /// </summary>
        public virtual event Action<BaseHeatMapViewRenderer> OnSettingsContextMenuClick;
        #endregion

        #region properties

        /// <summary>
        /// Gets or sets cell margin.
        /// </summary>
        public NativeThickness CellMargin { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether control can redraw.
        /// </summary>
        public bool AllowRedraw { get; set; }

        /// <summary>
        /// Gets or sets enabled font cell color.
        /// </summary>
        public Color EnableFontItemsColor
        {
            get
            {
                return this.enableFontItemsColor;
            }

            set
            {
                this.enableFontItemsColor = value;

                // The new color is pushed to existing cells; AddCell applies it to cells added
                // later.
                if (this.cells != null)
                {
                    foreach (BaseHeatMapViewItem item in this.cells.Values)
                    {
                        item.EnableFontColor = value;
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets a positive level 3 color.
        /// </summary>
        public Color Positive3
        {
            get
            {
                return this.positive3;
            }

            set
            {
                this.positive3 = value;
                // Lower levels reuse the level 3 color with reduced alpha. For an opaque color (A
                // 255), level 2 gets alpha 153 and level 1 gets alpha 76.
                this.Positive2 = Color.FromArgb((int)(this.positive3.A * 0.6), this.positive3);
                this.Positive1 = Color.FromArgb((int)(this.positive3.A * 0.3), this.positive3);
            }
        }

        /// <summary>
        /// Gets or sets a positive level 2 color.
        /// </summary>
        private Color Positive2 { get; set; }

        /// <summary>
        /// Gets or sets a positive level 1 color.
        /// </summary>
        private Color Positive1 { get; set; }

        /// <summary>
        /// Gets or sets a neutral level 0 color.
        /// </summary>
        public Color Neutral0 { get; set; }

        /// <summary>
        /// Gets or sets a negative level 1 color.
        /// </summary>
        private Color Negative1 { get; set; }

        /// <summary>
        /// Gets or sets a negative level 2 color.
        /// </summary>
        private Color Negative2 { get; set; }

        /// <summary>
        /// Gets or sets a negative level 3 color.
        /// </summary>
        public Color Negative3
        {
            get
            {
                return this.negative3;
            }

            set
            {
                this.negative3 = value;
                // Same alpha scaling as the positive levels: 0.6 and 0.3 of the level 3 alpha.
                this.Negative2 = Color.FromArgb((int)(this.negative3.A * 0.6), this.negative3);
                this.Negative1 = Color.FromArgb((int)(this.negative3.A * 0.3), this.negative3);
            }
        }

        /// <summary>
        /// Gets or sets select area color.
        /// </summary>
        public Color SelectAreaColor
        {
            get
            {
                return this.selectedAreaColor;
            }

            set
            {
                this.selectedAreaColor = value;
                this.selectAreaBorderPen = new Pen(value);
                // The fill is the selection color at alpha 76 so cells stay visible underneath;
                // the border uses the full color.
                this.selectAreaBrush = new SolidBrush(Color.FromArgb(76, value));
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether sorted cell.
        /// </summary>
        public bool AllowSortCells { get; set; }

        /// <summary>
        /// Gets selected items.
        /// </summary>
        public IList<ToolBarRendererBaseItem> SelectedItems
        {
            get
            {
                return this.items.Where(i =>
                {
                    var item = i as BaseHeatMapViewItem;
                    return item != null && item.IsSelected;
                }).Select(i => i).ToList();
            }
        }
        #endregion

        #region ICustomizable impl.

        /// <summary>
        /// Gets or sets renderer settings.
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> settings = new List<SettingItem>();

                var colorSettings = new List<SettingItem>()
                {
                    new SettingItemColor("EnableTextColor", this.EnableFontItemsColor) { Text = "Text color".Localize() },
                    new SettingItemColor(nameof(this.Positive3), this.Positive3) { Text = "High values color".Localize() },
                    new SettingItemColor(nameof(this.Neutral0), this.Neutral0) { Text = "Middle values color".Localize() },
                    new SettingItemColor(nameof(this.Negative3), this.Negative3) { Text = "Low values color".Localize() },
                };

                foreach (SettingItem colorSetting in colorSettings)
                {
                    colorSetting.SeparatorGroup = new SettingItemSeparatorGroup(string.Empty, 10);
                }

                settings.AddRange(colorSettings);

                return settings;
            }

            set
            {
                // Each color is applied only when its setting is present and is a color setting,
                // so a partial or null list leaves the other colors unchanged.
                if (value?.GetItemByName("EnableTextColor") is SettingItemColor enableColor)
                {
                    this.EnableFontItemsColor = enableColor;
                }

                if (value?.GetItemByName(nameof(this.Positive3)) is SettingItemColor positive3Color)
                {
                    this.Positive3 = positive3Color;
                }

                if (value?.GetItemByName(nameof(this.Neutral0)) is SettingItemColor neutral0Color)
                {
                    this.Neutral0 = neutral0Color;
                }

                if (value?.GetItemByName(nameof(this.Negative3)) is SettingItemColor negative3Color)
                {
                    this.Negative3 = negative3Color;
                }

                this.BGisDirty();
            }
        }
        #endregion

        #region overrides

        /// <summary>
        /// Draw image from canvas.
        /// </summary>
        /// <param name="gr">Graphic object.</param>
        protected override void DrawBitmap(Graphics gr)
        {
            if (this.isSelectModeActive)
            {
                this.DrawSelectArea(gr);
            }
        }

        /// <summary>
        /// Reset all rendering resource when theme was changed.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            this.EnableFontItemsColor = Color.White;
            this.SelectAreaColor = Application.Instance.Themes.SelectedTheme.AccentColor;
            this.Positive3 = Application.Instance.Themes.SelectedTheme.SuccessColor;
            this.Neutral0 = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            this.Negative3 = Application.Instance.Themes.SelectedTheme.DangerColor;
        }
        #endregion

        #region internal methods

        internal virtual void AddCell(DataContainer container)
        {
        }

        /// <summary>
        /// Add cell.
        /// </summary>
        /// <param name="item">Heat map item.</param>
        protected void AddCell(BaseHeatMapViewItem item)
        {
            // A second cell for the same container is ignored, so each container has at most one
            // item and one click subscription.
            if (!this.cells.ContainsKey(item.DataContainer))
            {
                this.AddItem(item);

                this.cells[item.DataContainer] = item;
                item.OnMouseClick += this.Item_OnMouseClick;

                // The theme is applied before the font color; OnThemeChanged resets the font color
                // to white, and this line then replaces it with the renderer's text color.
                item.OnThemeChanged();
                item.EnableFontColor = this.EnableFontItemsColor;
            }
        }

        /// <summary>
        /// On item click action.
        /// </summary>
        /// <param name="obj">Toolbar item.</param>
        private void Item_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            if (!(obj is BaseHeatMapViewItem item))
            {
                return;
            }

            this.OnElementClick?.Invoke(this, item.DataContainer);
        }

        /// <summary>
        /// Remove cell.
        /// </summary>
        /// <param name="data">Cell data.</param>
        internal virtual void RemoveCell(DataContainer data)
        {
            if (this.cells.ContainsKey(data))
            {
                // The handler is detached before removal so the removed item no longer raises
                // OnElementClick.
                this.cells[data].OnMouseClick -= this.Item_OnMouseClick;
                this.RemoveItem(this.cells[data]);

                this.cells.Remove(data);
                this.Redraw();
            }
        }
        #endregion

        #region protected methods

        /// <summary>
        /// Gets color correspond to element value.
        /// </summary>
        /// <param name="elementValue">Element value.</param>
        /// <param name="min">Minimum value.</param>
        /// <param name="max">Maximum value.</param>
        /// <returns>Color.</returns>
        protected virtual Color GetElementBackgroundColor(double elementValue, double min, double max)
        {
            // Each side of zero is split into three equal bands of its own extreme, and rounding
            // picks the band. With max 9 the band width is 3, so a value of 4 rounds to 1 (level
            // 1) and 7.6 rounds to 3 (level 3).
            var ddMin = min / 3;
            var ddMax = max / 3;

            if (elementValue > 0)
            {
                var levelMaxValue = Math.Round(elementValue / ddMax);
                if (levelMaxValue >= 3)
                {
                    return this.Positive3;
                }
                else if (levelMaxValue >= 2)
                {
                    return this.Positive2;
                }
                else if (levelMaxValue >= 1)
                {
                    return this.Positive1;
                }
                else
                {
                    return this.Neutral0;
                }
            }
            else
            {
                // min is expected to be negative, so a negative value divided by a negative band
                // gives a positive level. A value of exactly 0 also takes this branch; 0 divided
                // by the band gives level 0 and Neutral0 unless min is 0.
                var levelMinValue = Math.Round(elementValue / ddMin);
                if (levelMinValue >= 3)
                {
                    return this.Negative3;
                }
                else if (levelMinValue >= 2)
                {
                    return this.Negative2;
                }
                else if (levelMinValue >= 1)
                {
                    return this.Negative1;
                }
                else
                {
                    return this.Neutral0;
                }
            }
        }

        /// <summary>
        /// Draw select apply.
        /// </summary>
        /// <param name="gr">Graphic Object for draw.</param>
        protected virtual void DrawSelectArea(Graphics gr)
        {
            gr.FillRectangle(this.selectAreaBrush, this.selectedArea);
            gr.DrawRectangle(this.selectAreaBorderPen, this.selectedArea);
        }

        /// <summary>
        /// Select all cells.
        /// </summary>
        internal void SelectAllItems()
        {
            foreach (BaseHeatMapViewItem item in this.cells.Values)
            {
                item.IsSelected = true;
            }

            this.BGisDirty();
        }

        /// <summary>
        /// Call context menu.
        /// </summary>
        /// <param name="hoverItem">Items under cursor.</param>
        /// <returns>Toolbar item.</returns>
        protected virtual NativeContextMenu CallElementContextMenuReady(BaseHeatMapViewItem hoverItem)
        {
            return new NativeContextMenu(
                new[]
                {
                    new NativeMenuSeparator(),
                        new NativeMenuItem { Text = "Create panel".Localize(), Items = new List<NativeMenuItem>
                        {
                            CreateCallPluginMenuItem("Chart", "ChartPanel", hoverItem?.DataContainer?.Symbol),
                            CreateCallPluginMenuItem("Order entry", "SingleOrderEntryPanel", hoverItem?.DataContainer?.Symbol),
                            CreateCallPluginMenuItem("Market Depth", "MarketDepthPanel", hoverItem?.DataContainer?.Symbol),
                            CreateCallPluginMenuItem("DOM Trader", "LadderViewPanel", hoverItem?.DataContainer?.Symbol),
                            CreateCallPluginMenuItem("Time & Sales", "TimeAndSalesPanel", hoverItem?.DataContainer?.Symbol),
                        },
                        Enabled = hoverItem != null},
                    new NativeMenuItem { Text = "Settings".Localize(), Action = n => { this.OnSettingsContextMenuClick?.Invoke(this); } },
                });
        }

        /// <summary>
        /// Create menu item for call plugin.
        /// </summary>
        /// <param name="title">Title.</param>
        /// <param name="panelName">Panel name.</param>
        /// <param name="symbol">Symbol.</param>
        /// <returns>Menu item.</returns>
        private NativeMenuItem CreateCallPluginMenuItem(string title, string panelName, Symbol symbol)
        {
            return new NativeMenuItem()
            {
                Text = title.Localize($"{panelName}"),
                Action = x =>
                {
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                    {
                        Name = panelName,
                        CommandCallback = plugin =>
                        {
                            if (plugin is ICurrentSymbol currentPlugin)
                            {
                                // The symbol is captured when the menu is built, so the panel
                                // opens with the cell hovered at that time even if the hover
                                // changes later.
                                currentPlugin.CurrentSymbol = symbol;
                            }
                        },
                    });
                },
            };
        }

        /// <summary>
        /// Select action control state update.
        /// </summary>
        /// <param name="clientRectangle">Cell client rectangle.</param>
        /// <returns><see langword="true"/> cell was selected; otherwise <see langword="false"/>.</returns>
        protected bool IsCellSelected(Rectangle clientRectangle)
        {
            // An empty selection rectangle selects nothing by intersection, so a plain click
            // selects only the cell under the press point, through the Contains check in
            // UpdateItemsSelection.
            return (this.selectedArea.Size != default(Size)) && this.selectedArea.IntersectsWith(clientRectangle);
        }
        #endregion

        #region input activity

        /// <summary>
        /// Process the mouse move event.
        /// </summary>
        /// <param name="e">The native mouse event args.</param>
        protected override void ProcessMouseMove(NativeMouseEventArgs e)
        {
            base.ProcessMouseMove(e);
            if (this.isSelectModeActive)
            {
                // The mouse is captured while dragging so the rectangle keeps updating when the
                // cursor leaves the control, until mouse up releases it.
                this.NativeControl.CaptureMouse();
                var p1 = this.fixSelectAreaPosition;
                var p2 = e.Location;

                // The two corners are swapped as needed so the rectangle always has non-negative
                // width and height, whichever direction the drag goes.
                if (p1.X > e.X)
                {
                    p1.X = e.X;
                    p2.X = this.fixSelectAreaPosition.X;
                }

                if (p1.Y > e.Y)
                {
                    p1.Y = e.Y;
                    p2.Y = this.fixSelectAreaPosition.Y;
                }

                this.selectedArea.Location = p1;
                this.selectedArea.Height = Math.Abs(p2.Y - p1.Y);
                this.selectedArea.Width = Math.Abs(p2.X - p1.X);

                this.UpdateItemsSelection();

                this.BGisDirty();
            }
        }

        /// <summary>
        /// Process mouse down action.
        /// </summary>
        /// <param name="e">Native mouse event.</param>
        protected override void ProcessMouseDown(NativeMouseEventArgs e)
        {
            if (e.Button == NativeMouseButtons.Left)
            {
                // Ctrl+click toggles one cell and keeps the rest of the selection, without
                // starting a drag.
                if (this.NativeControl.ModifierKeys.HasFlag(NativeModifierKeys.Control) && (this.HoverItem is BaseHeatMapViewItem item))
                {
                    item.IsSelected = !item.IsSelected;
                }
                else
                {
                    this.ClearItemsSelection();
                    this.isSelectModeActive = true;
                    this.fixSelectAreaPosition = new Point(e.X, e.Y);
                    this.UpdateItemsSelection();
                }

                base.ProcessMouseDown(e);
                return;
            }

            if (e.Button == NativeMouseButtons.Right)
            {
                if (this.HoverItem is BaseHeatMapViewItem cellItem)
                {
                    // Right-click on a cell that is already part of a multi-cell selection keeps
                    // that selection, so the menu applies to it; otherwise the selection is reset
                    // to the clicked cell.
                    if (!cellItem.IsSelected || (this.SelectedItems.Count <= 1))
                    {
                        this.ClearItemsSelection();
                        this.HoverItem.ProcessMouseDown(e);

                        this.fixSelectAreaPosition = new Point(e.X, e.Y);
                        this.UpdateItemsSelection();
                    }
                }
                else
                {
                    this.ClearItemsSelection();
                }

                // The menu is built for the hovered cell; with no cell, the Create panel entries
                // are disabled.
                this.CallContextMenuReady(this.CallElementContextMenuReady(this.HoverItem as BaseHeatMapViewItem));
                this.Redraw();
            }
        }

        /// <summary>
        /// Update cells selection.
        /// </summary>
        protected virtual void UpdateItemsSelection()
        {
            foreach (BaseHeatMapViewItem item in this.cells.Values)
            {
                if (item.IsUserVisible)
                {
                    // Only cells marked user-visible are updated; hidden cells keep their previous
                    // selection state.
                    item.IsSelected = this.IsCellSelected(item.ClientRectangle) || item.ClientRectangle.Contains(this.fixSelectAreaPosition);
                }
            }
        }

        /// <summary>
        /// Remove cell selection.
        /// </summary>
        protected virtual void ClearItemsSelection()
        {
            // SelectedItems returns a new list, so clearing flags while iterating does not change
            // the collection being enumerated.
            foreach (BaseHeatMapViewItem item in this.SelectedItems.Cast<BaseHeatMapViewItem>())
            {
                item.IsSelected = false;
            }
        }

        /// <summary>
        /// Process mouse up action.
        /// </summary>
        /// <param name="e">Native mouse event.</param>
        protected override void ProcessMouseUp(NativeMouseEventArgs e)
        {
            base.ProcessMouseUp(e);
            this.NativeControl.ReleaseMouseCapture();
            this.isSelectModeActive = false;
            this.fixSelectAreaPosition = Point.Empty;
            // The rectangle is emptied so IsCellSelected matches nothing until the next drag.
            this.selectedArea = Rectangle.Empty;
        }

        /// <summary>
        /// Redraw the window.
        /// </summary>
        public virtual void Redraw()
        {
            this.AllowRedraw = true;
            this.BGisDirty();
        }
        #endregion
    }
}
