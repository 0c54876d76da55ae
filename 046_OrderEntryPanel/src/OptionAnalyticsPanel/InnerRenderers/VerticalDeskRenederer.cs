/*
 * Hosts a vertical option desk: a table of strike rows, each pairing the call and put of one
 * strike, with a toolbar above it that holds CALL and PUT labels around a series-selector button.
 * Initialize must run before most other members, because it creates the table and toolbar that
 * they dereference. The owner feeds rows through AddStrikesForSeries and
 * DeleteStrikesForSeriesByPrice, then calls ColorATM, ColorMaxVolumeOI and UpdateRealPositionsInfo
 * to restyle or refill cells; each of these ends by marking the table dirty for repaint. Table
 * events are re-raised outward, and an edited position cell becomes a paper order request handed
 * to the processor. Settings save and restore colors, highlight flags, table settings, the strike
 * count and the selected series by their string names.
 */
using OptionAnalyticsPanel.InnerRenderers.OptionDesks;
using OptionAnalyticsPanel.Business;
using OptionAnalyticsPanel.Renderers;
using OptionAnalyticsPanel.Renderers.Controls.Input;
using OptionAnalyticsPanel.Renderers.Table;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using OptionAnalyticsPanel.Renderers.OptionDesks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using TradingPlatform.PresentationLayer.Views;
using TradingPlatform.PresentationLayer.Exporting;

namespace OptionAnalyticsPanel.InnerRenderers
{
    internal class VerticalDeskRenederer : GroupRenderer, IOptionAnalyticsData, IOptionAnalyticsDesk
    {
        /// <summary>
        /// Back color for the expiry-date cell of the strike rows that ColorATM finds bracketing
        /// the ATM price. OnThemeChanged replaces this default with the theme's accent hover color.
        /// </summary>
        public Color closeToATMStrikesColor = Color.FromArgb(7, 130, 160); // Default colors for highlight at the money strikes

        /// <summary>
        /// Height reserved for the toolbar strip. OnLayoutUpdated gives it to the toolbar layout,
        /// and the Size getter adds it to the table's height.
        /// </summary>
        public const int VERTICAL_DESK_TOOLBAR_HEIGHT_PX = 27;

        private OptionDeskVerticalTable verticalDesk;
        private ToolBarRenderer verticalDeskToolBar;
        private ToolBarRendererLabelItem putLabelRenderer;
        private ToolBarRendererLabelItem callLabelRenderer;
        private ToolBarSerieSelectorButtonItem seriesSelectButtonRenderer;
        /// <summary>
        /// Serie names, as OptionSerie.ToString values, restored from settings. The list is kept
        /// after restoring, so while it is non-empty each later Series assignment reselects by name
        /// instead of falling back to the first serie.
        /// </summary>
        private List<string> restoredSelectedSeries;

        public IList<OptionSerie> series = new List<OptionSerie>();
        /// <summary>
        /// Stays Int32.MaxValue until settings restore a value. ValidateStrikesCount can only lower
        /// it.
        /// </summary>
        private int strikesCount = Int32.MaxValue;
        private List<OptionSerie> _selectedSeries = new List<OptionSerie>();
        /// <summary>
        /// Gates OnStrikesCountChanged and OnSelectedSeriesChanged. While it is false, the setters
        /// still store values and refresh the selector text.
        /// </summary>
        private bool callEvents = true;

        private readonly OptionAnalyticsProcessor processor;

        private OptionDeskState state = OptionDeskState.NoData;

        /// <summary>
        /// Highlight flags as they were at the end of the previous ColorMaxVolumeOI pass. They let
        /// that method clear the old colors once after a highlight is switched off.
        /// </summary>
        private bool prevHighlightMaxVolumeState;
        private bool prevHighlightMaxOI;

        public PriceModel PricingModel
        {
            get => this.verticalDesk.PricingModel;
            set => this.verticalDesk.PricingModel = value;
        }

        public OptionPriceType IVCalculationPrice
        {
            get => this.verticalDesk.IVCalculationPrice;
            set => this.verticalDesk.IVCalculationPrice = value;
        }

        public double InterestRatePercent
        {
            get => this.verticalDesk.InterestRatePercent;
            set => this.verticalDesk.InterestRatePercent = value;
        }

        public event Action<NativeContextMenu> OnShowContextMenu;
        public event Action OnShowSettingsMenu;   

        public override bool Visible
        {
            get
            {
                return base.Visible; 
            }
            // Pushes visibility into both child layouts, so the setter requires Initialize to have
            // run.
            set
            {              
                base.Visible = value;

                this.verticalDesk.Layout.Visible = value;
                this.verticalDeskToolBar.Layout.Visible = value;
            }
        }

        public IList<OptionSerie> Series
        {
            get { return series; }

            set
            {
                // An exception from any step below is swallowed, so the new series reference stays
                // stored even if selection or toolbar refresh fails.
                try
                {
                    series = value;

                    // Without restored names, the first serie becomes the only selection, or the
                    // selection is empty for a null or empty list. With restored names, the
                    // selection is rebuilt by matching names.
                    if (restoredSelectedSeries == null || restoredSelectedSeries.Count == 0)
                    {
                        if (value != null && value.Any())
                            SelectedSeries = new List<OptionSerie> { value.First() };
                        else
                            SelectedSeries = new List<OptionSerie>();
                    }
                    else
                    {
                        TrySynchronizeSelectedSeries();
                    }

                    seriesSelectButtonRenderer?.UpdateTextButton(); // Update Serise Selector text on the toolbar
                    
                    // Repaints the toolbar so the updated selector text shows.
                    verticalDeskToolBar.BGisDirty();
                }
                catch
                {

                }
            }
        }

        public int StrikesCount
        {
            get { return strikesCount; }

            set
            {
                // Assigning through this setter refreshes the selector text and raises the change
                // event. ValidateStrikesCount writes the field directly and does neither.
                strikesCount = value;
                seriesSelectButtonRenderer?.UpdateTextButton(); // Update Serise Selector text on the toolbar
                if (callEvents)
                    OnStrikesCountChanged?.Invoke();
            }
        }

