/*
 * Builds the vertical toolbar beside a chart and turns its button clicks into chart commands,
 * plugin windows and context menus. Initialize creates the ToolBarRenderer and fills it with fixed
 * buttons and separators, then inserts one button per favorite drawing tool. It stays in sync with
 * FavoriteDrawingsManager events to add or remove those buttons at run time. The host is expected
 * to call Initialize first, then Localize, OnLayoutUpdated and UpdateButtonsEnability as the chart
 * changes, and Dispose at the end. Menus and plugin windows are opened through window.InvokeAsync
 * and Application.Instance.SendCommand.
 */
using ChartPanel.AdditionalScreens.FavoriteDrawingsScreen;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;

using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace ChartPanel
{
    /// <summary>
    /// Owns one ToolBarRenderer per chart and the button fields that point into it; the Allow*
    /// flags decide which menu entries and favorite buttons are offered.
    /// </summary>
    public class SidebarManager
    {
        private const string INDICATOR_GLYPH = "\uE900";
        private const string OVERLAY_GLYPH = "\uE914";
        private const string FAVORITE_DRAWINGS_GLYPH = "\uE907";
        private const string OBJECT_MANAGER = "\uE904";
        private const string ALERT_GLYPH = "\uE94A";
        private const int BUTTONS_SIZE = 20;
        private const int BUTTONS_PADDING = 5;
        private const int FAVORITE_DRAWINGS_SCREEN_WIDTH = 215;
        /// <summary>
        /// Insert position for favorite drawing buttons: Initialize adds a separator (0), indicator
        /// (1), overlay (2), alert (3), drawings library (4) and a separator (5), so index 6 puts
        /// each new favorite right after that separator, ahead of any favorites inserted before it.
        /// </summary>
        private const int FavoriteButtonsIndex = 6;
        /// <summary>
        /// Used both as the separator size and as the toolbar's layout width when the sidebar is
        /// visible.
        /// </summary>
        public const int WIDTH = 30;
        public bool IsVisible { get; set; } = true;
        public bool AllowIndicators { get; set; } = true;
        /// <summary>
        /// Backing field so the setter can also show or hide the drawing buttons.
        /// </summary>
        private bool allowDrawings = true;
        public bool AllowOverlays { get; set; } = true;
        public SidebarManager(INativeWindow window, Chart chart, string ID, Plugin owner)
        {
            this.window = window;
            this.chart = chart;
            this.ID = ID;
            this.owner = owner;
        }
        /// <summary>
        /// Reads the renderer's layout, so it can only be used after Initialize has created
        /// toolBarRenderer.
        /// </summary>
        public Size Size => new((int)toolBarRenderer.Layout.Width, (int)toolBarRenderer.Layout.Height);

        /// <summary>
        /// Hides or shows every favorite drawing button together with the drawings library button;
        /// both are created in Initialize, so this setter must only run after Initialize.
        /// </summary>
        public bool AllowDrawings
        {
            get => allowDrawings; set
            {
                allowDrawings = value;
                foreach (var button in favoriteDrawingsButtons)
                    button.Value.Visible = allowDrawings;
                favoriteDrawingsManagerButton.Visible = allowDrawings;
            }
        }

        public void Initialize()
        {
            // The chart can ask for the indicator screen or object manager on its own; the
            // handlers get null in place of a toolbar item, which they do not read.
            chart.IndicatorLookupRequested += delegate { OnIndicatorManager_Click(null); };
            chart.ObjectManagerRequested += delegate { ShowObjectManager(null); };

            // The renderer must exist before any AddItem call and before AddNewDrawingButton,
            // which inserts into it.
            toolBarRenderer = new ToolBarRenderer(window);
            toolBarRenderer.AllowScrolling = true;
            toolBarRenderer.Initialize();
            toolBarRenderer.PlacingType = ToolBarRendererPlacingType.Right;
            toolBarRenderer.Padding = new NativeThickness(BUTTONS_PADDING, 0, BUTTONS_PADDING, 0);

            toolBarRenderer.AddItem(new ToolBarRendererSeparatorItem { Size = WIDTH, Padding = BUTTONS_PADDING });

            toolBarRenderer.AddItem(addIndicatorButton = InitalizeButton(INDICATOR_GLYPH, OnIndicatorManager_Click));
            toolBarRenderer.AddItem(addOverlayButton = InitalizeButton(OVERLAY_GLYPH, OnAddOverlayButton_Click));
            toolBarRenderer.AddItem(addAlertButton = InitalizeButton(ALERT_GLYPH, OnAddAlertButton_Click));
            toolBarRenderer.AddItem(favoriteDrawingsManagerButton = InitalizeButton(FAVORITE_DRAWINGS_GLYPH, OnFavoriteDrawingsClick));

            toolBarRenderer.AddItem(new ToolBarRendererSeparatorItem { Size = WIDTH, Padding = BUTTONS_PADDING });
            // The items from this separator onward are aligned right, forming a second group apart
            // from the left-aligned add buttons.
            toolBarRenderer.AddItem(new ToolBarRendererSeparatorItem { HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right, Size = WIDTH });

            toolBarRenderer.AddItem(undoButton = InitalizeButton("\uE988", OnUndoClick));
            // Undo and redo start disabled; UpdateButtonsEnability turns them on once the command
            // processor reports something to undo or redo.
            undoButton.Enabled = false;
            undoButton.GlyphFont = Resources.Fonts.IconsFont10;
            undoButton.HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right;

            toolBarRenderer.AddItem(redoButton = InitalizeButton("\uE989", OnRedoClick));
            redoButton.Enabled = false;
            redoButton.GlyphFont = Resources.Fonts.IconsFont10;
            redoButton.HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right;

            toolBarRenderer.AddItem(new ToolBarRendererSeparatorItem { HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right, Size = WIDTH, Padding = BUTTONS_PADDING });

            toolBarRenderer.AddItem(changeVisibilityObjectsButton = InitalizeButton("\uE964", OnChangeVisibilityObjectsButton_Click));
            changeVisibilityObjectsButton.Enabled = true;
            changeVisibilityObjectsButton.GlyphFont = Resources.Fonts.IconsFont10;
            changeVisibilityObjectsButton.HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right;

            toolBarRenderer.AddItem(new ToolBarRendererSeparatorItem { HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right, Size = WIDTH, Padding = BUTTONS_PADDING });

            // Reuses the drawings library glyph; the tooltip set in Localize tells the two buttons
            // apart.
            toolBarRenderer.AddItem(removeObjectsButton = InitalizeButton(FAVORITE_DRAWINGS_GLYPH, OnRemoveObjectsButton_Click));
            removeObjectsButton.Enabled = false;
            removeObjectsButton.GlyphFont = Resources.Fonts.IconsFont10;
            removeObjectsButton.HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right;

            toolBarRenderer.AddItem(new ToolBarRendererSeparatorItem { HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right, Size = WIDTH, Padding = BUTTONS_PADDING });

            toolBarRenderer.AddItem(objectManagerButton = InitalizeButton(OBJECT_MANAGER, ShowObjectManager));
            objectManagerButton.HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right;

            // Starts hidden; OnLayoutUpdated shows it when the host asks for a bottom separator.
            toolBarRenderer.AddItem(bottomSeparator = new ToolBarRendererSeparatorItem { Padding = BUTTONS_PADDING, Size = WIDTH, HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right, Visible = false });

            // The dictionary must be created before the loop because AddNewDrawingButton adds to
            // it; favorites are inserted only after all fixed items exist so FavoriteButtonsIndex
            // counts the right positions.
            favoriteDrawingsButtons = new Dictionary<DrawingType, ToolBarRendererBaseItem>();
            foreach (var tool in FavoriteDrawingsManager.FavoriteTools)
                AddNewDrawingButton(tool);
            // FavoriteDrawingsManager is used through its type name, so these handlers stay
            // attached until Dispose removes them.
            FavoriteDrawingsManager.OnFavoriteAdded += FavoriteDrawingsManager_OnFavoriteAdded;
            FavoriteDrawingsManager.OnFavoriteRemoved += FavoriteDrawingsManager_OnFavoriteRemoved;
            // When the chart cancels a tool, the checked favorite button is cleared.
            chart.NewToolStrategy.OnCancelToolCreation += OnFinishCreationTool;
        }

        /// <summary>
        /// Sets every tooltip through loc._; favorite buttons get the localized description of
        /// their DrawingType, the same text AddNewDrawingButton uses.
        /// </summary>
        public void Localize()
        {
            favoriteDrawingsManagerButton.Tooltip = loc._("Drawings library");
            objectManagerButton.Tooltip = loc._("Object manager");
            addIndicatorButton.Tooltip = loc._("Add indicator");
            addAlertButton.Tooltip = loc._("Add alert");
            addOverlayButton.Tooltip = loc._("Add overlay");
            removeObjectsButton.Tooltip = loc._("Remove all chart objects");
            changeVisibilityObjectsButton.Tooltip = loc._("Change visibility of all chart objects");
            undoButton.Tooltip = loc._("Undo");
            redoButton.Tooltip = loc._("Redo");
            foreach (var button in favoriteDrawingsButtons)
            {
                button.Value.Tooltip = GetLocalizedToolName(button.Key);
            }
        }

        /// <summary>
        /// Detaches the handlers on FavoriteDrawingsManager so favorites added or removed later are
        /// not applied to this sidebar, then disposes the renderer if Initialize created it.
        /// </summary>
        public void Dispose()
        {
            FavoriteDrawingsManager.OnFavoriteAdded -= FavoriteDrawingsManager_OnFavoriteAdded;
            FavoriteDrawingsManager.OnFavoriteRemoved -= FavoriteDrawingsManager_OnFavoriteRemoved;
            toolBarRenderer?.Dispose();
        }
        /// <summary>
        /// Applies the host's margin and pins the toolbar to the left; a hidden sidebar keeps a
        /// width of 1 instead of WIDTH, and the bottom padding is dropped when the bottom separator
        /// supplies the gap.
        /// </summary>
        public void OnLayoutUpdated(NativeThickness NonClientMargin, bool showBottomSeparator)
        {
            if (toolBarRenderer != null)
            {
                toolBarRenderer.Layout.Margin = NonClientMargin;
                toolBarRenderer.Layout.HorizontalAlignment = NativeHorizontalAlignment.Left;
                toolBarRenderer.Layout.Width = IsVisible ? WIDTH : 1;
                toolBarRenderer.Padding.Bottom = showBottomSeparator ? 0 : BUTTONS_PADDING;
            }

            if (bottomSeparator != null)
            {
                bottomSeparator.Visible = showBottomSeparator;
            }
        }
        /// <summary>
        /// Undo and redo are null-safe, so a click with no chart or command processor does nothing.
        /// </summary>
        private void OnUndoClick(ToolBarRendererBaseItem item)
        {
            chart?.CommandProcessor?.Undo();
        }

        private void OnRedoClick(ToolBarRendererBaseItem item)
        {
            chart?.CommandProcessor?.Redo();
        }

        /// <summary>
        /// Opens the object manager plugin for this chart, marked with this sidebar's ID and
        /// centered near the window through CalculateCenterPoint.
        /// </summary>
        private void ShowObjectManager(ToolBarRendererBaseItem item)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ObjectManagerPlugin",
                Marker = ID,
                Owner = owner,
                Parameters = new PluginParameters("PARAMETER", chart).Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.CenterWindow).Add("POSITION", CalculateCenterPoint())
            });
        }
        /// <summary>
        /// Builds the visibility context menu from chart commands turned into menu items, so each
        /// item's text, state and action come from its command and run through the chart's
        /// CommandProcessor.
        /// </summary>
        private void OnChangeVisibilityObjectsButton_Click(ToolBarRendererBaseItem obj)
        {
            var indicatorsVisibilityMenu =
                new AllIndicatorsVisibilityChartCommand(chart).ToNativeMenuItem(chart.CommandProcessor);
            var drawingsVisibilityMenu =
                new AllDrawingsVisibilityChartCommand(chart).ToNativeMenuItem(chart.CommandProcessor);
            var overlaysVisibilityMenu =
                new AllOverlaysVisibilityChartCommand(chart).ToNativeMenuItem(chart.CommandProcessor);
            var pricelevelsMenu =
                new AllPriceLevelsVisibilityChartCommand(chart).ToNativeMenuItem(chart.CommandProcessor);
            var tradesVisibilityMenu =
                new AllTradesVisibilityChartCommand(chart).ToNativeMenuItem(chart.CommandProcessor);
            var positionOrdersVisibilityMenu =
                new AllPositionsOrdersVisibilityChartCommand(chart).ToNativeMenuItem(chart.CommandProcessor);
            var collapseAllMenu =
                new CollapseAllPositionsOrdersChartCommand(chart).ToNativeMenuItem(chart.CommandProcessor);

            // The master "all objects" item is enabled when any single group can be toggled; the
            // collapse item does not count toward this.
            var isEnabled = drawingsVisibilityMenu.Enabled || indicatorsVisibilityMenu.Enabled || overlaysVisibilityMenu.Enabled || tradesVisibilityMenu.Enabled || positionOrdersVisibilityMenu.Enabled || pricelevelsMenu.Enabled;
            var allVisibilityMenuItem =
                new AllObjectsVisibilityChartCommand(chart, isEnabled).ToNativeMenuItem(chart.CommandProcessor);

            List<NativeMenuItem> menuItems = new();

            // Indicators, overlays and drawings are listed only when allowed, while price levels
            // are always listed.
            if (AllowIndicators)
                menuItems.Add(indicatorsVisibilityMenu);

            menuItems.Add(new NativeMenuSeparator());
            menuItems.Add(pricelevelsMenu);

            if (AllowOverlays)
            {
                menuItems.Add(new NativeMenuSeparator());
                menuItems.Add(overlaysVisibilityMenu);
            }

            if (AllowDrawings)
            {
                menuItems.Add(new NativeMenuSeparator());
                menuItems.Add(drawingsVisibilityMenu);
            }

            // By here the list always holds at least a separator and the price-level item, so the
            // master item and a separator after it are put at the top every time.
            if (menuItems.Count > 0)
            {
                menuItems.Insert(0, allVisibilityMenuItem);
                menuItems.Insert(1, new NativeMenuSeparator());
            }


            // Trades, positions and orders, and the collapse item form a closing group that is
            // added whatever the Allow flags are.
            menuItems.Add(new NativeMenuSeparator());
            menuItems.Add(tradesVisibilityMenu);
            menuItems.Add(positionOrdersVisibilityMenu);
            menuItems.Add(collapseAllMenu);

            // The menu is opened on the window's dispatcher at the mouse position read when the
            // callback runs; the captured list is passed as the menu items.
            window.InvokeAsync(() =>
            {
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "ContextMenuPlugin",
                    Parameters = new PluginParameters("PARAMETER", new NativeContextMenu(Array.Empty<NativeMenuItem>())
                    {
                        Position = window.Mouse.Position,
                        Items = menuItems
                    })
                });
                return true;
            });
        }

        /// <summary>
        /// Builds the remove menu; each group item starts disabled and is enabled, with its count
        /// in the text, only when the chart holds objects of that kind.
        /// </summary>
        private void OnRemoveObjectsButton_Click(ToolBarRendererBaseItem obj)
        {
            var removeIndicators = new NativeMenuItem
            {
                Text = loc._("Remove indicators"),
                Action = OnRemoveIndicators_Click,
                Enabled = false
            };

            var removeOverlays = new NativeMenuItem
            {
                Text = loc._("Remove overlays"),
                Action = OnRemoveOverlays_Click,
                Enabled = false
            };

            var removeDrawings = new NativeMenuItem
            {
                Text = loc._("Remove drawings"),
                Action = OnRemoveDrawings_Click,
                Enabled = false
            };

            var removeAll = new NativeMenuItem
            {
                Text = loc._("Remove all"),
                Action = OnRemoveAllObjects
            };

            if (chart.IndicatorRenderers.Any())
            {
                removeIndicators.Enabled = true;
                // For example, three indicator renderers give the text "Remove indicators (3)" and
                // an enabled item.
                removeIndicators.Text += $" ({chart.IndicatorRenderers.Count})";
            }
            if (chart.Overlays.Any())
            {
                removeOverlays.Enabled = true;
                removeOverlays.Text += $" ({chart.Overlays.Count})";
            }

            // Drawings are counted only for the chart's current instrument, the same filter
            // UpdateButtonsEnability uses.
            var drawingsCount = chart.Drawings.GetAll(chart.Instrument).Count();
            if (drawingsCount > 0)
            {
                removeDrawings.Enabled = true;
                removeDrawings.Text += $" ({drawingsCount})";
            }

            List<NativeMenuItem> menuItems = new();
            if (AllowIndicators)
                menuItems.Add(removeIndicators);
            if (AllowOverlays)
                menuItems.Add(removeOverlays);
            if (AllowDrawings)
                menuItems.Add(removeDrawings);
            menuItems.Add(new NativeMenuSeparator());
            // "Remove all" is always enabled and is added even when some groups are hidden by the
            // Allow flags.
            menuItems.Add(removeAll);
            window.InvokeAsync(() =>
            {
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "ContextMenuPlugin",
                    Parameters = new PluginParameters("PARAMETER", new NativeContextMenu(Array.Empty<NativeMenuItem>())
                    {
                        Position = window.Mouse.Position,
                        Items = menuItems
                    })
                });
                return true;
            });
        }

        /// <summary>
        /// Runs all three removals regardless of the Allow flags; the handlers ignore their menu
        /// item argument, so null is passed.
        /// </summary>
        private void OnRemoveAllObjects(NativeMenuItem item)
        {
            OnRemoveIndicators_Click(null);
            OnRemoveOverlays_Click(null);
            OnRemoveDrawings_Click(null);
        }

        private void OnRemoveIndicators_Click(NativeMenuItem item)
        {
            // Indicators and overlays are removed by direct chart calls, while drawings go through
            // the CommandProcessor as a command.
            chart.RemoveAllIndicators(true);
        }
        private void OnRemoveOverlays_Click(NativeMenuItem item)
        {
            chart.RemoveAllOverlays();
        }
        private void OnRemoveDrawings_Click(NativeMenuItem item)
        {
            chart.CommandProcessor.ExecuteCommand(new RemoveAllDrawingsChartCommand(chart));
        }

        private void FavoriteDrawingsManager_OnFavoriteAdded(DrawingType obj)
        {
            AddNewDrawingButton(obj);
        }

        /// <summary>
        /// Expects the type to have a button: the dictionary indexer throws KeyNotFoundException
        /// for a type that was never added. The button is taken out of the renderer and the
        /// dictionary, then the background is marked for redraw.
        /// </summary>
        private void FavoriteDrawingsManager_OnFavoriteRemoved(DrawingType obj)
        {
            var button = favoriteDrawingsButtons[obj];
            toolBarRenderer.RemoveItem(button);
            favoriteDrawingsButtons.Remove(obj);
            toolBarRenderer.BGisDirty();
        }

        /// <summary>
        /// Opens the favorite drawings screen next to the window's top-left corner, 215 wide and as
        /// tall as the chart layout.
        /// </summary>
        private void OnFavoriteDrawingsClick(ToolBarRendererBaseItem item)
        {
            window.InvokeAsync(() =>
            {
                var boundCenter = window.Bounds;
                var info = new CreatePluginInitialInfo();
                // For example, window bounds starting at (100, 200) and a chart 600 high give a
                // rectangle at (133, 253) sized 215 by 600.
                info.Bounds = new Rectangle(boundCenter.Left + 33, boundCenter.Top + 53, FAVORITE_DRAWINGS_SCREEN_WIDTH, (int)chart.Layout.Height);
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "FavoriteDrawingsScreen",
                    CreatePluginInitialInfo = info,
                    Owner = owner,
                    Parameters = new PluginParameters().Add("PARAMETER", new FavoriteDrawingsScreenParams() { Chart = chart })
                });
                return true;
            });
        }

        /// <summary>
        /// The indicator screen gets a callback; whatever indicator the user picks is added to this
        /// chart through AddIndicator.
        /// </summary>
        private void OnIndicatorManager_Click(ToolBarRendererBaseItem item)
        {
            window.InvokeAsync(() =>
            {
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "IndicatorScreenPlugin",
                    Owner = owner,
                    Parameters = new PluginParameters("CALLBACK", (Action<IndicatorInfo>)(_ => chart.AddIndicator(_, true, null, null, true)))
                        .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.CenterScreen)
                });
                return true;
            });
        }

        private void OnAddOverlayButton_Click(ToolBarRendererBaseItem item)
        {
            chart.CommandProcessor.ExecuteCommand(new OpenOverlayScreenChartCommand(chart));
        }

        /// <summary>
        /// Handles every favorite drawing button. It flips the clicked button's check state,
        /// unchecks the previous one if another button was active, and starts creating the drawing
        /// type stored in Tag. The command is run on each click, even when the click just unchecked
        /// the button.
        /// </summary>
        private void OnTool_Click(ToolBarRendererBaseItem item)
        {
            var button = (ToolBarRendererButtonItem)item;
            button.Checked = !button.Checked;
            if (lastActiveDrawingButton != item)
            {
                DeactivateLastActiveDrawingButton();
            }
            // Tag holds a DrawingType, so ToString gives its enum name and Enum.Parse turns it
            // back into the same value.
            chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chart, (DrawingType)Enum.Parse(typeof(DrawingType), item.Tag.ToString())));
            lastActiveDrawingButton = button;
        }

        /// <summary>
        /// Offers the trade arrow and sound drawings as one-shot menu items; with drawings
        /// disallowed the menu is still sent, but with no items.
        /// </summary>
        private void OnAddAlertButton_Click(ToolBarRendererBaseItem item)
        {
            var tradeArrow = new CreationDrawingChartCommand(chart, DrawingType.TradeArrow).ToNativeMenuItem(chart.CommandProcessor);
            var sound = new CreationDrawingChartCommand(chart, DrawingType.Sound).ToNativeMenuItem(chart.CommandProcessor);
            tradeArrow.IsCheckable = false;
            sound.IsCheckable = false;
            List<NativeMenuItem> menuItems = new();
            if (AllowDrawings)
            {
                menuItems.Add(tradeArrow);
                menuItems.Add(sound);
            }
            window.InvokeAsync(() =>
            {
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "ContextMenuPlugin",
                    Parameters = new PluginParameters("PARAMETER", new NativeContextMenu(Array.Empty<NativeMenuItem>())
                    {
                        Position = window.Mouse.Position,
                        Items = menuItems
                    })
                });
                return true;
            });
        }

        /// <summary>
        /// Creates a favorite button hidden or shown per AllowDrawings and inserts it at
        /// FavoriteButtonsIndex. Dictionary.Add throws if the same DrawingType is added twice, so
        /// each favorite type can have only one button.
        /// </summary>
        private void AddNewDrawingButton(DrawingType type)
        {
            var newButton = InitalizeButton(FavoriteDrawingsManager.GetGlyph(type), OnTool_Click);
            newButton.Tag = type;
            newButton.Tooltip = GetLocalizedToolName(type);
            newButton.Visible = AllowDrawings;
            favoriteDrawingsButtons.Add(type, newButton);
            toolBarRenderer.InsertItem(newButton, FavoriteButtonsIndex);
            toolBarRenderer.BGisDirty();
        }

        /// <summary>
        /// Every sidebar button is made the same way: 20 by 20 with padding 5, in check-button
        /// mode, with the given glyph and click handler.
        /// </summary>
        private ToolBarRendererButtonItem InitalizeButton(string Glyph, Action<ToolBarRendererBaseItem> onClickHandler)
        {
            var button = new ToolBarRendererButtonItem
            {
                GlyphFont = Resources.Fonts.ChartIconsFont12,
                Glyph = Glyph,
                Mode = ToolBarRendererImageButtonItemMode.CheckButton,
                Width = BUTTONS_SIZE,
                Height = BUTTONS_SIZE,
                Padding = BUTTONS_PADDING
            };
            button.OnMouseClick += onClickHandler;
            return button;
        }

        /// <summary>
        /// Takes the window's center and moves it 150 up; for example, bounds (100, 50, 800, 600)
        /// give (500, 350), returned as (500, 200).
        /// </summary>
        private Point CalculateCenterPoint()
        {
            var boundCenter = window.Bounds;
            var point = new Point(boundCenter.Left + boundCenter.Width / 2, boundCenter.Top + boundCenter.Height / 2);
            point.Y -= 150;
            return point;
        }

        /// <summary>
        /// Does nothing until a drawing button has been clicked; otherwise it unchecks that button
        /// and marks the toolbar for redraw. The field keeps the button after this.
        /// </summary>
        private void DeactivateLastActiveDrawingButton()
        {
            if (lastActiveDrawingButton != null)
            {
                lastActiveDrawingButton.Checked = false;
                toolBarRenderer.BGisDirty();
            }
        }

        private void OnFinishCreationTool()
        {
            DeactivateLastActiveDrawingButton();
        }

        /// <summary>
        /// Uses the enum value's description as the key for localization.
        /// </summary>
        private string GetLocalizedToolName(DrawingType type)
        {
            return loc._(type.GetDescription());
        }

        /// <summary>
        /// The remove button is enabled when the chart has any drawings for its instrument,
        /// overlays or indicator renderers; undo and redo follow the command processor and stay
        /// disabled if it is missing.
        /// </summary>
        internal void UpdateButtonsEnability()
        {
            if (chart == null)
                return;
            removeObjectsButton.Enabled = chart.Drawings.GetAll(chart.Instrument).Count() > 0 || chart.Overlays.Count > 0 || chart.IndicatorRenderers.Count > 0;
            undoButton.Enabled = chart?.CommandProcessor?.CanUndo() ?? false;
            redoButton.Enabled = chart?.CommandProcessor?.CanRedo() ?? false;
        }

        private INativeWindow window;
        private Chart chart;
        private string ID;
        /// <summary>
        /// Typed as IPlugin although the constructor takes a Plugin; it is passed as Owner to the
        /// plugins this sidebar opens.
        /// </summary>
        private IPlugin owner;
        private ToolBarRenderer toolBarRenderer;
        public ToolBarRendererButtonItem addIndicatorButton;
        public ToolBarRendererButtonItem addOverlayButton;
        public ToolBarRendererButtonItem addAlertButton;
        private ToolBarRendererButtonItem favoriteDrawingsManagerButton;
        private ToolBarRendererButtonItem objectManagerButton;
        private ToolBarRendererButtonItem removeObjectsButton;
        private ToolBarRendererButtonItem changeVisibilityObjectsButton;
        private ToolBarRendererButtonItem undoButton;
        private ToolBarRendererButtonItem redoButton;
        /// <summary>
        /// The favorite drawing button clicked most recently, so the next click or a cancelled tool
        /// can uncheck it.
        /// </summary>
        private ToolBarRendererButtonItem lastActiveDrawingButton;
        private ToolBarRendererSeparatorItem bottomSeparator;
        /// <summary>
        /// Maps each favorite DrawingType to its button so the removal event and Localize can find
        /// it.
        /// </summary>
        private Dictionary<DrawingType, ToolBarRendererBaseItem> favoriteDrawingsButtons;
    }
}