        public List<OptionSerie> SelectedSeries
        {
            get { return _selectedSeries; }

            set
            {
                // The list reference is stored as given. TrySynchronizeSelectedSeries later clears
                // and refills this same instance in place.
                _selectedSeries = value;
                seriesSelectButtonRenderer?.UpdateTextButton(); // Update Serise Selector text on the toolbar
                // Group expand state is saved on every assignment, before listeners are notified.
                verticalDesk.SaveGroupsState();

                if (callEvents)
                    OnSelectedSeriesChanged?.Invoke();
            }
        }

        public override Size Size
        {
            // Reports the table bounds plus the fixed toolbar strip: a 400×300 table gives
            // 400×327.
            get => new Size(verticalDesk.Bounds.Width,
                            verticalDesk.Bounds.Height + VERTICAL_DESK_TOOLBAR_HEIGHT_PX);
        }

        public event Action OnSelectedSeriesChanged;
        public event Action OnStrikesCountChanged;
        public event TradingPlatform.PresentationLayer.Renderers.Table.Table.EditItemHandler OnAfterEditItem;
        public event Action<Object[]> OnDoDragDrop;
        public event Action<Symbol> OnSelectedStrikeChanged;
        public event Action<NativeContextMenu> HeaderContextMenuReady;

        public OptionDeskState State
        {
            get
            {
                return state;
            }

            set
            {
                state = value;

                // Each state shows the selector button and sets the table's empty-view message and
                // comment, and Normal blanks both strings. These cases dereference the selector
                // button without a null check, so Initialize must have run first.
                switch (state)
                {
                    case OptionDeskState.Normal:

                        seriesSelectButtonRenderer.Visible = true;

                        verticalDesk.NoDataMessage = string.Empty;
                        verticalDesk.NoDataComment = string.Empty;
                        break;
                    
                    case OptionDeskState.Loading:

                        seriesSelectButtonRenderer.Visible = true;

                        verticalDesk.NoDataMessage = "Data is loading";
                        verticalDesk.NoDataComment = "Please wait while loading options data";

                        break;
                    
                    case OptionDeskState.NoData:

                        seriesSelectButtonRenderer.Visible = true;

                        verticalDesk.NoDataMessage = "No data to show";
                        verticalDesk.NoDataComment = "Please select another symbol";
                        break;

                    case OptionDeskState.NoSelectedData:

                        seriesSelectButtonRenderer.Visible = true;

                        verticalDesk.NoDataMessage = "No data to show";
                        verticalDesk.NoDataComment = "Please select options serie";
                        break;
                }

                seriesSelectButtonRenderer?.UpdateTextButton(); // Update Serise Selector text on the toolbar
                // Marks the table dirty so the new message text is redrawn.
                verticalDesk.BGIsDirty();
            }
        }

        public VerticalDeskRenederer(INativeWindow window, OptionAnalyticsProcessor processor)
            : base(window)
        {
            // Only stores the processor, and the child controls are built later in Initialize. The
            // processor may be null, since VerticalDesk_AfterEditItem uses it through ?. .
            this.processor = processor;
        }

        /// <summary>
        /// Builds the table and toolbar and subscribes the table events that Dispose later
        /// unsubscribes one for one. Toolbar items are added in the order call label, series
        /// selector, put label, and Resize later splits the spare width between the two labels.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            verticalDesk = new OptionDeskVerticalTable(Window);
            verticalDesk.Initialize();
            verticalDesk.OnDoDragDrop += VerticalDesk_OnDoDragDrop;
            verticalDesk.ContextMenuReady += VerticalDesk_OnShowContextMenu;
            verticalDesk.HeaderContextMenuReady += VerticalDesk_HeaderContextMenuReady;
            verticalDesk.OnSettingsContextMenuClick += VerticalDesk_OnSettingsContextMenuClick;
            verticalDesk.AfterEditItem += VerticalDesk_AfterEditItem;
            verticalDesk.FormatGroup += VerticalDesk_FormatGroup;
            verticalDesk.GroupIndex = 63;

            verticalDesk.SelectionChanged += VerticalDesk_SelectionChanged;
            verticalDesk.RTDFormulaCreated += VerticalDesk_RTDFormulaCreated;

            this.verticalDeskToolBar = new ToolBarRenderer(Window);
            this.verticalDeskToolBar.Initialize();
            this.verticalDeskToolBar.Padding = new NativeThickness(5, 3, 0, 0);
            this.verticalDeskToolBar.AddItem
            (
                this.callLabelRenderer = new ToolBarRendererLabelItem
                {
                    UseFixedWidth = true,
                    Height = 18,
                    ForeColor = Color.FromArgb(133, 150, 167),
                    Text = loc._("Call").ToUpper()
                }
            );

            this.verticalDeskToolBar.AddItem(
                this.seriesSelectButtonRenderer = new ToolBarSerieSelectorButtonItem
                (this)
                {
                    Width = 195,
                    Height = 20,
                    TextCorrectionY = -2,
                    FontBrush = new SolidBrush(Color.FromArgb(186, 199, 215)),
                    FontBrushDisabled = new SolidBrush(Color.FromArgb(83, 92, 101)),
                    ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                    Text = loc._("None"),
                    Padding = 5
                });

            verticalDesk.NoDataGlyph = ApplicationTypefaces.SuperGlyphs.GlyphSelect;
            verticalDesk.AllowSorting = true;
            // Sorting is switched on for the table but limited to the single column at index 31.
            // UseSorting is cleared on every other column.
            for (int i = 0; i < verticalDesk.columns.Count; i++)
                verticalDesk.columns[i].UseSorting = i == 31 ? true : false;

            this.verticalDeskToolBar.AddItem
            (
                this.putLabelRenderer = new ToolBarRendererLabelItem
                {
                    UseFixedWidth = true,
                    Height = 18,
                    ForeColor = Color.FromArgb(133, 150, 167),
                    Text = loc._("Put").ToUpper()
                }
            );
        }

        /// <summary>
        /// Copies the formula text produced by the table to the clipboard.
        /// </summary>
        private void VerticalDesk_RTDFormulaCreated(string obj)
        {
            this.Window.ClipboardManager.SetTextToClipboard(obj);
        }

        /// <summary>
        /// Raises OnSelectedStrikeChanged only when the last mouse-down hit a call-side or put-side
        /// cell of a strike row. Group rows, non-row zones and the expiry-date column resolve to
        /// null and raise nothing.
        /// </summary>
        private void VerticalDesk_SelectionChanged(object sender, EventArgs e)
        {
            Symbol s = this.GetSelectedSymbolByMouse();
            if (s != null)
                this.OnSelectedStrikeChanged?.Invoke(s);
        }

        /// <summary>
        /// Puts the toolbar and the table in the same grid row and column. The toolbar is pinned to
        /// the top at its fixed height with its own margin, and only the table takes the row span.
        /// Either part is skipped if Initialize has not created it yet.
        /// </summary>
        public void OnLayoutUpdated(OptionAnalyticsRendererPosition optionsDeskPosition)
        {
            if (this.verticalDeskToolBar != null)
            {
                this.verticalDeskToolBar.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.verticalDeskToolBar.Layout.Height = VERTICAL_DESK_TOOLBAR_HEIGHT_PX;
                this.verticalDeskToolBar.Layout.Row = optionsDeskPosition.Row;
                this.verticalDeskToolBar.Layout.Column = optionsDeskPosition.Column;
                this.verticalDeskToolBar.Layout.ColumnSpan = optionsDeskPosition.ColumnSpan;
                this.verticalDeskToolBar.Layout.Margin = optionsDeskPosition.ToolbarMargin;
            }

            if (this.verticalDesk != null)
            {
                this.verticalDesk.Layout.Column = optionsDeskPosition.Column;
                this.verticalDesk.Layout.ColumnSpan = optionsDeskPosition.ColumnSpan;
                this.verticalDesk.Layout.Row = optionsDeskPosition.Row;
                this.verticalDesk.Layout.RowSpan = optionsDeskPosition.RowSpan;
                this.verticalDesk.Layout.Margin = optionsDeskPosition.Margin;
            }
        }

        public override void Localize()
        {
            base.Localize();

            this.verticalDesk?.Localize();

            if (this.seriesSelectButtonRenderer != null)
            {
                this.seriesSelectButtonRenderer.Tooltip = loc._("Select visible series and strikes");
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // Extends the base settings with four items shown to the user (two colors and two
                // highlight color pairs with checkboxes) and three items marked HideVisualizing:
                // the table's own settings, the strike count and the selected series.
                IList<SettingItem> settings = base.Settings;
                IList<SettingItem> deskSettings = this.verticalDesk.Settings;
                settings.Add(new SettingItemColor("InTheMoney", this.verticalDesk.InTheMoneyColor, 0)
                {
                    Text = loc._("In-the-money")
                });
                settings.Add(new SettingItemColor("OutOfMoney", this.verticalDesk.OutOfMoneyColor, 0)
                {
                    Text = loc._("Out-of-money")
                });
                // The pair is built text color first and background second, and the setter reads
                // Color1 and Color2 back in that same order.
                settings.Add(new SettingItemPairColor("HighlightMaxVolume", new PairColor(this.MaxVolumeForeground, this.MaxVolumeBackground, loc._("Text"), loc._("Back")), 0)
                {
                    Text = loc._("Highlight max volume"),
                    WithCheckBox = true,
                    Checked = this.HighlightMaxVolume
                });
                settings.Add(new SettingItemPairColor("HighlightMaxOI", new PairColor(this.MaxOIForeground, this.MaxOIBackground, loc._("Text"), loc._("Back")), 0)
                {
                    Text = loc._("Highlight max open interest"),
                    WithCheckBox = true,
                    Checked = this.HighlightMaxOI
                });

                settings.Add(new SettingItemGroup("VerticalTable", deskSettings, 0)
                {
                    VisibilityMode = VisibilityMode.HideVisualizing
                });

                settings.Add(new SettingItemInteger("StrikesCount", this.StrikesCount, 0)
                {
                    VisibilityMode = VisibilityMode.HideVisualizing
                });

                SettingItemGroup selectedSeriesSettings = new SettingItemGroup("SelectedSeries", new List<SettingItem>(), 0)
                {
                    VisibilityMode = VisibilityMode.HideVisualizing
                };

                foreach (OptionSerie serie in this.SelectedSeries)
                {
                    // Each selected serie is stored by its ToString text as both name and value.
                    // The setter reads only the names back and compares them with
                    // OptionSerie.ToString, so that text must stay stable between saving and
                    // restoring.
                    string name = serie.ToString();
                    selectedSeriesSettings.AddItem(new SettingItemString(name, name, 0)
                    {
                        VisibilityMode = VisibilityMode.HideVisualizing
                    });
                }

                settings.Add(selectedSeriesSettings);

                return settings;
            }

            set
            {
                // Each item below is looked up by name and applied only if it is present with the
                // expected type, so a list lacking an item leaves that value unchanged.
                base.Settings = value;

                SettingItemGroup verticalTableSettingsGroup = value.GetItemByName("VerticalTable") as SettingItemGroup;
                if (verticalTableSettingsGroup != null)
                {
                    // Passes the group's inner list to the table only when the group value really
                    // is a List<SettingItem>.
                    if ((verticalTableSettingsGroup.Value as List<SettingItem>) is List<SettingItem> deskSettings)
                        this.verticalDesk.Settings = deskSettings;
                }

                SettingItemColor itmColor1 = value.GetItemByName("InTheMoney") as SettingItemColor;
                if (itmColor1 != null)
                    verticalDesk.InTheMoneyColor = (Color)itmColor1.Value;

                if (value.GetItemByName("HighlightMaxVolume") is SettingItemPairColor itmColorMV)
                {
                    PairColor c = (PairColor)itmColorMV.Value;
                    this.MaxVolumeForeground = c.Color1;
                    this.MaxVolumeBackground = c.Color2;
                    this.HighlightMaxVolume = itmColorMV.Checked;
                }

                if (value.GetItemByName("HighlightMaxOI") is SettingItemPairColor itmColorMOI)
                {
                    PairColor c = (PairColor)itmColorMOI.Value;
                    this.MaxOIForeground = c.Color1;
                    this.MaxOIBackground = c.Color2;
                    this.HighlightMaxOI = itmColorMOI.Checked;
                }

                SettingItemColor itmColor2 = value.GetItemByName("OutOfMoney") as SettingItemColor;
                if (itmColor2 != null)
                    verticalDesk.OutOfMoneyColor = (Color)itmColor2.Value;

                SettingItemInteger strikesCountSetting = value.GetItemByName("StrikesCount") as SettingItemInteger;
                // Goes through the StrikesCount setter, so restoring also raises
                // OnStrikesCountChanged and refreshes the selector text.
                if(strikesCountSetting != null)
                    this.StrikesCount = (int)strikesCountSetting.Value;

                verticalDesk.Settings = value;

                SettingItemGroup selectedSeriesSettings = value.GetItemByName("SelectedSeries") as SettingItemGroup;
                if (selectedSeriesSettings != null)
                {
                    // A present SelectedSeries group replaces the restored names even when it is
                    // empty. An empty group makes later Series assignments fall back to the first
                    // serie.
                    restoredSelectedSeries = new List<string>();
                    foreach (SettingItem item in (IList<SettingItem>)selectedSeriesSettings.Value)
                    {
                        restoredSelectedSeries.Add(item.Name);
                    }

                    // Reselects now against whatever series are already held. When series arrive
                    // later, the Series setter repeats the matching.
                    TrySynchronizeSelectedSeries();
                }
            }
        }

        public override void Dispose()
        {
            // Unsubscribes the same eight table handlers that Initialize attached and disposes the
            // table, then disposes the toolbar.
            base.Dispose();

            if (this.verticalDesk != null)
            {
                this.verticalDesk.OnDoDragDrop -= VerticalDesk_OnDoDragDrop;
                this.verticalDesk.AfterEditItem -= VerticalDesk_AfterEditItem;
                this.verticalDesk.FormatGroup -= VerticalDesk_FormatGroup;
                this.verticalDesk.SelectionChanged -= VerticalDesk_SelectionChanged;
                this.verticalDesk.ContextMenuReady -= VerticalDesk_OnShowContextMenu;
                this.verticalDesk.HeaderContextMenuReady -= VerticalDesk_HeaderContextMenuReady;
                this.verticalDesk.OnSettingsContextMenuClick -= VerticalDesk_OnSettingsContextMenuClick;
                this.verticalDesk.RTDFormulaCreated -= VerticalDesk_RTDFormulaCreated;

                this.verticalDesk.Dispose();
            }

            this.verticalDeskToolBar?.Dispose();
        }

        private void VerticalDesk_HeaderContextMenuReady(NativeContextMenu contextMenu)
        {
            this.HeaderContextMenuReady?.Invoke(contextMenu);
        }

        private void VerticalDesk_OnShowContextMenu(NativeContextMenu contextMenu)
        {
            // When the last mouse-down resolved to an option symbol, six panel-opening items and a
            // separator go to the top of the table's menu before it is forwarded. Otherwise the
            // menu is forwarded unchanged.
            Symbol symbol = this.GetSelectedSymbolByMouse();
            if (symbol != null)
            {
                contextMenu.Items.InsertRange(0, new List<NativeMenuItem>()
                {
                    this.CreateMenuItem("ChartPanel", loc._("Chart"), symbol),
                    this.CreateMenuItem("SingleOrderEntryPanel", loc._("Order entry"), symbol),
                    this.CreateMenuItem("LadderViewPanel", loc._("DOM Trader"), symbol),
                    this.CreateMenuItem("MarketDepthPanel", loc._("Market Depth"), symbol),
                    this.CreateMenuItem("TimeAndSalesPanel", loc._("Time & Sales"), symbol),
                    this.CreateMenuItem("SymbolDetailsPanel", loc._("Symbol info"), symbol),
                    new NativeMenuSeparator()
                });
            }

            this.OnShowContextMenu?.Invoke(contextMenu);
        }

        private void VerticalDesk_OnSettingsContextMenuClick()
        {
            // Raises OnShowSettingsMenu, then asks the application to open the settings screen
            // plugin with the table itself passed as the ICUSTOMIZABLE parameter.
            OnShowSettingsMenu?.InvokeSafely();

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "SettingsScreenPlugin",
                Marker = "Vertical desk table settings",
                Parameters = new PluginParameters().Add("TITLE", "Vertical desk table settings")
                                                   .Add("ICUSTOMIZABLE", this.verticalDesk)
            });
        }

        private Symbol GetSelectedSymbolByMouse()
        {
            TableHitTestInfo info = verticalDesk.LastMouseDownInfo;

            // Every check must pass: a non-group row in the row zone, outside the expiry-date
            // column, with an index inside RowsArray whose item is a strike row. The mouse-down
            // column then picks the call or the put.
            if (info != null
                && !info.GroupedRow
                && info.Zone == TableZone.Row
                && info.ColumnIndex != (int)OptionDeskColumns.OPT_EXPIRY_DATE
                && info.RowIndex != -1
                && verticalDesk.RowsArray.Count > info.RowIndex
                && verticalDesk.RowsArray[info.RowIndex].item is OptionDeskVerticalTableItem)
            {
                return GetSymbolByCellIndexes(verticalDesk.LastMouseDownInfo.ColumnIndex, verticalDesk.LastMouseDownInfo.RowIndex);

            }

            return null;
        }

        private void VerticalDesk_AfterEditItem(object sender, TableItem item, int index, object value, int comboIndex)
        {
            // The paper request is built inside a task started with Task.Factory.StartNew, so
            // OnAfterEditItem below is raised right away without waiting for that task.
            Task.Factory.StartNew(() =>
            {
                OptionDeskVerticalTableItem verticalItem = item as OptionDeskVerticalTableItem;

                if (verticalItem != null)
                {
                    PaperModifyRequest paperRequest = new PaperModifyRequest();
                    
                    // The edited cell value is the quantity to add. A value of 0 ends the task
                    // without sending a request.
                    paperRequest.Quantity = Convert.ToDouble(value);
                    if (paperRequest.Quantity == 0)
                        return;

                    Symbol symbol = null;
                    
                    if (index == (int)OptionDeskColumns.CALL_POSITION)
                        symbol = verticalItem.CallSymbol;
                    else if (index == (int)OptionDeskColumns.PUT_POSITION)
                        symbol = verticalItem.PutSymbol;

                    // Resolves the platform's Symbol instance from the info of the edited side's
                    // symbol.
                    paperRequest.Symbol = Core.Instance.GetSymbol(symbol.CreateInfo());
                    paperRequest.Side = OptionAnalyticsUtils.GetSideByQuantity(paperRequest.Quantity);
                    // The order type is the first allowed order type with market behavior, or null
                    // when the symbol offers none.
                    paperRequest.OrderTypeId = paperRequest.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).FirstOrDefault(x => x.Behavior == OrderTypeBehavior.Market)?.Id;
                    // A buy is priced at the ask and a sell at the bid of the edited side's
                    // symbol.
                    if (index == (int)OptionDeskColumns.CALL_POSITION)
                        paperRequest.Price = paperRequest.Side == Side.Buy ? verticalItem.CallSymbol.Ask : verticalItem.CallSymbol.Bid;
                    else if (index == (int)OptionDeskColumns.PUT_POSITION)
                        paperRequest.Price = paperRequest.Side == Side.Buy ? verticalItem.PutSymbol.Ask : verticalItem.PutSymbol.Bid;

                    // Sends the request with the Increment action, so the quantity is passed as an
                    // increment. Nothing is sent when processor is null.
                    processor?.ProcessPaper(paperRequest, ProcessPaperAction.Increment);
                }
            });

            OnAfterEditItem?.Invoke(sender, item, index, value, comboIndex);
        }

        private void VerticalDesk_OnDoDragDrop(object[] obj)
        {
            // Before forwarding, each dragged strike row gets CurrentSymbol set to its call or its
            // put, chosen by the last mouse-down column. Other dragged objects pass through
            // unchanged.
            for (int i = 0; i < obj.Length; i++)
            {
                OptionDeskVerticalTableItem myItem = obj[i] as OptionDeskVerticalTableItem;
                if (myItem != null)                
                    myItem.CurrentSymbol = GetSymbolByCellIndexes(verticalDesk.LastMouseDownInfo.ColumnIndex, verticalDesk.LastMouseDownInfo.RowIndex);
            }

            this.OnDoDragDrop?.Invoke(obj);
        }

        private string VerticalDesk_FormatGroup(string groupValue)
        {
            return OptionAnalyticsUtils.SerieGroupNameFormat(groupValue);
        }

        #region Method implementing

        public void ClearAll()
        {
            this.ClearDesk();
        }

        public void ClearDesk()
        {
            this.verticalDesk.ClearAll();
        }

        public void Resize()
        {
            // Returns early until Initialize has built the toolbar.
            if (this.verticalDeskToolBar == null)
                return;

            double width = this.verticalDeskToolBar.Layout.Width;
            // Both labels get half of the width the selector leaves, measured with the selector's
            // current width. A 600 px toolbar and a 195 px selector leave 600 - 200 = 400, so each
            // label is 200 wide.
            int labelsWidth = this.seriesSelectButtonRenderer.Width + 5;

            this.putLabelRenderer.FixedWidth = this.callLabelRenderer.FixedWidth = (int)(width - labelsWidth) / 2;

            // Above 300 px the labels show and the selector returns to 195 px. At 300 or less the
            // labels hide and the selector takes the width minus 10 (250 gives 240), but only if
            // that is not below its MinCorrectWidth; otherwise it keeps its current width.
            if (width > 300)
            {
                this.putLabelRenderer.Visible = this.callLabelRenderer.Visible = true;
                this.seriesSelectButtonRenderer.Width = 195;
            }
            else
            {
                this.putLabelRenderer.Visible = this.callLabelRenderer.Visible = false;

                var optimalWidthNeeded = ((int)width) - 10;
                if (seriesSelectButtonRenderer.MinCorrectWidth <= optimalWidthNeeded) this.seriesSelectButtonRenderer.Width = optimalWidthNeeded;
            }

            verticalDeskToolBar.BGisDirty();
        }

        public IList<double> GetStrikesForSeriesByPrice(OptionSerie serie, Symbol underlier)
        {
            // Collects the strike prices of rows matching one serie id and underlier, in current
            // row order. Group rows and other item types are skipped.
            return this.verticalDesk.RowsArray
                .Where(i => (i.item is OptionDeskVerticalTableItem) && (i.item as OptionDeskVerticalTableItem).SerieId == serie.Id && (i.item as OptionDeskVerticalTableItem).Underlier == underlier)
                .Select(i => (i.item as OptionDeskVerticalTableItem).StrikePrice)
                .ToList();
        }

        public void AddStrikesForSeries(IList<Symbol> strikes, OptionSerie serie, Symbol underlier)
        {
            // Builds one row per distinct strike price. Within a price group, the last put and the
            // last call seen fill the row, and a missing side stays null. For example, a call and
            // a put at 100 plus a call at 105 give two rows: 100 with both sides, and 105 with
            // only a call.
            var strikesGroupedByPrice = strikes.GroupBy(a => a.StrikePrice);

            foreach (var strikeGroup in strikesGroupedByPrice)
            {
                Symbol putSymbol = null;
                Symbol callSymbol = null;

                foreach (var strike in strikeGroup)
                {
                    if (strike.OptionType == TradingPlatform.BusinessLayer.OptionType.Put)
                        putSymbol = strike;
                    else if (strike.OptionType == TradingPlatform.BusinessLayer.OptionType.Call)
                        callSymbol = strike;
                }

                OptionDeskVerticalTableItem item = new OptionDeskVerticalTableItem()
                {
                    StrikePrice = strikeGroup.Key,
                    ExpirationDate = serie.ExpirationDate,
                    Underlier = underlier,
                    SerieId = serie.Id,
                    SerieName = serie.Name,
                    PutSymbol = putSymbol,
                    CallSymbol = callSymbol
                };

                var tr = verticalDesk.AddItem(item);

                // Both position cells become editable even when that side's symbol is null. Only a
                // present symbol gets a numeric editor that steps by its MinLot, with decimal
                // places taken from MinLot's precision.
                tr.cells[(int)OptionDeskColumns.CALL_POSITION].ReadOnly = false;
                if (callSymbol != null)
                {
                    tr.cells[(int)OptionDeskColumns.CALL_POSITION].QuickTableEditingInfo = new TableEditingInfo { ControlType = ControlType.NumericTextBox, Settings = new SettingItemDouble("", 0d) { Increment = callSymbol.MinLot, DecimalPlaces = CoreMath.GetValuePrecision((decimal)callSymbol.MinLot), UseTradingNumeric = true } };
                }
                tr.cells[(int)OptionDeskColumns.PUT_POSITION].ReadOnly = false;
                if (putSymbol != null)
                {
                    tr.cells[(int)OptionDeskColumns.PUT_POSITION].QuickTableEditingInfo = new TableEditingInfo { ControlType = ControlType.NumericTextBox, Settings = new SettingItemDouble("", 0d) { Increment = putSymbol.MinLot, DecimalPlaces = CoreMath.GetValuePrecision((decimal)putSymbol.MinLot), UseTradingNumeric = true } };
                }
                // Subscribe is called on each new row, and the row is flagged so its greeks are
                // recalculated.
                item.Subscribe();
                item.NeedRecalculateGreeks = true;
            }

            // Resorting and expanding run once, after all rows are added, not once per row.
            this.verticalDesk.Resort();
            this.verticalDesk.ExpandAll();
        }

        public void DeleteStrikesForSeriesByPrice(IList<double> strikesPrices)
        {
            // Matches by strike price alone, across all series and underliers, and removes the
            // first remaining matching row for each listed price. A price listed twice removes two
            // rows with that price, and an absent price is ignored.
            foreach(var price in strikesPrices)
            {
                var row = verticalDesk.RowsArray.FirstOrDefault(i => (i.item is OptionDeskVerticalTableItem) && (i.item as OptionDeskVerticalTableItem).StrikePrice == price);
                if (row != null)
                    verticalDesk.RemoveItem(row.item.ItemId);
            }
        }

        public void UpdateStrikeHistoryValues(Symbol strike, double openInterestPrevDay)
        {
            var item = GetTableItemByStrike(strike);
            if (item != null)
            {
                // A put symbol updates the row's previous-day put open interest. Any other option
                // type updates the call's value. A symbol not found in the table is ignored.
                switch (strike.OptionType)
                {
                    case TradingPlatform.BusinessLayer.OptionType.Put:
                        item.PutOIPrev = openInterestPrevDay;
                        break;
                    
                    default:
                        item.CallOIPrev = openInterestPrevDay;
                        break;
                }
            }
        }

        public void RestoreGroupsState()
        {
            this.verticalDesk.RestoreGroupsState();
        }

        #endregion

        #region Helpers

        /// <summary>
        /// Linear scan that returns the first strike row whose call or put equals the given symbol.
        /// Any exception is logged and yields null.
        /// </summary>
        private OptionDeskVerticalTableItem GetTableItemByStrike(Symbol strike)
        {
            try
            {
                for (int i = 0; i < this.verticalDesk.RowsArray.Count; i++)
                {
                    if (this.verticalDesk.RowsArray[i].item is OptionDeskVerticalTableItem item)
                    {
                        if (item.CallSymbol == strike)
                        {
                            return item;
                        }
                        if (item.PutSymbol == strike)
                        {
                            return item;
                        }                        
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            return null;
        }

        /// <summary>
        /// Does nothing while series or the restored names are null. Otherwise it rebuilds the
        /// selection in series order from the restored names, clearing and refilling the current
        /// list in place. That path skips the SelectedSeries setter, so it raises no event and
        /// saves no group state. The setter is used only when no name matches, and it then selects
        /// the first serie or an empty list.
        /// </summary>
        private void TrySynchronizeSelectedSeries()
        {
            if (series == null)
                return;

            if (restoredSelectedSeries == null)
                return;
            
            this.SelectedSeries.Clear();
            foreach (OptionSerie item in series)
            {
                if (restoredSelectedSeries.Contains(item.ToString()))                
                    SelectedSeries.Add(item);
            }

            if (SelectedSeries.Count == 0)
                SelectedSeries = (series == null || !series.Any()) ? new List<OptionSerie>() : new List<OptionSerie> { series.First() };
        }
        #endregion

        public void OnAsyncTimer()
        {
            // Forwards the periodic async tick to the table once it exists.
            if (verticalDesk != null)
                verticalDesk.OnTickAsync();
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // Highlight colors are reset from the selected theme. This replaces any colors
            // restored from settings until settings are applied again.
            this.MaxVolumeBackground = Application.Instance.Themes.SelectedTheme.BuyColor;
            this.MaxVolumeForeground = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            this.MaxOIBackground= Application.Instance.Themes.SelectedTheme.BuyColor;
            this.MaxOIForeground = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            this.closeToATMStrikesColor = Application.Instance.Themes.SelectedTheme.AccentHoverColor;
        }

        public void ColorATM(double ATMPrice)
        {
            // Walking rows in table order, this colors the last row whose call strike is at or
            // below ATMPrice and the first following row whose put strike is above it. With
            // strikes 90, 95, 100 and 105 and an ATMPrice of 98, rows 95 and 100 get
            // closeToATMStrikesColor on their expiry-date cell. Rows 90 and 95 are typed
            // CallStrikeLessATM, and rows 100 and 105 are typed PutStrikeMoreATM.
            try
            {
                if (verticalDesk == null)
                    return;

                int prevStrikeIndex = -1;
                int closestPutIndex = -1;

                List<int> closestCallIndexes = new List<int>(this.verticalDesk.GroupRowsCount);
                List<int> closestPutIndexes = new List<int>(this.verticalDesk.GroupRowsCount);

                for (int i = 0; i < verticalDesk.RowsArray.Count; i++)
                {
                    OptionDeskVerticalTableItem item = verticalDesk.RowsArray[i].item as OptionDeskVerticalTableItem;

                    if (item != null)
                    {
                        OptionDeskVerticalItemType type = OptionDeskVerticalItemType.None;

                        if (item.CallSymbol != null && item.CallSymbol.StrikePrice <= ATMPrice)
                        {
                            type = OptionDeskVerticalItemType.CallStrikeLessATM;
                            prevStrikeIndex = i;
                        }
                        // When a row passes both tests, the put test runs second, so the row ends
                        // up typed PutStrikeMoreATM.
                        if (item.PutSymbol != null && item.PutSymbol.StrikePrice > ATMPrice)
                        {
                            type = OptionDeskVerticalItemType.PutStrikeMoreATM;

                            // The first above-ATM row after a below-ATM row closes the bracket.
                            // The stored call row is recorded and both markers reset, so this row
                            // is then recorded as the closest put.
                            if (prevStrikeIndex != -1)
                            {
                                closestCallIndexes.Add(prevStrikeIndex);
                                closestPutIndex = -1;
                                prevStrikeIndex = -1;
                            }

                            // Later above-ATM rows in the same run find closestPutIndex already
                            // set and are not added.
                            if (closestPutIndex == -1)
                            {
                                closestPutIndexes.Add(i);
                                closestPutIndex = i;
                            }
                        }              
                       
                        // Each strike row's expiry cell is cleared during the walk, so after the
                        // loops only the collected indexes stay colored.
                        verticalDesk.RowsArray[i].cells[(int)OptionDeskColumns.OPT_EXPIRY_DATE].BackColor = Color.Empty;
                        item.ItemType = type;
                    }
                }

                foreach (var i in closestCallIndexes)
                {
                    verticalDesk.RowsArray[i].cells[(int)OptionDeskColumns.OPT_EXPIRY_DATE].BackColor = closeToATMStrikesColor;
                }

                foreach (var i in closestPutIndexes)
                {
                    verticalDesk.RowsArray[i].cells[(int)OptionDeskColumns.OPT_EXPIRY_DATE].BackColor = closeToATMStrikesColor;
                }

            }
            catch { }

            // Runs even after an exception was swallowed above. The early return for a null table
            // skips it.
            verticalDesk.BGIsDirty();
        }

        public void UpdateRealPositionsInfo(Symbol underlier)
        { 
            try
            {
                // Sums position quantities per symbol for positions on the underlier's connection,
                // then writes each row's call and put totals. Two positions of 2 and -1 on one
                // call give 1. A side with no position gets NaN, and so does every side when the
                // underlier is null.
                Dictionary<Symbol, double> symbolsQnt = new Dictionary<Symbol, double>();

                if (underlier != null)
                {
                    // ToList takes a list of the matching positions before the loop iterates them.
                    foreach (Position pos in Core.Instance.Positions.Where(pos => pos.ConnectionId == underlier.ConnectionId).ToList())
                    {
                        if (symbolsQnt.ContainsKey(pos.Symbol))
                            symbolsQnt[pos.Symbol] += pos.Quantity;
                        else
                            symbolsQnt[pos.Symbol] = pos.Quantity;
                    }
                }

                for (int i = 0; i < verticalDesk.RowsArray.Count; i++)
                {
                    var item = verticalDesk.RowsArray[i].item as OptionDeskVerticalTableItem;

                    if (item != null)
                    {
                        if (item.CallSymbol != null && symbolsQnt.TryGetValue(item.CallSymbol, out var callSymbolPosition))
                            item.CallRealPosQnt = callSymbolPosition;
                        else
                            item.CallRealPosQnt = double.NaN;

                        if (item.PutSymbol != null && symbolsQnt.TryGetValue(item.PutSymbol, out var putSymbolPosition))
                            item.PutRealPosQnt = putSymbolPosition;
                        else
                            item.PutRealPosQnt = double.NaN;
                    }
                }

                verticalDesk.BGIsDirty();
            }
            catch(Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        public void ColorMaxVolumeOI()
        {
            try
            {
                // Returns at once only when neither highlight is on now and neither was on at the
                // last pass, so switching a highlight off still gets one clearing pass.
                if (!this.HighlightMaxVolume && !this.HighlightMaxOI && !prevHighlightMaxOI && !prevHighlightMaxVolumeState)
                    return;

                // Maxima are kept per expiration date and each starts at 0. Both the volume and
                // the open interest maxima are gathered whenever either highlight is on.
                Dictionary<DateTime, double> maxCallVolumePerSerie = new Dictionary<DateTime, double>();
                Dictionary<DateTime, double> maxPutVolumePerSerie = new Dictionary<DateTime, double>();
                Dictionary<DateTime, double> maxCallOIPerSerie = new Dictionary<DateTime, double>();
                Dictionary<DateTime, double> maxPutOIPerSerie = new Dictionary<DateTime, double>();

                for (int i = 0; i < verticalDesk.RowsArray.Count; i++)
                {
                    OptionDeskVerticalTableItem item = verticalDesk.RowsArray[i].item as OptionDeskVerticalTableItem;

                    if (item != null)
                    {
                        if (this.HighlightMaxVolume || this.HighlightMaxOI)
                        {
                            if (item.CallSymbol != null)
                            {
                                if (!maxCallVolumePerSerie.TryGetValue(item.ExpirationDate, out var volumeValue))
                                    maxCallVolumePerSerie[item.ExpirationDate] = volumeValue = 0;
                                maxCallVolumePerSerie[item.ExpirationDate] = Math.Max(volumeValue, item.CallSymbol.Volume);
                                
                                if (!maxCallOIPerSerie.TryGetValue(item.ExpirationDate, out var oiValue))
                                    maxCallOIPerSerie[item.ExpirationDate] = oiValue = 0;
                                maxCallOIPerSerie[item.ExpirationDate] = Math.Max(oiValue, item.CallSymbol.OpenInterest);
                            }

                            if (item.PutSymbol != null)
                            {
                                if (!maxPutVolumePerSerie.TryGetValue(item.ExpirationDate, out var volumeValue))
                                    maxPutVolumePerSerie[item.ExpirationDate] = volumeValue = 0;
                                maxPutVolumePerSerie[item.ExpirationDate] = Math.Max(volumeValue, item.PutSymbol.Volume);

                                if (!maxPutOIPerSerie.TryGetValue(item.ExpirationDate, out var oiValue))
                                    maxPutOIPerSerie[item.ExpirationDate] = oiValue = 0;
                                maxPutOIPerSerie[item.ExpirationDate] = Math.Max(oiValue, item.PutSymbol.OpenInterest);
                            }
                        }
                    }
                }

                for (int i = 0; i < verticalDesk.RowsArray.Count; i++)
                {
                    OptionDeskVerticalTableItem item = verticalDesk.RowsArray[i].item as OptionDeskVerticalTableItem;

                    if (item != null)
                    {
                        //VOLUME
                        if (this.HighlightMaxVolume)
                        {
                            // A cell is colored when its value equals its series maximum, so tied
                            // rows are all colored; with volumes 10, 40 and 40, both 40 rows are
                            // colored. The dictionary lookup runs only for a non-null side, whose
                            // expiration key the first pass has added.
                            ColorMaxVolumeOIRow(item.QuickTableRow, item.CallSymbol != null && item.CallSymbol.Volume == maxCallVolumePerSerie[item.ExpirationDate], (int)OptionDeskColumns.CALL_VOLUME, this.MaxVolumeBackground, this.MaxVolumeForeground);
                            ColorMaxVolumeOIRow(item.QuickTableRow, item.PutSymbol != null && item.PutSymbol.Volume == maxPutVolumePerSerie[item.ExpirationDate], (int)OptionDeskColumns.PUT_VOLUME, this.MaxVolumeBackground, this.MaxVolumeForeground);
                        }
                        else if (prevHighlightMaxVolumeState)
                        {
                            // The highlight was on at the last pass and is off now, so these cells
                            // are cleared once. The prev flags updated at the end stop any further
                            // clearing.
                            ColorMaxVolumeOIRow(item.QuickTableRow, false, (int)OptionDeskColumns.CALL_VOLUME, Color.Empty, Color.Empty);
                            ColorMaxVolumeOIRow(item.QuickTableRow, false, (int)OptionDeskColumns.PUT_VOLUME, Color.Empty, Color.Empty);
                        }

                        //OPEN INTEREST
                        if (this.HighlightMaxOI)
                        {
                            ColorMaxVolumeOIRow(item.QuickTableRow, item.CallSymbol != null && item.CallSymbol.OpenInterest == maxCallOIPerSerie[item.ExpirationDate], (int)OptionDeskColumns.CALL_OPEN_INTEREST, this.MaxOIBackground, this.MaxOIForeground);
                            ColorMaxVolumeOIRow(item.QuickTableRow, item.PutSymbol != null && item.PutSymbol.OpenInterest == maxPutOIPerSerie[item.ExpirationDate], (int)OptionDeskColumns.PUT_OPEN_INTEREST, this.MaxOIBackground, this.MaxOIForeground);
                        }
                        else if (prevHighlightMaxOI)
                        {
                            ColorMaxVolumeOIRow(item.QuickTableRow, false, (int)OptionDeskColumns.CALL_OPEN_INTEREST, Color.Empty, Color.Empty);
                            ColorMaxVolumeOIRow(item.QuickTableRow, false, (int)OptionDeskColumns.PUT_OPEN_INTEREST, Color.Empty, Color.Empty);
                        }
                    }
                }

                prevHighlightMaxVolumeState = this.HighlightMaxVolume;
                prevHighlightMaxOI = this.HighlightMaxOI;

                verticalDesk.BGIsDirty();

            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }            
        }

        private void ColorMaxVolumeOIRow(TableRow row, bool color, int columnIndex, Color back, Color fore)
        {
            // Writes a cell color only when it differs from the target. With color false, both
            // colors go to Color.Empty and back and fore are ignored.
            if(color)
            {
                if (row.cells[columnIndex].BackColor != back)
                    row.cells[columnIndex].BackColor = back;
                if (row.cells[columnIndex].ForeColor != fore)
                    row.cells[columnIndex].ForeColor = fore;
            }
            else
            {
                if (row.cells[columnIndex].BackColor != Color.Empty)
                    row.cells[columnIndex].BackColor = Color.Empty;
                if (row.cells[columnIndex].ForeColor != Color.Empty)
                    row.cells[columnIndex].ForeColor = Color.Empty;
            }
        }

        public bool HighlightMaxVolume { get; set; }

        public Color MaxVolumeBackground { get; set; }

        public Color MaxVolumeForeground { get; set; }

        public bool HighlightMaxOI { get; set; }

        public Color MaxOIBackground { get; set; }

        public Color MaxOIForeground { get; set; }

        public IList<NativeMenuItem> ContextMenuItems
        {
            get
            {
                return this.verticalDesk.ContextMenuItems;
            }
        }

        public Font DefaultFont
        {
            get
            {
                return this.verticalDesk.Font;
            }
        }

        /// <summary>
        /// Writes the field directly, so no change event fires and the selector text is not
        /// refreshed.
        /// </summary>
        public void ValidateStrikesCount(int defaultStrikesCount)
        {
            // if strike count is -1 then all strikes by default
            if (defaultStrikesCount < 0)
                return;

            // else it can be so, that currnet strike count is greater than defaults so we should descrease it by as since we can't definthely say
            // how many strikes were omitted (default - current) last time
            strikesCount = Math.Min(this.strikesCount, defaultStrikesCount);
        }

        private NativeMenuItem CreateMenuItem(string panelName, string title, Symbol symbol)
        {
            // The returned item captures the panel name and the symbol. Clicking it asks the
            // application to open that panel plugin with the symbol as its SYMBOL parameter.
            return new NativeMenuItem
            {
                Text = title,
                Action = x =>
                {
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                    {
                        Name = panelName,
                        Parameters = new PluginParameters("SYMBOL",symbol)
                    });
                }
            };
        }

        private Symbol GetSymbolByCellIndexes(int columnIndex, int rowIndex)
        {
            // Returns null when the row index is past the end of RowsArray or the row holds
            // another item type. The side comes from the last mouse-down column index: an index
            // below the expiry-date column gives the call, one above it gives the put, and the
            // expiry column itself gives null.
            if (this.verticalDesk.RowsArray.Count <= rowIndex)
                return null;

            OptionDeskVerticalTableItem item = verticalDesk.RowsArray[rowIndex].item as OptionDeskVerticalTableItem;
            if (item == null)
                return null;

            if (this.verticalDesk.LastMouseDownInfo.ColumnIndex > (int)OptionDeskColumns.OPT_EXPIRY_DATE)
                return item.PutSymbol;
            else if (this.verticalDesk.LastMouseDownInfo.ColumnIndex < (int)OptionDeskColumns.OPT_EXPIRY_DATE)
                return item.CallSymbol;

            return null;
        }

        public void ProccessKeyDown(NativeKeyEventArgs ev)
        {
            this.verticalDesk.ProcessKeyDown(ev);
        }

        public ExporterData GetExpoprterData()
        {
            return this.verticalDesk.GetExpoprterData();
        }
    }
}
